''' <summary>
''' Lists settings scopes; the members take the values 0 through 4 in declaration order.
''' </summary>
Public Enum SettingsTypes
    DefaultSettings
    SchoolSettings
    StudentSettings
    StudentSubjectSettings
    ClassSettings
End Enum
