' Holds one program's entry from a Windows uninstall registry key: the subkey name plus the
' install folder, install source, display name and display version taken from its values. The
' RegistryPath constructor reads those values once. The copy constructor takes the fields from
' another instance's properties, so subclasses can wrap an entry that has already been read. Every
' property returns a stored field, except Version, which parses DisplayVersion on each call.
Namespace Utility
''' <summary>
''' represents HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall{GUID}
''' </summary>
Public Class InstalledApplication
    Protected mname As String = ""
    Protected minstallLocation As Folder
    Protected minstallationSource As Folder
    Protected mdisplayName As String = ""
    Protected mdisplayVersion As String
    ''' <summary>
    ''' Convert from image type to physical type
    ''' </summary>
    Public Sub New(ByVal app As InstalledApplication)
        ' Copies through the properties, so mname receives the trimmed Name rather than the raw
        ' subkey name.
        With Me
            .mname = app.Name
            .minstallLocation = app.InstallLocation
            .minstallationSource = app.InstallationSource
            .mdisplayName = app.DisplayName
            .mdisplayVersion = app.DisplayVersion
        End With
    End Sub
    Public Sub New(ByVal path As RegistryPath)
        mname = path.BaseName
        For Each sub_name_value As RegistryPath In path.GetNameDataPairs
            ' Value names are matched case-insensitively and any other value is ignored. A missing
            ' value leaves its field at its default, so InstallLocation, InstallationSource or
            ' DisplayVersion may be Nothing.
            Select Case sub_name_value.BaseName.ToLower
                Case "installlocation"
                    Dim ap As String = sub_name_value.Value
                    If ap <> "" Then
                        ' Strips double quotes from both ends only, so a stored "C:\Apps\X"
                        ' becomes C:\Apps\X; an empty value leaves the folder Nothing.
                        ap = ap.Trim(New Char() {""""c})
                        minstallLocation = New Folder(ap)
                    End If
                Case "installsource"
                    Dim ap As String = sub_name_value.Value
                    If ap <> "" Then
                        ap = ap.Trim(New Char() {""""c})
                        minstallationSource = New Folder(ap)
                    End If
                Case "displayname"
                    mdisplayName = sub_name_value.Value
                Case "displayversion"
                    mdisplayVersion = sub_name_value.Value
            End Select
        Next
    End Sub
    ''' <summary>
    ''' The fabricated ID for this representation.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return mname.Trim
        End Get
    End Property
    ''' <summary>
    ''' The InstallLocation, if it exists
    ''' </summary>
    Public ReadOnly Property InstallLocation() As Folder
        Get
            Return minstallLocation
        End Get
    End Property
    ''' <summary>
    ''' The InstallSource
    ''' </summary>
    ''' <remarks>This is always wrong in the registry image </remarks>
    Public ReadOnly Property InstallationSource() As Folder
        Get
            Return minstallationSource
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String
        Get
            Return mdisplayName
        End Get
    End Property
    Public ReadOnly Property DisplayVersion() As String
        Get
            Return mdisplayVersion
        End Get
    End Property
    Public ReadOnly Property Version() As Version
        Get
            ' Parsed anew on each call with System.Version, which throws when DisplayVersion is
            ' Nothing or lacks at least major.minor, as with "2011".
            Return New Version(DisplayVersion)
        End Get
    End Property

End Class
End Namespace
