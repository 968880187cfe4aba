Imports System.IO

Namespace Utility
  Public Class Drive
    ''' <summary>
    ''' Every property reads through this DriveInfo, so values such as free space and readiness are
    ''' queried live on each access.
    ''' </summary>
    Dim mDriveInfo As DriveInfo

    Const GB As Integer = 1073741824
    Const MB As Integer = 1048576

    ''' <summary>
    ''' The constructors chain down to the DriveInfo one. A directory uses its root path, so
    ''' C:\data\x gives C:\.
    ''' </summary>
    Sub New(ByVal dir As DirectoryInfo)
      Me.New(dir.Root.FullName)
    End Sub
    Sub New(ByVal dr As DriveInfo)
      Me.mDriveInfo = dr
    End Sub
    Sub New(ByVal dir As Folder)
      Me.New(dir.DriveLetter)
    End Sub
    Sub New(ByVal driveName As String)
      Me.New(New DriveInfo(driveName))
    End Sub
    Public ReadOnly Property DriveType() As DriveType
      Get
        Return mDriveInfo.DriveType
      End Get
    End Property
    ''' <summary>
    ''' Scans the logical drives in the order the system reports them and returns the first CD-ROM
    ''' that is ready. Returns Nothing when none is.
    ''' </summary>
    Shared Function GetSOS_CDDrive() As Drive
      Dim dr As Drive
      For Each drv As String In Directory.GetLogicalDrives()
        dr = New Drive(drv)
        If dr.IsCDRom AndAlso dr.IsReady Then Return dr
      Next
      Return Nothing
    End Function
    Public ReadOnly Property IsCDRom() As Boolean
      Get
        Return DriveType = DriveType.CDRom
      End Get
    End Property
    Public ReadOnly Property IsFixedDisk() As Boolean
      Get
        Return DriveType = DriveType.Fixed
      End Get
    End Property
    Public ReadOnly Property IsNetworkDrive() As Boolean
      Get
        Return DriveType = DriveType.Network
      End Get
    End Property
    Public ReadOnly Property ContainsNoRootDirectory() As Boolean
      Get
        Return DriveType = DriveType.NoRootDirectory
      End Get
    End Property
    Public ReadOnly Property IsRamDisk() As Boolean
      Get
        Return DriveType = DriveType.Ram
      End Get
    End Property
    Public ReadOnly Property IsRemovable() As Boolean
      Get
        Return DriveType = DriveType.Removable
      End Get
    End Property
    Public ReadOnly Property IsDriveTypeUnknown() As Boolean
      Get
        Return DriveType = DriveType.Unknown
      End Get
    End Property
    Public ReadOnly Property IsReady() As Boolean
      Get
        Return mDriveInfo.IsReady
      End Get
    End Property
    Public ReadOnly Property VolumeLabel() As String
      Get
        ' Goes through the public DriveInfo property and uppercases the label. DriveInfo raises an
        ' IOException here when the drive is not ready.
        Return DriveInfo.VolumeLabel.ToUpper
      End Get
    End Property
    Public ReadOnly Property RootFolder() As Folder
      Get
        ' Builds a new Folder for the drive root, such as C:\, on each access.
        Return New Folder(Name)
      End Get
    End Property
#Region "Free space"
    Public ReadOnly Property Name() As String
      Get
        Return mDriveInfo.Name
      End Get
    End Property
    Public ReadOnly Property TotalFreeSpace() As Long
      Get
        Return mDriveInfo.TotalFreeSpace
      End Get
    End Property
    ReadOnly Property TotalFreeSpaceMB() As Integer
      Get
        ' The / operator yields a Double, and the Integer conversion rounds to nearest with halves
        ' to even. So 1572864 bytes (1.5 MB) returns 2, and 2621440 bytes (2.5 MB) also returns 2.
        Return mDriveInfo.TotalFreeSpace / MB
      End Get
    End Property
    ReadOnly Property TotalFreeSpaceGB() As Integer
      Get
        ' Rounds the same way as the MB value, in units of 1073741824 bytes.
        Return mDriveInfo.TotalFreeSpace / GB
      End Get
    End Property
    Public ReadOnly Property TotalSize() As Long
      Get
        Return mDriveInfo.TotalSize
      End Get
    End Property
    Public ReadOnly Property TotalSizeGB() As Integer
      Get
        ' Rounded the same way as the free-space values.
        Return mDriveInfo.TotalSize / GB
      End Get
    End Property
    Public ReadOnly Property DriveInfo() As Global.System.IO.DriveInfo
      Get
        Return mDriveInfo
      End Get
    End Property
#End Region

  End Class
End Namespace
