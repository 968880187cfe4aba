' Wraps a Windows service, built from a service name or from a ServiceController. Shared helpers
' check, start, stop, toggle and delete services by name, and find services by their executable
' through the registry ImagePath value. Delete and the batch stop helper depend on Terminate(name)
' throwing when a service is missing. SqlNTService derives SQL Server folders from where the
' service executable sits.
Imports System.Management
Imports System.ServiceProcess
Imports System.IO
Imports BELVONO.Framework.Core.Utility
Imports System.Runtime
Imports System.Security

Namespace Utility
''' <summary>
''' Work with Windows Services
''' </summary>
Partial Public Class NTService

    ''' <summary>
    ''' This is Nothing when the service was absent at construction; every instance member besides
    ''' Name and Exists() dereferences it.
    ''' </summary>
    Private msc As ServiceController = Nothing
    Private mname As String = ""
    Public Sub New(ByVal name As String)
        Initialize(name)
    End Sub
    Public Sub New(ByVal sc As ServiceController)
        Initialize(sc)
    End Sub
    Private Sub Initialize(ByVal name As String)
        ' Initialize(sc) sets mname to the controller's ServiceName, and the line after overwrites
        ' it, so Name keeps the caller's spelling and casing while ServiceName has the system's.
        If Exists(name) Then
            Initialize(New ServiceController(name))
        End If
        mname = name
    End Sub
    Private Sub Initialize(ByVal sc As ServiceController)
        msc = sc
        mname = sc.ServiceName
    End Sub
    ''' <summary>
    '''   The Name used to create this service
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return mname
        End Get
    End Property
    ''' <summary>
    '''   The Name of the underlying ServiceController object
    ''' </summary>
    Public ReadOnly Property ServiceName() As String
        Get
            Return msc.ServiceName
        End Get
    End Property
    Public Shared Function IsRunning(ByVal service As String) As Boolean
        Return IsRunning(New ServiceController(service))
    End Function
    
    Public Shared Function IsRunning(ByVal sc As ServiceController) As Boolean
        ' Refresh is needed because a ServiceController keeps the status it last read until
        ' refreshed.
        sc.Refresh()
        Return sc.Status = ServiceControllerStatus.Running
    End Function
    
    Public Function IsRunning() As Boolean
        Return IsRunning(msc)
    End Function
    
    Public Shared Function Exists(ByVal service As String) As Boolean
        For Each sc As ServiceController In ServiceController.GetServices
            ' Names are compared case-insensitively across all installed services, and the result
            ' is logged verbosely either way.
            If service.ToLower = sc.ServiceName.ToLower Then
                LogEntries.GetInstance.AddVerbose("Service exists: " + service)
                Return True
            End If
        Next
        LogEntries.GetInstance.AddVerbose("Service doesn't exist: " + service)
        Return False
    End Function
    
    Public Function Exists() As Boolean
        Return Not msc Is Nothing
    End Function
    
    Public Shared Sub Toggle(ByVal name As String)
        If Not Exists(name) Then
            Return
        End If
        Dim sc As New ServiceController(name)
        ' Only the Stopped and Running states are flipped; a pending or paused service is left
        ' alone, and each wait has no timeout.
        If sc.Status = ServiceControllerStatus.Stopped Then
            sc.Start()
            sc.WaitForStatus(ServiceControllerStatus.Running)
        ElseIf sc.Status = ServiceControllerStatus.Running Then
            sc.Stop()
            sc.WaitForStatus(ServiceControllerStatus.Stopped)
        End If
    End Sub
    
    Public Shared Sub Start(ByVal name As String)
        ' A missing service leaves the instance without a controller, so it is reported as
        ' Terminate(name) reports it.
        Dim sc As New NTService(name)
        If Not sc.Exists() Then Throw New Exception("Failed to start service " & name & " because it doesn't exist.")
        sc.Start()
    End Sub
    
    Public Sub Start(Optional ByVal timeout As Integer = 0)
        LogEntries.GetInstance.AddVerbose("Starting service: " + msc.DisplayName)
        Refresh()
        ' Start is skipped when the service is already running or starting, so a second call only
        ' waits.
        If Not (msc.Status = ServiceControllerStatus.Running Or msc.Status = ServiceControllerStatus.StartPending) Then
            msc.Start()
        End If
        ' timeout is in seconds and 0 waits indefinitely; when a nonzero timeout elapses,
        ' WaitForStatus throws System.ServiceProcess.TimeoutException.
        If timeout = 0 Then
            msc.WaitForStatus(ServiceControllerStatus.Running)
        Else
            msc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(timeout))
        End If
    End Sub
    
    Public Sub Refresh()
        msc.Refresh()
    End Sub
    
    Public Shared Sub Terminate(ByVal names As IEnumerable)
        ' Names are stopped in order, and the first missing one throws, so the remaining names are
        ' not stopped.
        For Each name As String In names
            Terminate(name)
        Next
    End Sub
    
    Public Shared Sub Terminate(ByVal name As String)
        LogEntries.GetInstance().AddVerbose("Testing existence of service: " & name)
        If Not Exists(name) Then
            Throw New Exception("Failed to terminate service " & name & " because it doesn't exist.")
        End If
        Dim sc As New NTService(name)
        sc.Terminate()
    End Sub
    
    Public Sub Terminate()
        Refresh()
        ' Nothing is done for a service that is already stopped or stopping.
        If Not (msc.Status = ServiceControllerStatus.Stopped Or msc.Status = ServiceControllerStatus.StopPending) Then
            LogEntries.GetInstance().AddDebug("Stopping Service: " & msc.ServiceName)
            Safe.Invoke(msc, "Stop")
            Safe.Invoke(msc, "WaitForStatus", ServiceControllerStatus.Stopped)
        End If
    End Sub
    Public Sub Stop_()
        Terminate()
    End Sub
    
    Public Shared Sub DeleteServices(ByVal services As IEnumerable)
        For Each service As String In services
            Delete(service)
        Next
    End Sub
    ''' <summary>
    ''' Stops the service, then removes its key under HKLM\SYSTEM\CurrentControlSet\Services.
    ''' </summary>
    Public Shared Sub Delete(ByVal name As String)
        ' Terminate throws for a missing service before the registry is touched, so DeleteServices
        ' halts at the first missing name.
        Terminate(name)
        RegistryPath.Delete("hkey_local_machine\system\currentcontrolset\services\" & name)
    End Sub
    
    Public Shared Function GetService(ByVal name As String) As ServiceController
        If Exists(name) Then
            Return New ServiceController(name)
        End If
        Return Nothing
    End Function
    
    Public Shared Function GetServiceByProgramName(ByVal program As String, ByVal ignoreSecEx As Boolean) As ArrayList
        Dim al As New ArrayList
        For Each sc As ServiceController In ServiceController.GetServices
            Dim _path As File
            ' With ignoreSecEx True, a service whose registry entry cannot be read is skipped
            ' instead of failing the whole scan.
            _path = GetImagePath(sc, ignoreSecEx)
            If _path Is Nothing Then
                Continue For
            End If
            ' Compares the image file's Name with program, trimmed and case-insensitively, so
            ' "SQLSERVR.EXE " matches "sqlservr.exe".
            If _path.Name.ToLower.Trim = program.ToLower.Trim Then
                al.Add(sc)
            End If
        Next
        Return al
    End Function
    
    Public Shared Function GetCommandLine(ByVal sc As ServiceController) As String
        ' Reads the service key's ImagePath value, which holds the full command line, arguments
        ' included.
        Dim apath As New RegistryPath("hkey_local_machine\system\currentcontrolset\services\$SERVICE\imagepath".Replace("$SERVICE", sc.ServiceName))
        Return apath.Value
    End Function
    
    Public Shared Function GetImagePath(ByVal sc As ServiceController, ByVal ignoreSecEx As Boolean) As File
        Dim com As String
        Try
            com = GetCommandLine(sc)
        Catch sx As SecurityException
            If ignoreSecEx Then
                Return Nothing
            Else
                Throw sx
            End If
        End Try
        ' Shell splits the command line, and its Command is used as the file path.
        Dim sh As New Shell(com)
        Return New File(sh.Command)
    End Function
    
    Public ReadOnly Property ImagePath() As File
        Get
            Static f As File = Nothing
            ' The path is cached per object after the first read; a SecurityException propagates
            ' here because ignoreSecEx is False.
            If f Is Nothing Then
                f = GetImagePath(msc, False)
            End If
            Return f
        End Get
    End Property
    
End Class

Public Class SqlNTService
    Inherits NTService
    Public Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub
    Public Sub New(ByVal sc As ServiceController)
        MyBase.New(sc)
    End Sub
    Public ReadOnly Property MSSQLFolder() As Folder
        Get
            ' This is ImagePath's Grandparent, and TemplateDataFolder and DataFolder are named
            ' subfolders of it.
            Return ImagePath.Grandparent
        End Get
    End Property
    Public ReadOnly Property TemplateDataFolder() As Folder
        Get
            Return MSSQLFolder.NewSubFolder("template data")
        End Get
    End Property
    Public ReadOnly Property DataFolder() As Folder
        Get
            Return MSSQLFolder.NewSubFolder("data")
        End Get
    End Property
End Class
End Namespace
