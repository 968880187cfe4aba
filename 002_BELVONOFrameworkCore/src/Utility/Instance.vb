' Represents one SQL Server instance named as "server" or "server\name" and answers questions
' about it. It draws on the master catalog, the Windows service list, the registry and the
' application's Config tree. An instance is standard when a matching /Instances/ entry exists in
' Config; the constructor then loads that sub-config, which SAPassword, IsMain and
' ConfiguredCatalogs read. Edition, version, service name and configured catalogs are looked up
' once per object and cached, while Catalogs and ServiceController are queried again on every
' read. Shared members find the current instance from app settings or Config, and list running
' instances from the registry.
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.Configuration

Namespace Utility


    Public Class Instance

        ''' <summary>
        ''' mstrServiceName starts as an empty string, which ServiceName treats as not yet resolved.
        ''' mSAPassword starts as Nothing, so SAPassword falls back to the config until a value is
        ''' set.
        ''' </summary>
        Dim mstrName As String, mstrServer As String, intServiceNumber As Integer = 0, mSAPassword As String = Nothing, mstrServiceName As String = ""
        Dim mConf As Config

        ''' <summary>
        ''' The Static local lives per Instance object in VB, so each object queries the edition
        ''' once as sa; a Nothing result is queried again on the next read.
        ''' </summary>
        Private ReadOnly Property Edition As String
            Get
                Static ce As String = Nothing
                If ce Is Nothing Then ce = Master.ExecuteScaler("select serverproperty('edition')", UserType.sa)
                Return ce
            End Get
        End Property

        ''' <summary>
        ''' Lower-casing makes the match case-insensitive.
        ''' </summary>
        Private ReadOnly Property IsExpress As Boolean
            Get
                Return Edition.ToLower.Contains("express")
            End Get
        End Property

        ''' <summary>
        ''' Parsed with System.Version, so "10.50.1600.1" gives Major 10 and Minor 50; cached per
        ''' object like Edition.
        ''' </summary>
        Private ReadOnly Property Version As Version
            Get
                Static cf As Version = Nothing
                If cf Is Nothing Then
                    Dim sVer As String = Master.ExecuteScaler("select serverproperty('productversion')", UserType.sa)
                    cf = New Version(sVer)
                End If
                Return cf
            End Get
        End Property

        ''' <summary>
        ''' Only majors 8 to 11 are mapped. Any other major, for example 12, throws, and so does
        ''' MDFSizeLimit for Express editions of such versions.
        ''' </summary>
        Private ReadOnly Property EditionYear As Integer
            Get
                Select Case Version.Major
                    Case 8 : Return 2000
                    Case 9 : Return 2005
                    Case 10 : Return 2008
                    Case 11 : Return 2012
                    Case Else : Throw New Exception("Version doesn't correspond to a year: " & Version.ToString(4))
                End Select
            End Get
        End Property
        ''' <summary>
        ''' The ConnectionString app setting wins, and its DataSource is used. Without it, Config is
        ''' scanned for the first instance owning a catalog marked maincat = 1, named on the local
        ''' server; the GoTo leaves both loops at the first match. If nothing matches, strDatasource
        ''' stays Nothing and the constructor's Split throws a NullReferenceException.
        ''' </summary>
        Public Shared Function GetCurrentSOSInstance() As Instance
            Dim strConnectionString As String = ConfigurationManager.AppSettings("ConnectionString")


            Dim strDatasource As String = Nothing
            If strConnectionString Is Nothing Then
                Dim _conf As Config = Singleton.GetInstance.Config
                For Each inst As Config In _conf.QuerySubConfs("/Instances/")
                    For Each cat As Config In inst.QuerySubConfs("/SOSCatalogs/")
                        If cat.Query("maincat") = "1" Then
                            strDatasource = "(local)" & "\" & inst.Name
                            GoTo Exit_For
                        End If
                    Next
                Next
Exit_For:
            Else
                Dim b As New Data.SqlClient.SqlConnectionStringBuilder(strConnectionString)
                strDatasource = b.DataSource
            End If
            Return New Instance(strDatasource)
        End Function


        ''' <summary>
        ''' Reads the InstalledInstances multi-string value, using the WOW6432Node path on 64-bit
        ''' hosts. It keeps only names with one of the four listed prefixes whose service is found
        ''' and is not stopped. Names are upper-cased before the prefix test, so registry casing
        ''' does not matter. A missing SQL Server key throws; a missing value gives an empty list.
        ''' </summary>
        Public Shared ReadOnly Property AvailableInstances As Collections.ArrayList
            Get

                Dim reg As RegistryKey = Registry.LocalMachine
                Dim lent As LogEntries = Singleton.GetInstance.Log
                Dim _availableinstances As New Collections.ArrayList
                Dim strKey As String

                If LocalHost.GetInstance.Is64Bit Then
                    strKey = "SOFTWARE\WOW6432NODE\Microsoft\Microsoft SQL Server"
                Else
                    strKey = "SOFTWARE\Microsoft\Microsoft SQL Server"
                End If

                lent.AddDebug("Reg key " & strKey)

                reg = reg.OpenSubKey(strKey)

                If reg Is Nothing Then Throw New Exception("Registry key not found: " & strKey & vbNewLine & "Is MSSQL Server installed?")
                Dim objAllInstances As Object = reg.GetValue("Installedinstances")
                reg.Close()
                If Not objAllInstances Is Nothing Then
                    Dim astrInstanceNames As String() = objAllInstances
                    For Each strInstance As String In astrInstanceNames
                        strInstance = strInstance.ToUpper
                        If strInstance.StartsWith("SOSHOME") Or strInstance.StartsWith("SOSSCHOOL") Or strInstance.StartsWith("SOSSTUDENTSYNC") Or strInstance.StartsWith("SOSTEACHERSYNC") Then
                            Dim inst As New Instance("(local)\" & strInstance)
                            ' Each ServiceController read rescans every service, so the service
                            ' list is enumerated twice for each candidate.
                            If Not inst.ServiceController Is Nothing AndAlso inst.ServiceController.Status <> ServiceProcess.ServiceControllerStatus.Stopped Then
                                _availableinstances.Add(inst)
                            End If
                        End If
                    Next
                Else
                    lent.AddDebug("No instances found")
                End If
                Return _availableinstances
            End Get
        End Property

        ''' <summary>
        ''' Splits on backslash: "HOST" makes a default instance with Name Nothing, "HOST\INST" sets
        ''' both parts, and two or more backslashes throw. Config is loaded only for standard
        ''' instances, so mConf stays Nothing for default or unconfigured ones. Members that read
        ''' mConf then throw.
        ''' </summary>
        Public Sub New(ByVal strName As String)
            Dim astr As String() = strName.Split(New Char() {Chr(92)})

            If astr.Length = 1 Then
                mstrName = Nothing
                mstrServer = strName
            ElseIf astr.Length = 2 Then
                mstrServer = astr(0)
                mstrName = astr(1)
            Else
                Throw New Exception("Couldn't parse server\instance")
            End If
            If IsStandard Then mConf = Singleton.GetInstance.Config.QuerySubConf("/instances/" & mstrName)
        End Sub

        ''' <summary>
        ''' Rebuilt from FullName, so only server and name carry over. A set SAPassword, a replaced
        ''' Config and cached edition, version or service name are not kept, and the config is
        ''' looked up again.
        ''' </summary>
        Public Function Clone() As Instance
            Return New Instance(FullName)
        End Function

        ''' <summary>
        ''' The Friend setter lets framework code swap the sub-config that SAPassword, IsMain and
        ''' ConfiguredCatalogs read.
        ''' </summary>
        Friend Property Config() As Config
            Get
                Return mConf
            End Get
            Set(ByVal Value As Config)
                mConf = Value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return mstrName
            End Get
            Set(ByVal Value As String)
                mstrName = Value
            End Set
        End Property

        Public ReadOnly Property FriendlyName() As String
            Get
                If IsDefault Then Return Server Else Return Server & "\" & Name
            End Get
        End Property

        ''' <summary>
        ''' A standard instance is one for which a config exists.
        ''' A config exists for instances created by the SOS Install
        ''' </summary>
        Public ReadOnly Property IsNonStandard() As Boolean
            Get
                ' A default instance is always non-standard. Otherwise the name is compared
                ' case-insensitively with each /Instances/ sub-config name, reading the config
                ' anew on every call.
                If IsDefault Then Return True
                Dim conf As Config = Singleton.GetInstance.Config
                For Each instConf As Config In conf.QuerySubConfs("/Instances/")
                    If instConf.Name.ToLower = Name.ToLower Then Return False
                Next
                Return True
            End Get
        End Property

        ''' <summary>
        ''' A standard instance is one for which a config exists.
        ''' A config exists for instances created by the SOS Install
        ''' </summary>
        Public ReadOnly Property IsStandard() As Boolean
            Get
                Return Not IsNonStandard
            End Get
        End Property

        'Name is null<-->instance is default
        Public ReadOnly Property IsDefault() As Boolean
            Get
                ' Name has a public setter, so this can change after construction, but mConf and
                ' an already cached ServiceName are not recomputed.
                Return mstrName Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns a new Catalog on every read, so settings made on one, such as
        ''' RetryFailedConnections, do not carry over to the next read.
        ''' </summary>
        Public ReadOnly Property Master() As Catalog
            Get
                Return New Catalog("master", Me)
            End Get
        End Property

        ''' <summary>
        ''' A password set through this property wins. Otherwise the sapwd entry is decrypted; in VB
        ''' a missing entry also compares equal to "" and gives Nothing. Relies on mConf, so for
        ''' non-standard instances only a set password works.
        ''' </summary>
        Public Property SAPassword() As String
            Get
                If Not mSAPassword Is Nothing Then Return mSAPassword
                Dim pwd As String = mConf.Query("sapwd")
                If pwd = "" Then Return Nothing
                Return pwd.Decrypt
            End Get
            Set(ByVal Value As String)
                mSAPassword = Value
            End Set
        End Property


        ''' <summary>
        ''' The same maincat = 1 test GetCurrentSOSInstance uses to choose an instance.
        ''' </summary>
        Public ReadOnly Property IsMain() As Boolean
            Get
                For Each conf As Config In mConf.QuerySubConfs("/SOSCatalogs/")
                    If conf.Query("maincat") = "1" Then Return True
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Filters the live catalog list; VB's And does not short-circuit, so IsSOS and IsArchive
        ''' are both evaluated for every catalog.
        ''' </summary>
        Public ReadOnly Property SOSCatalogs() As Catalogs
            Get
                Dim cats As New Catalogs(Me)
                For Each cat As Catalog In Catalogs
                    If cat.IsSOS And Not cat.IsArchive Then cats.Add(cat)
                Next
                Return cats
            End Get
        End Property

        ''' <summary>
        ''' Master is read once into a local because CloseReader must be called on the same Catalog
        ''' that opened the reader. Each read queries sysdatabases again and returns a new Catalogs
        ''' bound to this instance.
        ''' </summary>
        Public ReadOnly Property Catalogs() As Catalogs
            Get
                Dim cats As New Catalogs(Me)
                Dim masterCat As Catalog = Master
                Dim reader As Data.SqlClient.SqlDataReader = masterCat.ExecuteReader("select distinct [name] from sysdatabases", UserType.sa, New Data.SqlClient.SqlParameter() {})
                While reader.Read
                    cats.Add(New Catalog(CStr(reader("name")), Me))
                End While
                masterCat.CloseReader()
                Return cats
            End Get
        End Property

        ''' <summary>
        ''' Built once per object from the /SOSCatalogs/ sub-config names, without asking the
        ''' server, so later config changes are not seen. Uses the parameterless Catalogs
        ''' constructor, unlike Catalogs and SOSCatalogs, which pass Me.
        ''' </summary>
        Public ReadOnly Property ConfiguredCatalogs As Catalogs

            Get
                Static cd As Catalogs = Nothing
                If cd Is Nothing Then
                    cd = New Catalogs
                    For Each conf As Config In mConf.QuerySubConfs("/SOSCatalogs/")
                        cd.Add(New Catalog(conf.Name, Me))
                    Next
                End If
                Return cd
            End Get
        End Property

#Region "Add Catalog"

        ''' <summary>
        ''' Binds the catalog to this instance first, then hands it to Add on a newly queried
        ''' Catalogs list along with the create and overwrite flags.
        ''' </summary>
        Public Sub AddCatalog(ByVal cat As Catalog, ByVal create As Boolean, ByVal overwriteExistingFiles As Boolean)
            cat.Instance = Me
            Catalogs.Add(cat, create, overwriteExistingFiles)
        End Sub

        Public Sub AddCatalog(ByVal cat As Catalog, ByVal create As Boolean)
            AddCatalog(cat, create, False)
        End Sub

        ''' <summary>
        ''' Calls the two-argument Catalogs.Add directly instead of going through the overloads
        ''' above.
        ''' </summary>
        Public Sub AddCatalog(ByVal cat As Catalog)
            cat.Instance = Me
            Catalogs.Add(cat, False)
        End Sub

#End Region


        ''' <summary>
        ''' Waits with no timeout until the service reports Running. Every reference to
        ''' ServiceController rescans the services, so these calls use separate controller objects,
        ''' and a missing service throws on Nothing.
        ''' </summary>
        Public Sub StartService()
            If Not ServiceController.Status = ServiceControllerStatus.Running Then
                ServiceController.Start()
                ServiceController.WaitForStatus(ServiceControllerStatus.Running)
            End If
        End Sub

        ''' <summary>
        ''' Same pattern as StartService, waiting with no timeout for Stopped.
        ''' </summary>
        Public Sub StopService()
            If Not ServiceController.Status = ServiceControllerStatus.Stopped Then
                ServiceController.Stop()
                ServiceController.WaitForStatus(ServiceControllerStatus.Stopped)
            End If
        End Sub

        ''' <summary>
        ''' Compares ServiceName case-insensitively against the services of the local machine,
        ''' whatever Server holds. When none matches, it logs a warning and returns Nothing, which
        ''' NTService and AvailableInstances check.
        ''' </summary>
        Public ReadOnly Property ServiceController() As ServiceController
            Get
                Dim strServiceName As String = ServiceName.ToLower
                Dim asc As ServiceController() = ServiceController.GetServices

                For i As Integer = 0 To asc.Length - 1
                    If asc(i).ServiceName.ToLower = strServiceName Then Return asc(i)
                Next
                Singleton.GetInstance.Log.AddWarn("Couldn't find ServiceControler for instance: " & FriendlyName)
                Return Nothing
            End Get
        End Property


        Public ReadOnly Property NTService() As SqlNTService
            Get
                Dim sc As ServiceController = ServiceController
                If sc Is Nothing Then Return Nothing
                Return New SqlNTService(sc)
            End Get
        End Property

        ''' <summary>
        ''' Same text as FriendlyName; Clone relies on it passing back through the constructor.
        ''' </summary>
        Public ReadOnly Property FullName As String
            Get
                If IsDefault Then Return Server Else Return Server & "\" & Name
            End Get
        End Property

        Public ReadOnly Property ServiceName() As String
            Get
                If mstrServiceName = "" Then
                    If IsDefault Then
                        Dim c As Catalog = Master
                        c.RetryFailedConnections = False
                        mstrServiceName = c.ExecuteScaler("select @@SERVICENAME", UserType.sa)
                    Else
                        mstrServiceName = "MSSQL" & "$" & Name
                    End If
                End If
                Return mstrServiceName
            End Get
        End Property

        ''' <summary>
        ''' An empty server part, as from "\NAME", is shown as "(local)". IIf returns Object,
        ''' converted back to String.
        ''' </summary>
        Public ReadOnly Property Server() As String
            Get
                Return IIf(mstrServer.Length > 0, mstrServer, "(local)")
            End Get

        End Property

        ''' <summary>
        ''' Wraps the name in brackets and doubles each closing bracket inside it, so a]b becomes
        ''' [a]]b]. Nothing passes through unchanged.
        ''' </summary>
        Private Shared Function SqlIdentifier(ByVal name As String) As String
            If name Is Nothing Then Return name
            Return "[" & name.Replace("]", "]]") & "]"
        End Function

        ''' <summary>
        ''' Doubles single quotes for use inside a T-SQL string, so it's becomes it''s; the caller
        ''' adds the surrounding quotes.
        ''' </summary>
        Private Shared Function SqlLiteral(ByVal value As String) As String
            If value Is Nothing Then Return value
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Builds one CREATE DATABASE statement with fixed file folders and sizes. The data file is
        ''' named cat_dat and the log cat_log, and both files use the catalog name. cat is
        ''' bracket-quoted where it is an identifier and quote-doubled where it sits in a string.
        ''' After the statement runs as sa, the new catalog is found through GetCatalog, which
        ''' queries sysdatabases again.
        ''' </summary>
        Public Function CreateDatabase(ByVal cat As String) As Catalog
            Dim strSQL As String
            strSQL = "CREATE DATABASE " & SqlIdentifier(cat) & " ON ( NAME = " & SqlIdentifier(cat & "_dat") & "," & _
            " FILENAME = '" & "c:\Program Files\microsoft sql server\" & SqlLiteral(cat) & ".mdf" & "'," & _
            " SIZE = 10, MAXSIZE = 50, FILEGROWTH = 5 )" & _
            " LOG ON ( NAME = '" & SqlLiteral(cat & "_log") & "', FILENAME = '" & _
            "c:\Program Files\microsoft sql server\" & SqlLiteral(cat) & ".ldf" & _
            "', SIZE = 5MB, MAXSIZE = 25MB," & _
            " FILEGROWTH = 5MB )"

            Master.ExecuteNonQuery(strSQL, UserType.sa, True)
            Return GetCatalog(cat)

        End Function
        Public Function CreateDatabaseForAttach(ByVal cat As String, ByVal MDF As System.IO.FileInfo) As Catalog
            Throw New NotImplementedException("CreateDatabaseForAttach is imcomplete")
        End Function


        ''' <summary>
        ''' Case-insensitive name match over a fresh Catalogs query; returns Nothing when no catalog
        ''' matches.
        ''' </summary>
        Public Function GetCatalog(ByVal strCatalog As String) As Catalog
            For Each cat As Catalog In Me.Catalogs
                If cat.Name.ToUpper = strCatalog.ToUpper Then Return cat
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Sends one batch that drops the login if it exists, recreates it with the given password
        ''' and adds it to the dbcreator role, so any earlier password or settings of that login are
        ''' replaced. A Nothing password throws before anything is sent.
        ''' </summary>
        Public Sub EnsureLogin(ByVal strLogin As String, ByVal strPassword As String)
            Dim strSQL As String
            strSQL = ""

            If Not strPassword Is Nothing Then
                strSQL &= "if exists (select * from master.dbo.syslogins where name = '" & SqlLiteral(strLogin) & "')" & vbNewLine
                strSQL &= "begin" & vbNewLine
                strSQL &= "drop login " & SqlIdentifier(strLogin) & vbNewLine
                strSQL &= "end" & vbNewLine

                strSQL &= "create login " & SqlIdentifier(strLogin) & " with password='" & SqlLiteral(strPassword) & "'" & vbNewLine
                strSQL &= "exec sp_addsrvrolemember '" & SqlLiteral(strLogin) & "', 'dbcreator'"
                Master.ExecuteNonQuery(strSQL, UserType.sa, True)
            Else
                Throw New Exception("Could not obtain information for: " & strLogin)
            End If
        End Sub
        ''' <summary>
        ''' Non-Express editions get 16 TB. Express 2005 gets 4 GB. Express 2008 gets 10 GB from
        ''' 10.50 on and 4 GB before it, so 10.0 gives 4 GB and 10.50 gives 10 GB.
        ''' </summary>
        Public ReadOnly Property MDFSizeLimit As Long
            Get

                Dim express05 As Long = New ByteConverter("4 GB").Bytes
                Dim express08 As Long = New ByteConverter("10 GB").Bytes
                Dim max08 As Long = New ByteConverter("16 TB").Bytes

                If IsExpress Then
                    If EditionYear = 2005 Then
                        Return express05
                    ElseIf EditionYear = 2008 Then
                        If Version >= New Version("10.50") Then
                            Return express08
                        Else
                            Return express05
                        End If
                    Else
                        ' 2012 (11.x) is past 10.50 and gets 10 GB; 2000 (8.x) gets 4 GB.
                        Return If(Version >= New Version("10.50"), express08, express05)
                    End If
                Else
                    Return max08
                End If

            End Get
        End Property

        ''' <summary>
        ''' "simple" and "full" give the same server\name text, lower-cased; any other style throws.
        ''' </summary>
        Public Overloads Function ToString(ByVal strStyle As String) As String
            Dim retval As String
            Select Case strStyle
                Case "simple" : retval = FriendlyName

                Case "full"
                    retval = Server
                    If Not IsDefault Then retval &= "\" & Name

                Case Else
                    Throw New NotImplementedException("Style not implemented: " & strStyle)
            End Select
            Return retval.ToLower
        End Function

        ''' <summary>
        ''' The lower-cased FriendlyName, as produced by the "simple" style.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ToString("simple")
        End Function


    End Class


End Namespace
