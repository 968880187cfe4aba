' Gathers facts about the machine the program runs on, and changes a few of its settings, through
' one shared instance obtained from GetInstance. The answers come from four sources. Some come
' from kernel32 calls marshalled through the OSVERSIONINFO and SYSTEM_INFO structures, and some
' from registry reads, made directly or through RegistryPath. Others come from console commands
' run through Shell, whose output is parsed, and the rest from .NET environment and network APIs.
' The folder and directory properties resolve special folders through GetFolderPath, which falls
' back to an environment variable, and several build on one another, such as the SOS data folders
' beneath CommonApplicationData. Apart from the cached VersionNumber, no property stores its
' result in the instance.
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Management
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Imports Microsoft.Win32
Imports BELVONO.Framework.Core.Utility
Imports BELVONO.Framework.Core.Utility.LogEntries
Imports BELVONO.Framework.Core.Utility.IO
Imports System.Web.Services


Namespace Utility
Public Class LocalHost
    ''' <summary>
    ''' Values of SYSTEM_INFO.wProcessorArchitecture; Is64Bit tests only the IA64 and AMD64 ones.
    ''' </summary>
    Private Const PROCESSOR_ARCHITECTURE_INTEL As Integer = 0
    Private Const PROCESSOR_ARCHITECTURE_IA64 As Integer = 6
    Private Const PROCESSOR_ARCHITECTURE_AMD64 As Integer = 9
    Private Const PROCESSOR_ARCHITECTURE_UNKNOWN As Integer = 65535

    ''' <summary>
    ''' Mirrors the ANSI layout that GetVersionExA fills: five 4-byte integers, then a 128-byte
    ''' inline string, so 20 + 128 = 148 bytes, the size ServicePackLevel stores in
    ''' dwOSVersionInfoSize before the call.
    ''' </summary>
    Private Structure OSVERSIONINFO
        Dim dwOSVersionInfoSize As Integer
        Dim dwMajorVersion As Integer
        Dim dwMinorVersion As Integer
        Dim dwBuildNumber As Integer
        Dim dwPlatformId As Integer
        <VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Dim szCSDVersion As String
    End Structure
    ''' <summary>
    ''' Field order and widths must match the native SYSTEM_INFO, since GetNativeSystemInfo writes
    ''' into it by reference; the IntPtr fields keep the pointer-sized members correct in both
    ''' 32-bit and 64-bit processes.
    ''' </summary>
    Public Structure SYSTEM_INFO
        Public wProcessorArchitecture As Short
        Public wReserved As Short
        Public dwPageSize As Integer
        Public lpMinimumApplicationAddress As IntPtr
        Public lpMaximumApplicationAddress As IntPtr
        Public dwActiveProcessorMask As IntPtr
        Public dwNumberOfProcessors As Integer
        Public dwProcessorType As Integer
        Public dwAllocationGranularity As Integer
        Public wProcessorLevel As Short
        Public wProcessorRevision As Short
    End Structure

    ''' <summary>
    ''' Declared without Auto, so strings marshal as ANSI, matching the A entry point and the
    ''' 128-byte szCSDVersion.
    ''' </summary>
    Private Declare Function GetVersionExA Lib "kernel32" (ByRef lpVersionInformation As OSVERSIONINFO) As Short
    Private Declare Function GetDriveType Lib "kernel32" Alias "GetDriveTypeA" (ByVal nDrive As String) As Integer
    Public Declare Auto Sub GetNativeSystemInfo Lib "kernel32.dll" (ByRef lpSystemInfo As SYSTEM_INFO)

    Private Shared mInstance As LocalHost
    ''' <summary>
    ''' -1 marks VersionNumber as not yet read; any other value is the cached result.
    ''' </summary>
    Private mVersionNumber As Integer = -1

    ''' <summary>
    ''' Private, so code outside the class can only obtain the object through GetInstance.
    ''' </summary>
    Private Sub New()
    End Sub
    Public Shared Function GetInstance() As LocalHost
        ' Created on the first request and reused afterwards, so the VersionNumber cache is shared
        ' by all callers.
        If mInstance Is Nothing Then mInstance = New LocalHost()
        Return mInstance
    End Function

    '----------------------------------------------------------------------------
    'Query the computer for the full set of SOS Directories (e.g. belvono, belvono (x86))
    '   and look within it to get the exact directory location of SOS
    '----------------------------------------------------------------------------
    Public ReadOnly Property SOSDirectories() As ArrayList
        Get
            ' Looks in both Program Files\belvono and Program Files\belvono (x86), skipping the
            ' ones that do not exist. Every subfolder whose name starts with "Switched-On
            ' Schoolhouse" is returned, so the list may be empty or hold several entries.
            Dim dirCol As New ArrayList
            ' Both candidates are built from ProgramFilesDirectory, so both names sit under
            ' whatever folder that property resolves to.
            Dim sosDirs As New ArrayList
            sosDirs.Add(NewDirectoryInfo(ProgramFilesDirectory, "belvono"))
            sosDirs.Add(NewDirectoryInfo(ProgramFilesDirectory, "belvono (x86)"))

            For Each sosDir As System.IO.DirectoryInfo In sosDirs
                If sosDir.Exists() Then
                    For Each aDir As DirectoryInfo In sosDir.GetDirectories("Switched-On Schoolhouse*")
                        dirCol.Add(aDir)
                    Next
                End If
            Next
            ' Assigning to the property name sets the value the getter returns.
            SOSDirectories = dirCol
        End Get
    End Property
    Public ReadOnly Property FileAndPrinterSharingIsOn() As Boolean
        Get
            Dim sh As New Shell
            ' Shell runs net config server, and the property is true only when the captured output
            ' contains the phrase below.
            sh.Execute("net config server")
            Return sh.STDOUT.Contains("Server is active on")
        End Get
    End Property
    Public ReadOnly Property HasSQL2005() As Boolean
        Get
            ' True when the key exists; RegistryPath.Exists opens it read-only and disposes it
            ' again.
            Return New RegistryPath("hkey_local_machine\software\microsoft\microsoft sql server 2005 redist").Exists
        End Get
    End Property
    Public ReadOnly Property HasFramework() As Boolean
        Get
            Return New RegistryPath("hkey_local_machine\software\microsoft\.netframework\policy\v1.1").Exists
        End Get
    End Property
    Public ReadOnly Property ServicePackLevel() As Integer
        Get
            Dim OSInfo As OSVERSIONINFO
            ' Must be set before the call so the API knows which structure size it has been given.
            OSInfo.dwOSVersionInfoSize = 148
            'Get OS platform
            GetVersionExA(OSInfo)
            ' A CSD string such as "Service Pack 3" becomes " 3" after the replace, and CInt gives
            ' 3; an empty string or the literal below yields 0, and text that is not numeric once
            ' the phrase is removed makes CInt throw.
            If Len(OSInfo.szCSDVersion) <> 0 AndAlso OSInfo.szCSDVersion <> "NO SPINSTALLED" Then
                Return CInt(OSInfo.szCSDVersion.Replace("Service Pack", ""))
            End If
            Return 0
        End Get
    End Property
    Public ReadOnly Property MainIpAddress() As System.Net.IPAddress
        Get
            Dim selected As System.Net.IPAddress = Nothing
            ' Adapters are visited in the order the API returns them; the first Up adapter with at
            ' least one preferred address decides the result.
            For Each adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
                If adapter.OperationalStatus = OperationalStatus.Up Then
                    For Each address As UnicastIPAddressInformation In adapter.GetIPProperties.UnicastAddresses
                        ' Mono leaves both members NotImplemented: there an address counts as
                        ' preferred with a finite lifetime unless it is on the loopback adapter.
                        Dim preferred As Boolean
                        Try
                            ' An address counts only when it is in the Preferred detection state
                            ' and its preferred lifetime is not UInt32.MaxValue.
                            preferred = address.DuplicateAddressDetectionState = DuplicateAddressDetectionState.Preferred AndAlso _
                                address.AddressPreferredLifetime <> UInt32.MaxValue
                        Catch ex As NotImplementedException
                            preferred = adapter.NetworkInterfaceType <> NetworkInterfaceType.Loopback
                        End Try
                        ' Each preferred address overwrites selected, and the first IPv4 one ends
                        ' the scan of this adapter, so IPv4 wins; without one, the last preferred
                        ' IPv6 address is kept.
                        If preferred Then
                            selected = address.Address
                            If address.Address.AddressFamily = AddressFamily.InterNetwork Then
                                Exit For
                            End If
                        End If
                    Next
                    If selected IsNot Nothing Then
                        Return selected
                    End If
                End If
            Next
            ' Nothing when no Up adapter has a preferred address.
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property CPUSpeed() As Integer
        Get
            ' Reads processor 0 only. A missing value gives the default 0, and a missing key makes
            ' GetValue return Nothing, which CInt also turns into 0.
            Return CInt(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\hardware\description\system\centralprocessor\0\", "~mhz", 0))
        End Get
    End Property
    Public ReadOnly Property CPUName() As String
        Get
            ' A missing value gives the empty default; a missing key gives Nothing.
            Return CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\hardware\description\system\centralprocessor\0\", "processornamestring", ""))
        End Get
    End Property
    ''' <summary>
    ''' Each of these properties tests one Major.Minor pair from Environment.OSVersion: 5.0 Windows
    ''' 2000, 5.1 XP, 5.2 Server 2003, 6.0 Vista, 6.1 Windows 7.
    ''' </summary>
    Public ReadOnly Property IsXP() As Boolean
        Get
            Return Environment.OSVersion.Version.Major = 5 And Environment.OSVersion.Version.Minor = 1
        End Get
    End Property
    Public ReadOnly Property IsVista() As Boolean
        Get
            Return Environment.OSVersion.Version.Major = 6 And Environment.OSVersion.Version.Minor = 0
        End Get
    End Property
    Public ReadOnly Property IsWin7() As Boolean
        Get
            Return Environment.OSVersion.Version.Major = 6 And Environment.OSVersion.Version.Minor = 1
        End Get
    End Property
    Public ReadOnly Property IsWin2003Server() As Boolean
        Get
            Return Environment.OSVersion.Version.Major = 5 And Environment.OSVersion.Version.Minor = 2
        End Get
    End Property
    Public ReadOnly Property IsWin2000() As Boolean
        Get
            Return Environment.OSVersion.Version.Major = 5 And Environment.OSVersion.Version.Minor = 0
        End Get
    End Property
    Public ReadOnly Property VersionNumber() As Integer
        Get
            ' The ver command runs only on the first read for this instance; later reads return
            ' the cached number.
            If mVersionNumber = -1 Then
                Dim sh As New Shell
                sh.Execute("cmd.exe /c ver")
                ' CInt needs the whole trimmed output of ver to be numeric.
                mVersionNumber = CInt(sh.STDOUT.Trim)
            End If
            Return mVersionNumber
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return My.Computer.Name
        End Get
    End Property
    Public ReadOnly Property TotalRAM() As Integer
        Get
            ' Bytes are divided down to mebibytes and rounded by CInt; for example, 8589934592
            ' bytes gives 8192.
            Return CInt(My.Computer.Info.TotalPhysicalMemory / 1024 / 1024)
        End Get
    End Property
    Public ReadOnly Property FreeRAM() As Integer
        Get
            Return CInt(My.Computer.Info.AvailablePhysicalMemory / 1024 / 1024)
        End Get
    End Property
    Public ReadOnly Property Drives() As Drives
        Get
            Return Drives.GetInstance
        End Get
    End Property
    Public ReadOnly Property Is32Bit() As Boolean
        Get
            ' Any machine Is64Bit does not recognise, including every system before XP, counts as
            ' 32-bit.
            Return Not Is64Bit
        End Get
    End Property
    Public ReadOnly Property Is64Bit() As Boolean
        Get
            Dim OSInfo As OperatingSystem = Environment.OSVersion
            Dim SysInfo As SYSTEM_INFO
            ' GetNativeSystemInfo is only called on version 5.1 or later; older systems fall
            ' through to False.
            If OSInfo.Version.Major > 5 Or (OSInfo.Version.Major = 5 And OSInfo.Version.Minor >= 1) Then
                ' Reports the native processor architecture, so a 32-bit process on 64-bit Windows
                ' still sees AMD64 or IA64.
                GetNativeSystemInfo(SysInfo)
                Select Case SysInfo.wProcessorArchitecture
                    Case PROCESSOR_ARCHITECTURE_IA64, PROCESSOR_ARCHITECTURE_AMD64
                        Return True
                End Select
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property OSName() As String
        Get
            Return My.Computer.Info.OSFullName
        End Get
    End Property
    Public Property ForceGuest() As Boolean
        Get
            ' Only a stored value equal to "1" reads as true; a missing value returns the empty
            ' default and reads as false.
            Return "1" = Registry.GetValue("HKEY_LOCAL_MACHINE\system\currentcontrolset\control\lsa\", "forceguest", "")
        End Get
        Set(ByVal Value As Boolean)
            ' Writes "1" or "0" with DWord kind under the Lsa key, which needs write access to
            ' HKEY_LOCAL_MACHINE.
            Registry.SetValue("HKEY_LOCAL_MACHINE\system\currentcontrolset\control\lsa", "forceguest", IIf(Value, "1", "0"), RegistryValueKind.DWord)
        End Set
    End Property
    Public ReadOnly Property FreestHDD() As Drive
        Get
            Dim hddFree As Drive = Nothing
            For Each hdd As Drive In Me.Drives
                ' Keeps the drive with the most free space. On a tie the earlier drive stays, and
                ' with no drives the result is Nothing.
                If hddFree Is Nothing OrElse hdd.TotalFreeSpace > hddFree.TotalFreeSpace Then hddFree = hdd
            Next
            Return hddFree
        End Get
    End Property
    ''' <summary>
    ''' Looks only one level below subKey: for each child key it reads the value named val and keeps
    ''' the data when it contains search, compared case-sensitively. For example, with val
    ''' DisplayName and search SQL, it collects each DisplayName containing SQL. It returns an empty
    ''' list when subKey does not exist, and children lacking the value are skipped.
    ''' </summary>
    Public Function ScanRegistry(ByVal regKey As RegistryKey, ByVal subKey As String, ByVal val As String, ByVal search As String) As ArrayList
        Dim found As New ArrayList
        Dim main As RegistryKey = regKey.OpenSubKey(subKey)
        If main Is Nothing Then Return found
        For Each childName As String In main.GetSubKeyNames
            Dim childKey As RegistryKey = main.OpenSubKey(childName)
            If childKey IsNot Nothing Then
                ' CStr turns a non-string value, such as a DWORD, into text before the match.
                Dim data As String = CStr(childKey.GetValue(val))
                If data IsNot Nothing AndAlso data.Contains(search) Then
                    found.Add(data)
                End If
                childKey.Close()
            End If
        Next
        main.Close()
        ScanRegistry = found
    End Function
    Public Sub BackupRegistry(ByVal dest As FileInfo)
        Dim sh As New Shell
        Dim backupName As String = dest.FullName
        ' Creates the destination folder before regedit writes into it; the export passes no key,
        ' so the whole registry is written.
        dest.Directory.Create()

        LogEntries.GetInstance.AddWarn("Full registry backup to: " + backupName)
        sh.Execute("regedit /e """ + backupName + """")
    End Sub
    Public ReadOnly Property SQLInstances() As String()
        Get
            Dim subkeys As String() = {}
            Dim base As RegistryKey = Registry.LocalMachine
            ' On a 64-bit OS the key is read through Wow6432Node, the 32-bit registry view, so
            ' only the instances listed there are found.
            If Is32Bit Then
                base = base.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server")
            Else
                base = base.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Microsoft SQL Server")
            End If
            If base IsNot Nothing Then
                ' Installedinstances is a multi-string value, which GetValue returns as a String
                ' array.
                subkeys = CType(base.GetValue("Installedinstances"), String())
            End If
            ' A missing key or value yields an empty array rather than Nothing.
            If subkeys Is Nothing Then Return New String() {}
            Return subkeys
        End Get
    End Property
    Public ReadOnly Property SystemDirectory() As DirectoryInfo
        Get
            Return GetDirectory(Environment.SpecialFolder.System)
        End Get
    End Property

    Public ReadOnly Property CommonApplicationDataFolder() As Folder
        Get
            Return [GetFolder](Environment.SpecialFolder.CommonApplicationData)
        End Get
    End Property
    Public ReadOnly Property BELVONODataFolder() As Folder
        Get
            ' Each read builds a fresh Folder under CommonApplicationData, and the SOS data
            ' folders below chain from it.
            Return CommonApplicationDataFolder.NewSubFolder("BELVONO")
        End Get
    End Property
    Public ReadOnly Property GeneralSOSDataFolder() As Folder
        Get
            Return BELVONODataFolder.NewSubFolder("Switched-On Schoolhouse")
        End Get
    End Property
    Public ReadOnly Property DefaultMMRevisionsFolder() As Folder
        Get
            ' Resolves to CommonApplicationData\BELVONO\Switched-On Schoolhouse\mm-revisions.
            Return GeneralSOSDataFolder.NewSubFolder("mm-revisions")
        End Get
    End Property
    Public ReadOnly Property CommonDesktopDirectory() As System.IO.DirectoryInfo
        Get
            ' Built from the ALLUSERSPROFILE variable plus desktop, not from a special folder.
            Return NewDirectoryInfo(AllUsersProfileDirectory, "desktop")
        End Get
    End Property
    Public ReadOnly Property DesktopDirectory() As System.IO.DirectoryInfo
        Get
            Return [GetDirectory](Environment.SpecialFolder.Desktop)
        End Get
    End Property
    Public ReadOnly Property DesktopFolder() As Folder
        Get
            Return [GetFolder](Environment.SpecialFolder.Desktop)
        End Get
    End Property
    Public ReadOnly Property ProgramDirectory() As System.IO.DirectoryInfo
        Get
            Return [GetDirectory](Environment.SpecialFolder.Programs)
        End Get
    End Property
    Public ReadOnly Property AllUsersProfileDirectory() As System.IO.DirectoryInfo
        Get
            Return New System.IO.DirectoryInfo(System.Environment.GetEnvironmentVariable("ALLUSERSPROFILE"))
        End Get
    End Property
    Public ReadOnly Property System32Folder() As Folder
        Get
            Return [GetFolder](Environment.SpecialFolder.System)
        End Get
    End Property
    Public ReadOnly Property SystemRootFolder() As Folder
        Get
            Return Me.System32Folder.Root
        End Get
    End Property

    Public ReadOnly Property ProgramFilesDirectory() As DirectoryInfo
        Get
            Return [GetDirectory](Environment.SpecialFolder.ProgramFiles)
        End Get
    End Property
    Public ReadOnly Property ProgramFilesFolder() As Folder
        Get
            Return [GetFolder](Environment.SpecialFolder.ProgramFiles)
        End Get
    End Property

    Public ReadOnly Property ApplicationDataDirectory() As DirectoryInfo
        Get
            Return [GetDirectory](Environment.SpecialFolder.ApplicationData)
        End Get
    End Property
    Public ReadOnly Property ApplicationDataFolder() As Folder
        Get
            Return [GetFolder](Environment.SpecialFolder.ApplicationData)
        End Get
    End Property

    Public ReadOnly Property SQLServerDirectory() As DirectoryInfo
        Get
            ' Looks for SQL Server under the ProgramFilesDirectory that this process resolves.
            Return New DirectoryInfo(System.IO.Path.Combine(Me.ProgramFilesDirectory.FullName, "Microsoft SQL Server"))
        End Get
    End Property

    Public ReadOnly Property TempFolder() As Folder
        Get
            ' Taken from the TEMP environment variable, not from a special folder.
            Return New Folder(Environment.GetEnvironmentVariable("TEMP"))
        End Get
    End Property
    Public ReadOnly Property SQLServices() As ArrayList
        Get
            ' Builds a new list on each read, filled with every ServiceController that NTService
            ' returns for the sqlservr.exe program.
            SQLServices = New ArrayList
            For Each Service As ServiceController In NTService.GetServiceByProgramName("sqlservr.exe", True)
                SQLServices.Add(Service)
            Next
        End Get
    End Property
    ''' <summary>
    ''' The DirectoryInfo and Folder helpers share GetFolderPath, so both get the same fallback.
    ''' </summary>
    Private Function [GetDirectory](ByVal specialFolder As System.Environment.SpecialFolder) As DirectoryInfo
        Return New DirectoryInfo(GetFolderPath(specialFolder))
    End Function
    Private Function [GetFolder](ByVal specialFolder As System.Environment.SpecialFolder) As Folder
        Return New Folder(GetFolderPath(specialFolder))
    End Function
    ''' <summary>
    ''' Off Windows, Mono gives no path for ProgramFiles; the environment variable of that name (set
    ''' on Windows too, as %ProgramFiles%) names the folder there.
    ''' </summary>
    Private Shared Function GetFolderPath(ByVal specialFolder As System.Environment.SpecialFolder) As String
        Dim path As String = System.Environment.GetFolderPath(specialFolder)
        ' The enum member's name is used as the variable name, so the fallback also covers other
        ' members, such as ApplicationData; if no such variable exists, path becomes Nothing.
        If path = "" Then path = System.Environment.GetEnvironmentVariable(specialFolder.ToString)
        Return path
    End Function
    Public Function NetBiosName() As String
        ' Environment.MachineName is the NetBIOS name of this machine.
        Return System.Environment.MachineName
    End Function
End Class
End Namespace
