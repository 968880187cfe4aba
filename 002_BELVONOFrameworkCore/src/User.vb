#Region " Enum eAssignmentType "
''' <summary>
''' Review comes last with value 6, after Other. Add new members at the end so that existing
''' values stay the same.
''' </summary>
Public Enum eAssignmentType
    Lesson
    Project
    Quiz
    Test
    Reference
    Other
    Review
End Enum
#End Region

#Region " Enum UserType "
''' <summary>
''' sa is 0 and SOS is 1, so new members must go after them.
''' </summary>
Public Enum UserType

#Region " sa "
    '''<summary>
    ''' Analog of SQL SERVER 'sa' account. Know by this name, as it stands for 'system administrator' 
    ''' or 'super account' throughout the industry.
    ''' </summary>
    sa

#End Region

#Region " SOS "
    '''<summary>
    ''' SOS Developer
    ''' </summary>
    SOS
#End Region

End Enum
#End Region
