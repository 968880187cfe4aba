' Stand-in for System.ServiceProcess, whose ServiceController Mono cannot drive on Linux: the
' members that 002 calls. The services are the keys under
' HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services in Mono's registry (MONO_REGISTRY_PATH), named
' as the registry lists them (Mono keeps key names lower-case). Each one's status is kept there too,
' in its Status value (a ServiceControllerStatus number; Stopped when there is none). Start and Stop
' set that status: no service program runs behind it.
Imports Microsoft.Win32

Public Enum ServiceControllerStatus
    Stopped = 1
    StartPending = 2
    StopPending = 3
    Running = 4
End Enum

''' <summary>
''' Thrown by WaitForStatus when the service does not reach the status in time.
''' </summary>
Public Class TimeoutException : Inherits Global.System.TimeoutException
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class ServiceController
    Private Const SERVICES_KEY As String = "SYSTEM\CurrentControlSet\Services"

    Private ReadOnly mname As String
    ''' <summary>
    ''' Read from the registry on first use, and again after Refresh.
    ''' </summary>
    Private mstatus As ServiceControllerStatus? = Nothing

    Public Sub New(ByVal name As String)
        mname = name
    End Sub

    ''' <summary>
    ''' One controller for each service the registry holds.
    ''' </summary>
    Public Shared Function GetServices() As ServiceController()
        Using services As RegistryKey = Registry.LocalMachine.OpenSubKey(SERVICES_KEY)
            If services Is Nothing Then Return New ServiceController() {}
            Return services.GetSubKeyNames.Select(Function(name) New ServiceController(name)).ToArray
        End Using
    End Function

    Public ReadOnly Property ServiceName As String
        Get
            Return mname
        End Get
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            Return CStr(Read("DisplayName", mname))
        End Get
    End Property

    Public ReadOnly Property Status As ServiceControllerStatus
        Get
            If Not mstatus.HasValue Then mstatus = CType(Read("Status", ServiceControllerStatus.Stopped), ServiceControllerStatus)
            Return mstatus.Value
        End Get
    End Property

    Public Sub Refresh()
        mstatus = Nothing
    End Sub

    Public Sub Start()
        If Read("Status", ServiceControllerStatus.Stopped) = ServiceControllerStatus.Running Then
            Throw New InvalidOperationException("Cannot start service " & mname & ": it is already running.")
        End If
        WriteStatus(ServiceControllerStatus.Running)
    End Sub

    Public Sub [Stop]()
        If Read("Status", ServiceControllerStatus.Stopped) = ServiceControllerStatus.Stopped Then
            Throw New InvalidOperationException("Cannot stop service " & mname & ": it is not started.")
        End If
        WriteStatus(ServiceControllerStatus.Stopped)
    End Sub

    Public Sub WaitForStatus(ByVal desiredStatus As ServiceControllerStatus)
        WaitForStatus(desiredStatus, TimeSpan.MaxValue)
    End Sub

    ''' <summary>
    ''' Reads the status again every quarter second until it is the desired one.
    ''' </summary>
    Public Sub WaitForStatus(ByVal desiredStatus As ServiceControllerStatus, ByVal timeout As TimeSpan)
        Dim watch As Stopwatch = Stopwatch.StartNew
        Refresh()
        While Status <> desiredStatus
            If watch.Elapsed >= timeout Then Throw New TimeoutException("Service " & mname & " did not reach " & desiredStatus.ToString & " in time.")
            Threading.Thread.Sleep(250)
            Refresh()
        End While
    End Sub

    Private Function Read(ByVal valueName As String, ByVal defaultValue As Object) As Object
        Using key As RegistryKey = OpenKey(False)
            Return key.GetValue(valueName, defaultValue)
        End Using
    End Function

    Private Sub WriteStatus(ByVal value As ServiceControllerStatus)
        Using key As RegistryKey = OpenKey(True)
            key.SetValue("Status", CInt(value))
        End Using
    End Sub

    Private Function OpenKey(ByVal writable As Boolean) As RegistryKey
        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(SERVICES_KEY & "\" & mname, writable)
        If key Is Nothing Then Throw New InvalidOperationException("Service " & mname & " was not found.")
        Return key
    End Function
End Class
