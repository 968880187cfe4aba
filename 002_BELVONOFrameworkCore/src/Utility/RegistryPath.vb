' Wraps one registry path written as text, hive first, whose last segment may name either a key or
' a value. Members split the text at the first backslash, map the hive part through GetBaseKey,
' and then open keys, read or write values, delete, or export. Path, and so ToString, replaces the
' hive alias with the RegistryKey name, so "hklm\Software\App" becomes
' "HKEY_LOCAL_MACHINE\Software\App", and most members work from that text. Backup writes a regedit
' export to BackupFile, which is either set directly or derived from BackupDirectory.
Imports BELVONO.Framework.Core.Utility
Imports BELVONO.Framework.Core.Utility.IO
Imports Microsoft.Win32
Namespace Utility
Partial Public Class RegistryPath

    Private mbkDir As System.IO.DirectoryInfo
    Private mBKFile As System.IO.FileInfo
    ''' <summary>
    ''' The text exactly as given; Path normalises it on each read.
    ''' </summary>
    Private mRegPath As String


    ''' <summary>
    ''' The backup file and directory start empty, so BackupFile is Nothing until one of them is
    ''' set.
    ''' </summary>
    Public Sub New(ByVal regPath As String)
        mbkDir = Nothing
        mBKFile = Nothing
        mRegPath = regPath
    End Sub
    Public Sub New(ByVal bkFile As System.IO.FileInfo, ByVal regPath As String)
        ' Runs the one-argument constructor first, then keeps the explicit backup file.
        MyClass.New(regPath)
        mBKFile = bkFile
    End Sub
    Public Property BackupDirectory() As System.IO.DirectoryInfo
        Get
            Return mbkDir
        End Get
        Set(ByVal Value As System.IO.DirectoryInfo)
            mbkDir = Value
        End Set
    End Property

    Public ReadOnly Property DirName() As String
        Get
            ' Keeps everything up to and including the last backslash:
            ' "HKEY_CURRENT_USER\Software\App\Size" gives "HKEY_CURRENT_USER\Software\App\", and
            ' BaseName gives "Size".
            Dim strDirName As String = ""
            Dim parts As String() = Me.ToString.Split("\"c)
            For i As Integer = 0 To parts.Length - 2
                strDirName = strDirName + parts(i) + "\"
            Next
            Return strDirName
        End Get
    End Property
    Public ReadOnly Property BaseName() As String
        Get
            Dim parts As String() = Me.ToString.Split("\"c)
            ' An empty last segment, as after a trailing backslash, names a key's default value.
            Return parts(parts.Length - 1).Trim
        End Get
    End Property
    Public Property BackupFile() As System.IO.FileInfo
        Get
            ' An explicitly set file wins. Otherwise, when BackupDirectory is set, BaseName.reg in
            ' that folder is built on each read and not stored.
            If mBKFile Is Nothing Then
                If Me.BackupDirectory IsNot Nothing Then Return NewFileInfo(BackupDirectory, BaseName & ".reg")
            End If
            Return mBKFile
        End Get
        Set(ByVal Value As System.IO.FileInfo)
            mBKFile = Value
        End Set
    End Property
    Public ReadOnly Property Path As String
        Get
            ' Splits only once, so later backslashes stay in the remainder; the text must hold at
            ' least one backslash for regPathParts(1) to exist.
            Dim regPathParts() As String = mRegPath.Split(New Char() {"\"c}, 2)
            Dim BaseKey As RegistryKey = GetBaseKey(regPathParts(0))
            Return BaseKey.Name + "\" + regPathParts(1)
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Path
    End Function
    Public ReadOnly Property Exists() As Boolean
        Get
            ' Opens the key read-only and disposes it; Using accepts Nothing, so a missing key
            ' simply gives False.
            Using key As RegistryKey = Me.GetSubKey
                Return (key IsNot Nothing)
            End Using
        End Get
    End Property
    Public Sub Backup()
        Dim sh As New Shell
        ' BackupFile must be set or derivable. The command becomes regedit /e "file" "key path",
        ' which exports only this key.
        Me.BackupFile.Directory.Create()
        Dim bkCmd As String = "regedit /e """ + Me.BackupFile.FullName + """ """ + ToString() + """"
        sh.Execute(bkCmd)
    End Sub
    Public Shared Sub Delete(ByVal regPath As String)
        Dim key As New RegistryPath(regPath)
        key.Delete()
    End Sub
    ''' <summary>
    ''' Deletes the key with its subkeys; where the path names a value instead, deletes that value.
    ''' </summary>
    Public Sub Delete()
        ' An existing key is removed with all its subkeys. Otherwise the last segment is treated
        ' as a value under the parent key, opened writable. DeleteValue with False ignores a
        ' missing value, and a missing parent key does nothing.
        If Exists Then
            Dim regPathParts() As String = Me.ToString.Split(New Char() {"\"c}, 2)
            GetBaseKey(regPathParts(0)).DeleteSubKeyTree(regPathParts(1))
        Else
            Dim dirParts() As String = DirName.TrimEnd("\"c).Split(New Char() {"\"c}, 2)
            Using key As RegistryKey = GetBaseKey(dirParts(0)).OpenSubKey(dirParts(1), True)
                If key IsNot Nothing Then key.DeleteValue(BaseName, False)
            End Using
        End If
    End Sub
    Public Property Value() As String
        Get
            ' DirName keeps its trailing backslash, which Registry.GetValue accepts; a missing
            ' value gives the empty default, and a missing key gives Nothing.
            Return CStr(Registry.GetValue(DirName, BaseName, ""))
        End Get
        Set(ByVal Value As String)
            ' Registry.SetValue creates the parent key if needed and stores the text as a string
            ' value.
            Registry.SetValue(DirName, BaseName, Value)
        End Set
    End Property
    Public ReadOnly Property BaseKey() As String
        Get
            ' The hive text as written, not normalised as Path is.
            Dim regPathParts() As String = mRegPath.Split(New Char() {"\"c}, 2)
            Return regPathParts(0)
        End Get
    End Property
    Public Function GetSubKey() As RegistryKey
        Return GetSubKey(mRegPath)
    End Function
    ''' <summary>
    ''' Returns Nothing when the key is missing; the caller must close the returned key.
    ''' </summary>
    Public Shared Function GetSubKey(ByVal path As String) As RegistryKey
        Dim regPathParts() As String = path.Split(New Char() {"\"c}, 2)
        Return GetBaseKey(regPathParts(0)).OpenSubKey(regPathParts(1))
    End Function
    Public Function OpenSubKey() As RegistryKey
        Dim regPathParts() As String = Me.ToString.Split(New Char() {"\"c}, 2)
        Dim BaseKey As RegistryKey = GetBaseKey(regPathParts(0))
        Dim key As RegistryKey = BaseKey.OpenSubKey(regPathParts(1))
        ' Unlike GetSubKey, a missing key is an error here.
        If key Is Nothing Then Throw New System.IO.IOException("Key not found: " + Me.ToString)
        Return key
    End Function
    Public Function GetSubKeys() As RegistryPaths
        GetSubKeys = New RegistryPaths()
        Using RegKey As RegistryKey = Me.OpenSubKey
            For Each subKeyName As String In RegKey.GetSubKeyNames
                ' Each child becomes a full path, so it can be queried, backed up or deleted like
                ' this one.
                GetSubKeys.Add(Me.ToString + "\" + subKeyName)
            Next
        End Using
    End Function
    Public Function GetNameDataPairs() As RegistryPaths
        GetNameDataPairs = New RegistryPaths()
        Using RegKey As RegistryKey = Me.OpenSubKey
            For Each nameDataPairName As String In RegKey.GetValueNames
                ' Value names become the last path segment, so Value on each entry reads that
                ' value; the default value's empty name gives a path ending in a backslash.
                GetNameDataPairs.Add(Me.ToString + "\" + nameDataPairName)
            Next
        End Using
    End Function
    Private Shared Function GetBaseKey(ByVal key As String) As RegistryKey
        ' Trimmed and upper-cased, so hklm, HKLM and HKEY_LOCAL_MACHINE all match; any other hive,
        ' HKEY_CURRENT_CONFIG included, throws.
        Select Case key.Trim.ToUpper
            Case "HKEY_CLASSES_ROOT", "HKCR", "CLASSESROOT"
                Return Registry.ClassesRoot
            Case "HKEY_CURRENT_USER", "HKCU", "CURRENTUSER"
                Return Registry.CurrentUser
            Case "HKEY_LOCAL_MACHINE", "HKLM", "LOCALMACHINE"
                Return Registry.LocalMachine
            Case "HKEY_USERS", "HKU", "USERS"
                Return Registry.Users
            Case Else
                Throw New Exception("No base key: " & key)
        End Select
    End Function
End Class
End Namespace
