' Keeps process-wide state behind one lazily created instance: the log, the core configuration and
' a fixed list of login-failure error codes. The constructor is private, so callers reach
' everything through GetInstance. Log and Config are built on first read and can be replaced by
' assignment. The file also declares the native GetNativeSystemInfo call with its SYSTEM_INFO
' layout. Two members only throw, and their messages name what replaced them.
Imports BELVONO.Framework.Core.Utility


Public Class Singleton

    'declaration
    Public Declare Auto Sub GetNativeSystemInfo Lib "kernel32.dll" ( _
        ByRef lpSystemInfo As SYSTEM_INFO)

    ' Win32 Processor Architecture
    Private Const PROCESSOR_ARCHITECTURE_INTEL As Integer = 0
    Private Const PROCESSOR_ARCHITECTURE_IA64 As Integer = 6
    Private Const PROCESSOR_ARCHITECTURE_AMD64 As Integer = 9
    Private Const PROCESSOR_ARCHITECTURE_UNKNOWN As Integer = &HFFFF


    ' SYSTEM_INFO datatype
    Public Structure SYSTEM_INFO
        ''' <summary>
        ''' The fields keep the native order and sizes because GetNativeSystemInfo fills the
        ''' structure in place by reference; the pointer-sized members use IntPtr so the layout fits
        ''' both 32- and 64-bit processes.
        ''' </summary>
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


    Private Shared myInstance As Singleton
    Private mobjLogEntries As LogEntries
    Public Property Log() As LogEntries
        Get
            If mobjLogEntries Is Nothing Then
                mobjLogEntries = New LogEntries
            End If

            Return mobjLogEntries
        End Get
        Set(ByVal value As LogEntries)
            mobjLogEntries = value
        End Set
    End Property

    Private Sub New()
    End Sub

#Region "Dim as Singleton"
    Public Shared Function GetInstance() As Singleton
        ' Made on the first call and returned unchanged after that.
        If myInstance Is Nothing Then
            myInstance = New Singleton
        End If

        Return myInstance
    End Function
#End Region

#Region "Dim as Login error codes"
    Public ReadOnly Property LoginFailedErrorCodes() As ArrayList
        Get
            ' Each read builds a new list of fourteen codes, so a caller that changes its copy
            ' does not affect anyone else.
            Dim arrCodes As New ArrayList

            arrCodes.Add(4064)
            arrCodes.Add(18450)
            arrCodes.Add(18451)
            arrCodes.Add(18452)
            arrCodes.Add(18456)
            arrCodes.Add(18457)
            arrCodes.Add(18458)
            arrCodes.Add(18459)
            arrCodes.Add(18460)
            arrCodes.Add(18461)
            arrCodes.Add(18470)
            arrCodes.Add(18486)
            arrCodes.Add(18487)
            arrCodes.Add(18488)

            Return arrCodes

        End Get
    End Property
#End Region

#Region "Config"
    Private mconfig As Config = Nothing
    Public Property Config() As Config
        Get
            If mconfig Is Nothing Then
                ' Built from this assembly and the given resource name; later reads get the same
                ' object until a new one is assigned.
                mconfig = New Config(System.Reflection.Assembly.GetExecutingAssembly, "BELVONO.Framework.Core.conf.txt")
            End If

            Return mconfig
        End Get
        Set(ByVal value As Config)
            mconfig = value
        End Set
    End Property

    Public Function MainCatalogConfig() As Config
        ' Always throws, and the message names where this moved.
        Throw New NotImplementedException("Depricated. Moved to Catalog.MainCatalogConfig()")
    End Function
#End Region

#Region "Reflection"
    Public Property Safe() As Boolean
        Get
            Throw New NotImplementedException("Use Reflection.SafetyOn property")
        End Get
        Set(ByVal value As Boolean)
            Throw New NotImplementedException("Use Reflection.SafetyOn property")
        End Set
    End Property
#End Region

End Class
