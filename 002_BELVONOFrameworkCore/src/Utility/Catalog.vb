' Wraps one SQL Server database on an instance: it resolves the database's settings from the
' application config, builds per-user connection strings, runs SQL, and performs administrative
' work such as attach, detach, backup, restore, create, drop, user and login repair, and schema
' migration. A single connection and command are shared by ExecuteReader, ExecuteScaler,
' ExecuteNonQuery and the lazy property loaders. ExecuteReader leaves that connection open, so
' callers must close the reader and the connection before running the next statement on the same
' object. Server-level operations go through the Master property, a separate object with its own
' connection. Metadata such as tables, views, file paths and file sizes is loaded on first use and
' cached per object.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports System.IO

Namespace Utility

	Public Class Catalog

#Region " Declarations "
		''' <summary>
		''' Raised once for each non-empty batch that ExecuteNonQuery runs, carrying the rounded-up
		''' share of batches processed so far.
		''' </summary>
		Public Event BatchProgressUpdate(ByVal intPercent As Integer)

		Private mname As String
		Private minstance As Instance
		''' <summary>
		''' The one connection used by every Execute method except CallProc, so only one open reader
		''' per object can be in use at a time.
		''' </summary>
		Private mobjConn As New SqlConnection
		''' <summary>
		''' Created lazily by SQLCommand and bound to mobjConn.
		''' </summary>
		Private mobjCmd As SqlCommand
		Private mstrServer As String = ""

		Private Const RETRY_CONNECT_MAX As Integer = 5
		''' <summary>
		''' Counts consecutive failed connect attempts in OpenConnection, and is reset on success or
		''' when giving up.
		''' </summary>
		Private mintRetries As Integer = 0

		Private mobjLDF As File
		Private mobjMDF As File
		''' <summary>
		''' The last reader returned by ExecuteReader, kept so the next ExecuteReader or CloseReader
		''' can close it.
		''' </summary>
		Private mdr As SqlClient.SqlDataReader
		Private mlogSql As Boolean = True
		Private mRetryFailedConnections As Boolean = True
#End Region

#Region " Properties "
		''' <summary>
		''' Only set by the constructor for master or SOS catalogs; for any other catalog it stays
		''' Nothing, so members that query it need one of those kinds.
		''' </summary>
		Protected mConf As Config
		Private mblnFallbackConfig As Boolean
		Private mTables As Tables = Nothing
		Private mviews As Views

		''' <summary>
		''' Supplies the user for the single-argument ExecuteReader, ExecuteScaler and
		''' ExecuteNonQuery overloads, which throw when it is unset.
		''' </summary>
		Public Property UserTypeForExecute As UserType? ' SHOULD BE REPLACING THIS.USERTYPE = , ExecuteScaler("x", ut), etc etc
#End Region

#Region " Constructor "


		'used for stuff like SOSHOME% catalogs which are weird
		Protected Sub New(ByVal name As String)
			Me.Name = name
		End Sub

		''' <summary>
		''' Copies every field except the cached tables, views, user and file-size values, so the
		''' new object shares the same connection and command objects.
		''' </summary>
		Protected Sub New(ByVal cat As Catalog) 'copy constructor!  Makes a new catalog from an existing one. 
			Me.mname = cat.mname
			Me.minstance = cat.minstance
			Me.mobjConn = cat.mobjConn
			Me.mobjCmd = cat.mobjCmd
			Me.mstrServer = cat.mstrServer
			Me.mintRetries = cat.mintRetries
			Me.mobjLDF = cat.mobjLDF
			Me.mobjMDF = cat.mobjMDF
			Me.mdr = cat.mdr
			Me.mlogSql = cat.mlogSql
			Me.mRetryFailedConnections = cat.mRetryFailedConnections
			Me.mConf = cat.mConf
			Me.mblnFallbackConfig = cat.mblnFallbackConfig
			Me.UserTypeForExecute = cat.UserTypeForExecute
		End Sub

		Public Function Clone() As Catalog
			' The cloned instance gets a fresh catalog built through the main constructor, so its
			' config is looked up again.
			Return New Catalog(Me.Name, Me.Instance.Clone)
		End Function

		''' <summary>
		''' Loads the catalog's config node; for non-standard instances it first searches every
		''' configured instance for a same-named catalog marked default, and if no normal node
		''' exists it falls back to a FallBackCatalogs entry.
		''' </summary>
		Public Sub New(ByVal catName As String, ByVal inst As Instance)
			Me.minstance = inst
			Me.mname = catName

			' Only master and SOS-named catalogs have config nodes, so every other catalog keeps
			' mConf as Nothing.
			If Not Me.IsMaster AndAlso Not Me.IsSOS Then Exit Sub

			Dim configRoot As Config = Singleton.GetInstance.Config()
			' For example, catalog sosschool2009 on instance INST gives
			' "/Instances/INST/SOSCatalogs/SOSSCHOOL2009", because Name is trimmed and
			' upper-cased.
			Dim strPath = "/Instances/" & Me.Instance.Name & "/SOSCatalogs/" & Me.Name

			If inst.IsNonStandard Then
				strPath = ""
				For Each confInstance As Config In configRoot.QuerySubConfs("/Instances/")
					For Each confCat As Config In confInstance.QuerySubConfs("/SOSCatalogs/")
						' The name match ignores case, and the first catalog node marked default=1
						' wins; that instance's config is adopted only when the passed instance
						' has none.
						If catName.ToLower = confCat.Name.ToLower Then
							If confCat.Query("default") = "1" Then
								strPath = "/Instances/" & confInstance.Name & "/SOSCatalogs/" & Me.Name
								If inst.Config Is Nothing Then inst.Config = confInstance
								Exit For
							End If
						End If
					Next
					' Leaves the outer loop too once a match set strPath; if nothing matched,
					' strPath stays empty and no config is loaded.
					If strPath <> "" Then Exit For
				Next
			End If


			If strPath <> "" Then
				mConf = configRoot.QuerySubConf(strPath)
				If mConf Is Nothing Then
					' The fallback flag is set only when the fallback node exists, so a missing
					' catalog leaves both mConf Nothing and the flag False.
					strPath = "/FallBackCatalogs/" & Me.Name
					mConf = configRoot.QuerySubConf(strPath)
					If Not mConf Is Nothing Then mblnFallbackConfig = True
				End If
			End If
		End Sub


		Public Property Tables() As Tables
			Get
				' Loaded once from sys.tables as sa; the connection is closed afterwards because
				' ExecuteReader leaves it open.
				If mTables Is Nothing Then
					mTables = New Tables(Me)

					Dim dr As SqlDataReader = Me.ExecuteReader("select name from sys.tables", UserType.sa)
					Try
						While dr.Read
							mTables.Add(dr("name").ToString())
						End While
					Finally
						If dr IsNot Nothing Then dr.Dispose()
						CloseConnection()
					End Try


				End If
				Return mTables
			End Get
			Set(ByVal value As Tables)
				mTables = value
			End Set
		End Property

		Public Property Views() As Views
			Get
				' Loaded once from sys.views in the same way as Tables.
				If mviews Is Nothing Then
					mviews = New Views(Me)
					Dim dr As SqlDataReader = Me.ExecuteReader("select name from sys.views", UserType.sa)
					Try
						While dr.Read
							mviews.Add(dr("name").ToString)
						End While
					Finally
						If dr IsNot Nothing Then dr.Dispose()
						CloseConnection()
					End Try
				End If
				Return mviews
			End Get
			Set(ByVal value As Views)
				mviews = value
			End Set
		End Property

		' Returns whether this is an SOS database, like SOSSCHOOL2009 or SOSHOME2012
		Public ReadOnly Property IsSOS() As Boolean
			Get
				Dim name_upcase = Me.Name().ToUpper
				' Matches on name prefix only, ignoring case, so any suffix (usually a four-digit
				' year) is accepted.
				Return name_upcase.StartsWith("SOSHOME") Or name_upcase.StartsWith("SOSSCHOOL") Or name_upcase.StartsWith("SOSTEACHERSYNC") Or name_upcase.StartsWith("SOSSTUDENTSYNC")
			End Get
		End Property

		Public ReadOnly Property IsArchive() As Boolean
			Get
				' Name is already upper-cased, so a catalog named foo_archive also matches.
				Return Me.Name.EndsWith("_ARCHIVE")
			End Get
		End Property

		Public ReadOnly Property Config() As Config
			Get
				Return mConf
			End Get
		End Property

		Public ReadOnly Property FallBackConfig() As Boolean
			Get
				Return mblnFallbackConfig
			End Get
		End Property



		Public Sub New(ByVal intYear As Integer, ByVal strProg As String, ByVal objInstance As Instance)
			' Builds the name as "SOS" plus program plus year, for example 2009 and "SCHOOL" give
			' SOSSCHOOL2009.
			Me.New("SOS" & strProg & intYear, objInstance)
		End Sub


		Public ReadOnly Property Log() As LogEntries
			Get
				Return Singleton.GetInstance.Log
			End Get
		End Property

		Public Property LogSQL() As Boolean
			Set(ByVal Value As Boolean)
				mlogSql = Value
			End Set
			Get
				Return mlogSql
			End Get
		End Property

		Public Property Instance() As Instance
			Set(ByVal value As Instance)
				minstance = value
			End Set
			Get
				Return minstance
			End Get
		End Property

		Public Property RecoveryModel() As RecoveryModel
			Set(ByVal value As RecoveryModel)
				' Turns the enum value into its member name, which is pasted into the ALTER
				' DATABASE statement; the statement runs from master and the cached SysDatabase is
				' then updated to match.
				Dim modelName = [Enum].GetName(Me.RecoveryModel.GetType, value)

				Master.ExecuteNonQuery("alter database " + Me.Name + " set recovery " + modelName, UserType.sa)
				Me.SysDatabase.RecoveryModel = value

			End Set
			Get
				Return Me.SysDatabase.RecoveryModel
			End Get
		End Property

		Public ReadOnly Property SysDatabase() As SysDatabase
			Get
				' A Static local in an instance property, so each Catalog object builds its
				' SysDatabase once and reuses it.
				Static sysDb As SysDatabase = Nothing
				If sysDb Is Nothing Then
					sysDb = New SysDatabase(Me)
				End If
				Return sysDb
			End Get
		End Property
#End Region


#Region " ToString "

		''' <summary>
		''' Styles: "simple" gives the name, "full" gives server-qualified forms such as
		''' [SRV\INST].SOSSCHOOL2009, and "friendly" gives a display label; any other style throws
		''' NotImplementedException.
		''' </summary>
		Public Overloads Function ToString(ByVal strStyle As String) As String
			Dim strRet As String, instname As String = Me.Instance.Name
			Select Case strStyle
				Case "simple" 'includes only the catalog name (example: SOSSCHOOL2007)
					Return Me.Name

				Case "full"
					' A Nothing instance name is treated as the default instance, giving
					' SRV.SOSSCHOOL2009.
					If instname Is Nothing Then 'default instance
						Return Me.Server & "." & Me.Name
					Else
						Return "[" & Me.Server & "\" & instname & "]." & Me.Name
					End If

				Case "friendly" ' includes the prog and year as appropriate, but not the server name, so that you know if you want to be able to use this as part of a name you need to include the server.  Current implementation is to return the same thing for all sos type databases, and the description of the instance for other dbs.
					strRet = ""
					If Me.IsSOS Then
						strRet = "SOS "
						' Sync labels come from the instance name, not the catalog name, for
						' example "SOS Teacher Sync 2012"; otherwise the program is title-cased,
						' as in "SOS School 2009".
						If Me.IsSyncInstance Then
							strRet += IIf(Me.IsTeacherSyncInstance, "Teacher ", "Student ")
							strRet += "Sync "
						Else
							strRet &= StrConv(Me.Program, vbProperCase) & " "
						End If
						' The year is appended only when the name ends in four digits.
						If Me.Year() <> -1 Then strRet &= Me.Year().ToString
					Else
						If Me.IsMaster Then
							strRet = Me.Instance.Name & "." & Me.Name
						Else
							strRet = Me.Name
						End If

					End If
					Return strRet

				Case Else
					Throw New NotImplementedException("Catalog style: " & strStyle & " not implemented")


			End Select


		End Function

		Public Overrides Function ToString() As String
			Return Me.ToString("friendly")
		End Function


#End Region

#Region " Properties and stuff "

		Public Property Name() As String
			Set(ByVal Value As String)
				mname = Value
			End Set
			Get
				' Always trimmed and upper-cased on read, so comparisons against Name must use
				' upper case or ignore case.
				Return mname.Trim.ToUpper
			End Get
		End Property

		Public ReadOnly Property IsMaster() As Boolean
			Get
				Return Me.Name.ToLower() = "master"
			End Get
		End Property


		Public ReadOnly Property IsSyncInstance() As Boolean
			Get
				' Decided by the instance name containing SYNC; default instances are never sync
				' instances.
				Return Not Me.Instance.IsDefault AndAlso Me.Instance.Name.ToUpper.Contains("SYNC")
			End Get
		End Property

		Public ReadOnly Property IsTeacherSyncInstance() As Boolean
			Get
				Return Not Me.Instance.IsDefault AndAlso Me.Instance.Name.ToUpper.Contains("TEACHERSYNC")
			End Get
		End Property

		Public ReadOnly Property IsStudentSyncInstance() As Boolean
			Get
				Return Not Me.Instance.IsDefault AndAlso Me.Instance.Name.ToUpper.Contains("STUDENTSYNC")
			End Get
		End Property
		Public ReadOnly Property Server() As String
			Get
				Return minstance.Server
			End Get

		End Property


		''' <summary>
		''' Shared method with a Static local, so the first catalog found with maincat=1 is cached
		''' for the whole process; if none is found the search is repeated on every call.
		''' </summary>
		Public Shared Function GetMainCatalog() As Catalog
			Static mainCatalog As Catalog = Nothing
			If mainCatalog Is Nothing Then
				Dim configMain As Config = Singleton.GetInstance.Config
				For Each instance_conf As Config In configMain.QuerySubConfs("/Instances/")
					For Each catconf As Config In instance_conf.QuerySubConfs("/SOSCatalogs/")
						If catconf.Query("maincat") = "1" Then
							mainCatalog = New Catalog(catconf.Name, Instance.GetCurrentSOSInstance())
							' Retries are turned off on the main catalog so a dead server fails
							' fast instead of waiting through the retry loop.
							mainCatalog.RetryFailedConnections = False
							Exit For
						End If
					Next
					' Stops the outer loop after the first match.
					If mainCatalog IsNot Nothing Then Exit For
				Next
			End If
			Return mainCatalog
		End Function

		''' <summary>
		''' Same search as GetMainCatalog but uncached, returning the config node itself or Nothing.
		''' </summary>
		Public Shared Function MainCatalogConfig() As Config
			Dim configMain As Config = Singleton.GetInstance.Config
			For Each instance_conf As Config In configMain.QuerySubConfs("/Instances/")
				For Each catconf As Config In instance_conf.QuerySubConfs("/SOSCatalogs/")
					If catconf.Query("maincat") = "1" Then
						Return catconf
					End If
				Next
			Next
			Return Nothing
		End Function

		Public ReadOnly Property Program() As String
			Get
				' Prefixes are checked on the raw name, upper-cased; a name matching none of them
				' gives an empty string.
				Dim name_upcase As String = mname.ToUpper
				If name_upcase.StartsWith("SOSHOME") Then
					Return "HOME"
				ElseIf name_upcase.StartsWith("SOSSCHOOL") Then
					Return "SCHOOL"
				ElseIf name_upcase.StartsWith("SOSSTUDENTSYNC") Then
					Return "STUDENT SYNC"
				ElseIf name_upcase.StartsWith("SOSTEACHERSYNC") Then
					Return "TEACHER SYNC"
				End If
				Return ""
			End Get
		End Property

		Public ReadOnly Property Year() As Integer
			Get
				Dim intYear As Integer
				' Takes the last four characters of the raw name, for example SOSSCHOOL2009 gives
				' 2009 and master gives "ster", which fails to parse and returns -1.
				Dim strYear As String = Microsoft.VisualBasic.Right(mname, 4)
				If Integer.TryParse(strYear, intYear) Then
					Return intYear
				Else
					Return -1
				End If
			End Get
		End Property

		'Returns the version of the database using its internal version number
		Public Property DBVersion() As String
			Get
				' if this method fails, check the site's configfile, in particular make sure that the /sharedconnections/sa pwd is correct
				Return ExecuteScaler("select db_version from application_settings", UserType.sa).ToString.Trim
			End Get
			Set(ByVal value As String)
				'validate version string
				If value.Length >= 6 Then
					' The length check runs before trimming, so surrounding spaces count toward
					' the minimum of six characters.
					value = value.Trim
					ExecuteNonQuery("update application_settings set db_version = '" & Util.esc(value) & "'", UserType.sa)
				Else
					Throw New InformationalException("Version number is invalid")
				End If

			End Set
		End Property

		Public Sub TestConnection(ut As UserType)
			Dim retry As Boolean = RetryFailedConnections
			Try
				' The Finally restores the retry setting the catalog had before, so retries that
				' were off, as on the main catalog, stay off.
				RetryFailedConnections = False
				OpenConnection(ut)
				CloseConnection()
			Finally
				RetryFailedConnections = retry
			End Try
		End Sub

		Public Function NewConnection(ByVal ut As UserType) As SqlConnection
			' Each call builds a new, unpooled connection that this object does not track, so the
			' caller must dispose it.
			Return New SqlConnection(GetConnectionString(ut).ToString)
		End Function

		Public ReadOnly Property SAConnectionString() As String
			Get
				Return GetConnectionString(UserType.sa).ToString()
			End Get
		End Property

		Public ReadOnly Property SOSUserConnectionString() As String
			Get
				Return GetConnectionString(UserType.SOS).ToString()
			End Get
		End Property

		''' <summary>
		''' The sa password comes from the instance and the SOS credentials from config; any other
		''' UserType leaves the password empty and so throws.
		''' </summary>
		Public Function GetConnectionString(ut As UserType) As SqlConnectionStringBuilder
			Dim pword As String = ""
			Dim csb = Me.GeneralConnectionsString

			Select Case ut
				Case UserType.sa
					csb.UserID = "sa"
					pword = Me.Instance.SAPassword
				Case UserType.SOS
					csb.UserID = Me.SOSUserName
					pword = Me.SOSUserPassword
			End Select

			' An empty password is rejected before any connection attempt, naming the instance and
			' catalog in the message.
			If pword Is Nothing OrElse pword.Length() = 0 Then Throw New Exception("No " & ut.ToString & " password found for: " & Me.Instance.FriendlyName & "." & Me.Name())

			csb.Password = pword

			Return csb
		End Function

		Private ReadOnly Property GeneralConnectionsString As SqlConnectionStringBuilder
			Get
				' A new builder is made for each call, so callers can set the user and password
				' without affecting one another.
				Dim csb = New SqlConnectionStringBuilder
				csb.InitialCatalog = Me.Name
				csb.DataSource = Me.Server
				' Named instances are addressed as server\instance; the default instance uses the
				' server name alone.
				If Not Me.Instance.IsDefault Then
					csb.DataSource &= "\" & Me.Instance.Name
				End If

				csb.Pooling = False 'Prevents ultra-long timeouts in support situations if there is a network issue.
				csb.ConnectTimeout = 30 'Prevents ultra-long timeouts in support situations if there is a network issue.
				Return csb
			End Get
		End Property

		''' <summary>
		''' Opens the shared connection only when it is not already open, so an open connection is
		''' reused whatever user it was opened as, and ut only matters when it is closed.
		''' </summary>
		Public Sub OpenConnection( _
		  ByVal ut As UserType)
			Try
				Log.AddDebug("Is connection open")
				If mobjConn.State <> ConnectionState.Open Then
					Log.AddDebug("Connection not opened")
					If ut = UserType.sa Then
						mobjConn.ConnectionString = Me.SAConnectionString
					Else
						mobjConn.ConnectionString = Me.SOSUserConnectionString
					End If
					' The connection string is logged with the password masked.
					Dim csbLog As New SqlConnectionStringBuilder(mobjConn.ConnectionString)
					csbLog.Password = "********"
					Log.AddDebug("connstr: " & csbLog.ConnectionString)
					Log.AddDebug("Connected to " & Me.Instance.FriendlyName & "." & Me.Name)
					mobjConn.Open()
					If mintRetries > 0 Then
						Log.AddDebug("Connection finally succeeded after " & mintRetries & " attempt(s)")
						mintRetries = 0
					End If
				End If
			Catch ex As SqlClient.SqlException

				' Login failures listed in LoginFailedErrorCodes are never retried, and neither is
				' anything when RetryFailedConnections is False.
				Dim canRetry As Boolean = Me.mRetryFailedConnections And Not Singleton.GetInstance.LoginFailedErrorCodes.Contains(ex.Number)

				If canRetry Then 'try to reconnect 
					' Up to six retries, each after a five-second pause: the counter goes 1 to 6,
					' and the failure seen at 6 exceeds the limit of 5, so seven attempts in all,
					' each also bounded by the 30-second connect timeout.
					If mintRetries <= RETRY_CONNECT_MAX Then
						mintRetries += 1
						Log.AddDebug(ex.Message)
						Log.AddDebug("Retrying connect. Attempt: " & mintRetries)
						System.Threading.Thread.Sleep(5000)
						' Retries by recursion; a later success logs the attempt count and resets
						' the counter.
						OpenConnection(ut)
					Else
						Log.AddErr("Giving up connecting connecting after " & mintRetries & " attempt(s)")
						mintRetries = 0
						Throw ex 'toss is up
					End If
				Else
					Throw ex 'toss it up
				End If


			Catch ex As Exception
				Throw ex
			End Try

			Exit Sub
		End Sub
		Public Sub CloseConnection()
			' Any state other than Closed is closed, which also ends a reader still reading on
			' this connection.
			If mobjConn.State <> ConnectionState.Closed Then
				Log.AddDebug("Disconnecting from " & Me.Name)
				mobjConn.Close()
			End If
		End Sub

		Public Sub CloseReader()
			' Closes the last reader before closing the connection, leaving the object ready for
			' the next statement.
			If Not mdr Is Nothing AndAlso Not mdr.IsClosed Then mdr.Close()
			CloseConnection()
		End Sub
#End Region

#Region " Execute "

		Public Function ExecuteReader(ByVal sql As String) As SqlClient.SqlDataReader
			If Not UserTypeForExecute.HasValue Then Throw New Exception("Set UserType on Catalog so correct user can be used.")
			Return ExecuteReader(sql, Me.UserTypeForExecute)
		End Function

		''' <summary>
		''' Returns an open reader over the shared connection; the caller must close it, or call
		''' CloseReader or CloseConnection, before another statement runs on this object.
		''' </summary>
		Public Function ExecuteReader(ByVal sql As String, ByVal ut As UserType, ByVal ParamArray params() As SqlClient.SqlParameter) As SqlClient.SqlDataReader
			CloseReader()	   'prior data reader could still be open
			OpenConnection(ut)

			With SQLCommand
				.CommandText = sql
				' Parameters left from an earlier call are cleared before this call's parameters
				' are added.
				.Parameters.Clear()
			End With
			For Each p As SqlClient.SqlParameter In params
				SQLCommand.Parameters.Add(p)
			Next
			If LogSQL Then Log.AddDebug(sql)

			mdr = SQLCommand.ExecuteReader()

			Return mdr
		End Function

		Public Function ExecuteScaler(ByVal sql As String) As Object
			If Not UserTypeForExecute.HasValue Then Throw New Exception("Set UserType on Catalog so correct user can be used.")
			Return ExecuteScaler(sql, Me.UserTypeForExecute)
		End Function

		''' <summary>
		''' Closes the connection afterwards, so calling this while a reader from ExecuteReader is
		''' still in use ends that reader.
		''' </summary>
		Public Function ExecuteScaler(ByVal sql As String, ByVal ut As UserType) As Object
			OpenConnection(ut)
			If LogSQL Then Log.AddDebug(sql)
			SQLCommand.CommandText = sql
			Try
				Return SQLCommand.ExecuteScalar()
			Finally
				CloseConnection()
			End Try
		End Function

		Public Function ExecuteNonQuery(ByVal sql As String) As Integer
			If Not UserTypeForExecute.HasValue Then Throw New Exception("Set UserType on Catalog so correct user can be used.")
			Return ExecuteNonQuery(sql, Me.UserTypeForExecute)
		End Function

		''' <summary>
		''' Splits the script into batches, runs each non-empty one as sa or SOS on one connection,
		''' and returns the summed affected-row counts; the log flag only silences the echo of each
		''' batch's text.
		''' </summary>
		Public Function ExecuteNonQuery(ByVal sql As String, ByVal ut As UserType, Optional ByVal log As Boolean = True) As Integer
			Dim ret As Integer = 0, sql_batch As String = "", batch_count As Integer = 0, pct_complete As Integer = 0
			' Batches are split on lines holding only GO in any case, padded by spaces, tabs or
			' the pipe character, and ended by CRLF or by the LF that AppendLine writes under Mono.
			' Example: "select 1\r\nGO\r\nselect 2" gives two batches.
			Dim strBatches() As String = System.Text.RegularExpressions.Regex.Split(sql, "^[ |\t]*[gG][oO][ |\t]*\r?\n", RegexOptions.Multiline)
			If strBatches.Length > 0 Then
				Try
					OpenConnection(ut)
					For Each sql_batch In strBatches
						batch_count += 1
						If sql_batch.Trim.Length > 0 Then
							SQLCommand.CommandText = sql_batch
							If LogSQL And log Then Me.Log.AddDebug(sql_batch)
							ret += SQLCommand.ExecuteNonQuery
							' Empty batches are skipped but still counted, so with three batches
							' the reported values are 34, 67 and 100.
							pct_complete = Math.Ceiling(batch_count / strBatches.Length * 100)
							Me.Log.AddDebug("Batch: " & batch_count & " (" & pct_complete & "%)")
							RaiseEvent BatchProgressUpdate(pct_complete)
						End If
					Next
				Finally
					' The connection is closed even when a batch throws, and batches that already
					' ran are not undone.
					CloseConnection()
				End Try
			End If
			Return ret
		End Function

		'USAGE:
		'    'Call the stored procedure
		'    Dim dt As DataTable = CallProc("cascade_rollover", New With {.intyear = 2008})	
		Public Function CallProc(ByVal sproc As String, paramObject As Object) As DataTable
			' Uses its own SOS connection inside Using, so the shared connection and any open
			' reader are left untouched.
			Dim ret = New DataTable

			'currently works on SOS UserType only because config.vb provides connection strings ONLY for that user
			Using cn As SqlConnection = Me.NewConnection(UserType.SOS)
				Dim cmd As System.Data.SqlClient.SqlCommand = cn.CreateCommand()
				With cmd
					.CommandType = CommandType.StoredProcedure
					.CommandText = sproc

					' Each public property of the parameter object becomes a parameter named after
					' it, for example .intyear = 2008 becomes @intyear with the value 2008.
					For Each prop As PropertyInfo In paramObject.GetType.GetProperties
						Dim argName = "@" + prop.Name
						Dim argVal = prop.GetValue(paramObject, Nothing)
						.Parameters.AddWithValue(argName, argVal)
					Next
				End With

				cn.Open()
				Dim adapter As SqlDataAdapter = New SqlDataAdapter(cmd)
				adapter.Fill(ret)
			End Using
			Return ret
		End Function
#End Region

#Region " Hidden Implementation "
		'This only fires when we need the SQL Command object - at which point we know our Catalog's Connection is good to go
		Private ReadOnly Property SQLCommand() As SqlClient.SqlCommand
			Get
				If mobjCmd Is Nothing Then
					mobjCmd = New SqlClient.SqlCommand
					mobjCmd.Connection = mobjConn
					' A 1800-second (30-minute) timeout applies to every statement run through the
					' shared command.
					mobjCmd.CommandTimeout = 1800
				End If
				Return mobjCmd
			End Get
		End Property
#End Region

#Region " SOS Catalog type specifics "

		Public ReadOnly Property IsDBVersionLatest() As Boolean
			Get
				' An exact, case-sensitive match of the trimmed database version against the
				' trimmed config value.
				Return Me.DBVersion = Me.LatestDBVersion
			End Get
		End Property


		Public ReadOnly Property LatestDBVersion() As String
			Get
				' Read from the catalog's config node, so this needs a catalog that has one.
				Return mConf.Query("latestdbversion").Trim

				'was going to goto filesystem, but now just cache it in config because that's the only way we can access it from the client where we have no filesystem
			End Get
		End Property

		Public ReadOnly Property LDF() As File
			Get
				' Loaded from sysfiles on first access; if no file ends in LDF the query runs
				' again on the next access.
				If mobjLDF Is Nothing Then SetDBFileInfo()
				Return mobjLDF
			End Get
		End Property


		Public ReadOnly Property MDF() As File
			Get
				If mobjMDF Is Nothing Then SetDBFileInfo()
				Return mobjMDF
			End Get
		End Property

		Private Sub SetDBFileInfo()
			Dim dr As SqlClient.SqlDataReader = ExecuteReader("select filename from sysfiles", UserType.sa)
			Dim str_file As String

			' Classifies each file by its extension, ignoring case; when several files share an
			' extension, the last one read wins.
			Do While dr.Read
				str_file = dr(0) '(in first column)

				str_file = str_file.Trim
				If str_file.EndsWith("LDF", StringComparison.CurrentCultureIgnoreCase) Then
					mobjLDF = New File(str_file)
				ElseIf str_file.EndsWith("MDF", StringComparison.CurrentCultureIgnoreCase) Then
					mobjMDF = New File(str_file)
				End If
			Loop
			dr.Close()
			CloseConnection()
		End Sub

		'Should be called before detachments/attachments, renaming, backup and restore
		Public Sub ForgetDBLoads()
			mobjLDF = Nothing
			mobjMDF = Nothing
		End Sub

		Public Sub Attach(ByVal MDF As File)
			Me.Attach(MDF, Nothing)
		End Sub
		Public Sub Attach(ByVal MDF As File, ByVal LDF As File)
			' Attaches under the raw stored name rather than the upper-cased Name, through master;
			' the log file is added only when given.
			Dim strSql As String = "Execute sp_attach_db '" & Util.esc(mname) & "', '" & Util.esc(MDF.FullName) & "'"
			If Not LDF Is Nothing Then strSql += ", '" & Util.esc(LDF.FullName) & "'"
			Master.ExecuteNonQuery(strSql, UserType.sa)
			ForgetDBLoads()

		End Sub

		Public Sub Detach()
			' Detaches through master only when sysdatabases lists the catalog, and otherwise only
			' logs a warning.
			If Me.IsAttached Then
				Dim strSql As String = "Execute sp_detach_db '" & Util.esc(Me.Name) & "'"
				Master.ExecuteNonQuery(strSql, UserType.sa)
			Else
				Log.AddWarn("Refusing to detach unattached catalog: " & Me.Name)
			End If
		End Sub


		Public ReadOnly Property IsAttached() As Boolean
			Get
				Dim strSql As String = "select count(*) from sysdatabases where name = '" & Util.esc(Me.Name) & "'"
				' True only when exactly one sysdatabases row has this name.
				Return (Master.ExecuteScaler(strSql, UserType.sa) = 1)
			End Get
		End Property
		Public ReadOnly Property Exists() As Boolean
			Get
				Return Me.IsAttached()
			End Get
		End Property

		Public ReadOnly Property Master() As Catalog
			Get
				' A new master catalog on the same instance is built on every access, each with
				' its own connection, so its use does not touch this object's connection.
				Return New Catalog("master", Me.Instance)
			End Get
		End Property


		Public ReadOnly Property SOSUserName() As String
			Get
				Dim whose_db_is_this As String = ""

				If Me.IsSOS Then
					' SOS catalogs read the user name from config, and mmupdate catalogs borrow it
					' from the main catalog; any other catalog throws.
					whose_db_is_this = Me.mConf.Query("sosuid").Trim
				ElseIf Me.IsMMUpdate Then 'for revision catalog use the SOS user from the Main catalog
					whose_db_is_this = GetMainCatalog.SOSUserName
				Else
					Throw New Exception("Invalid database type; no user name available.")
				End If

				If whose_db_is_this = "" Then Throw New Exception("SOS user not found for: " & Me.ToString & ". Check config")
				Return whose_db_is_this
			End Get
		End Property
		Public ReadOnly Property SOSUserPassword() As String
			Get
				Dim whose_db_pw_is_this As String = ""

				If Me.IsSOS Then
					' The config holds the password encrypted, and it is decrypted only on return;
					' the mmupdate branch returns the main catalog's already-decrypted password
					' directly.
					whose_db_pw_is_this = Me.mConf.Query("sospwd").Trim
				ElseIf Me.IsMMUpdate Then 'for revision catalog use the SOS user from Main beause revision user no longer has sufficient priv for repopulate schema
					Return GetMainCatalog.SOSUserPassword
				Else
					Throw New Exception("Invalid database type; no password available.")
				End If

				If whose_db_pw_is_this = "" Then Throw New Exception("SOS user password not found for catalog: " & Me.Name & ". Check Config file")
				Return whose_db_pw_is_this.Decrypt
			End Get
		End Property

		Private Const REVISION_CATALOG_PREFIX As String = "mmupdate"


		Public ReadOnly Property IsMMUpdate() As Boolean
			Get
				' Compared against MMUPDATE because Name is upper-case.
				Return Me.Name.StartsWith(REVISION_CATALOG_PREFIX.ToUpper)
			End Get
		End Property

		Public ReadOnly Property IsReady() As Boolean
			Get
				' Ready means ErrorMessage found nothing: a name is set, a named instance has a
				' name, and the name ends in four digits.
				Return Me.ErrorMessage.Length = 0
			End Get
		End Property

		Public ReadOnly Property ErrorMessage() As String
			Get
				Dim strRet As String, intYr As Integer
				strRet = ""
				If Me.mname.Length = 0 Then
					strRet &= "No database/catalog specified" & vbCrLf
				End If

				If Not Me.Instance.IsDefault AndAlso Me.Instance.Name.Length = 0 Then
					strRet &= "No server\instance specified"
				End If


				Try
					intYr = Me.Year
					If intYr = -1 Then strRet &= "Catalog name must end in a year (YYYY)" & vbCrLf
				Catch ex As Exception
					strRet &= "Catalog name must end in a year (YYYY)" & vbCrLf
				End Try

				Return strRet

			End Get
		End Property

		Public Sub Backup(ByVal file As File)
			' The target file is removed first, and WITH INIT also overwrites any backup sets
			' already in it; the backup runs on this catalog's own connection as sa.
			file.Delete()
			Dim strSql As String
			strSql = "backup database " & Me.Name & " to disk = N'" & Util.esc(file.FullName) & "' with init"
			Me.ExecuteNonQuery(strSql, UserType.sa)
			Return
		End Sub

		Public Sub Restore(ByVal bkFile As File)
			Me.Restore(bkFile, False)
			' Cached file paths are cleared after the restore, since the files may have changed.
			ForgetDBLoads()
		End Sub

		''' <summary>
		''' Builds a single batch run from master that sets the database to single-user (rolling
		''' back other sessions), restores with REPLACE and RECOVERY, optionally moves the files,
		''' and then sets it back to multi-user.
		''' </summary>
		Public Sub Restore(ByVal bkFile As File, ByVal blnMove As Boolean)
			Dim Sql As String, ldflogicalname As String, mdflogicalname As String

			Sql = "alter database " & Me.Name & " set single_user with rollback immediate;"
			Sql &= "restore database " & Me.Name & " from disk = '" & Util.esc(Trim(bkFile.FullName)) & "' with replace, recovery"


			If blnMove Then
				' Takes the first row of the backup's file list as the data file and the second as
				' the log file.
				Dim dr As SqlClient.SqlDataReader = Me.ExecuteReader("restore filelistonly from disk = '" & Util.esc(bkFile.FullName) & "'", UserType.sa)
				dr.Read()
				mdflogicalname = dr("LogicalName")
				dr.Read()
				ldflogicalname = dr("LogicalName")
				dr.Close()
				Me.CloseConnection()
				' The move targets are this database's current file paths, read from sysfiles on
				' the existing database before the restore runs.
				Sql &= ", move '" & Util.esc(mdflogicalname) & "' to '" & Util.esc(Me.MDF.FullName) & "'"
				Sql &= ", move '" & Util.esc(ldflogicalname) & "' to '" & Util.esc(Me.LDF.FullName) & "'; "
			Else
				Sql &= "; "
			End If

			Sql &= "alter database " & Me.Name & " set multi_user"
			Me.Master.ExecuteNonQuery(Sql, UserType.sa)
		End Sub

		''' <summary>
		''' Filled once per object by EnsureCached_sys_databasetable and never refreshed afterwards.
		''' </summary>
		Private mmdfLogicalName, mldfLogicalName As String, mmdfSize, mldfSize As Long, mcached_sys_databasetable As Boolean = False 'cache so we don't need multiple round-trips to the server
		Public ReadOnly Property MDFLogicalName() As String
			Get
				EnsureCached_sys_databasetable()
				Return mmdfLogicalName
			End Get
		End Property
		Public ReadOnly Property LDFLogicalName() As String
			Get
				EnsureCached_sys_databasetable()
				Return mldfLogicalName
			End Get
		End Property

		Public ReadOnly Property MDFSize() As String '"String" to avoid unwanted math from caller
			Get
				EnsureCached_sys_databasetable()
				Return mmdfSize
			End Get
		End Property
		Public ReadOnly Property LDFSize() As String '"String" to avoid unwanted math from caller
			Get
				EnsureCached_sys_databasetable()
				Return mldfSize
			End Get
		End Property

		Private Sub EnsureCached_sys_databasetable()
			' Reads the data (type 0) and log (type 1) rows of sys.database_files once; later
			' calls return at once.
			If mcached_sys_databasetable Then Return
			Dim bc As New ByteConverter
			Using dr As SqlDataReader = Me.ExecuteReader("select * from sys.database_files", UserType.sa)
				Do While dr.Read
					Select Case CInt(dr("type"))
						Case 0 'data
							mmdfLogicalName = dr("name")
							' The size column counts 8 KB pages, so 256 pages is set as 2048
							' kilobytes before the byte value is read back.
							bc.Kilobytes = CInt(dr("size")) * 8
							mmdfSize = bc.Bytes
						Case 1 'log
							mldfLogicalName = dr("name")
							bc.Kilobytes = CInt(dr("size")) * 8
							mldfSize = bc.Bytes
					End Select
				Loop
			End Using
			' The reader is disposed by Using, but the shared connection still needs closing.
			CloseConnection()
			mcached_sys_databasetable = True
		End Sub

		Public Sub UpdateDBVersionToLatest()
			Dim sql = "update application_settings set db_version = '" & LatestDBVersion & "'"
			' HOME catalogs and any 2007 catalog also get app_version set to their year, for
			' example SOSHOME2012 gets '2012'.
			If Me.Program = "HOME" Or Me.Year = 2007 Then
				sql &= ", app_version = '" & Me.Year & "'"
			End If
			Me.ExecuteNonQuery(sql, UserType.sa)
		End Sub

		Public ReadOnly Property Next_() As Catalog
			Get
				Return Me.GetSOSSibling(1)
			End Get
		End Property

		Public ReadOnly Property Previous() As Catalog
			Get
				Return Me.GetSOSSibling(-1)
			End Get
		End Property

		''' <summary>
		''' Searches every configured catalog of every SOS instance for one of the same program
		''' whose year is this year plus proximity; for example SOSSCHOOL2009 with 1 finds
		''' SOSSCHOOL2010, and no match gives Nothing.
		''' </summary>
		Private Function GetSOSSibling(ByVal proximity As Integer) As Catalog
			For Each inst As Instance In Instances.GetAllSOSConfiguredInstances()
				For Each cat As Catalog In inst.ConfiguredCatalogs
					If cat.Program <> Me.Program Then Continue For  'same program only, plz.
					If Not cat.IsSOS Then Continue For 'also the below won't work unless we meet precondition of sos cat

					If cat.Year = Me.Year + proximity Then Return cat

				Next
			Next

			Return Nothing

		End Function


#End Region

#Region "Schema Migration scripts and methods "
		Private Sub AppendScript( _
		  ByVal strResource As String, _
		  ByVal scripts As ArrayList)

			' Loads the named embedded resource and adds it to the list as a Script named after
			' the resource without its extension.
			Dim scriptItem As New Script, Sql As String


			Sql = Util.GetResourceContents(strResource, "", True)
			scriptItem.Name = Util.RemoveExtention(strResource)
			scriptItem.Body = Sql
			scripts.Add(scriptItem)

		End Sub


		'Returns an array of filename strings corresponding to the scripts that
		'need to be run to migrate to a given year's database from the
		'previous year's database.
		'Scripts aren't run and files aren't copied by this method.
		Public Function MigrationScripts(ByVal fromCat As Catalog) As ArrayList

			' Each list entry is a Script object holding a resource's contents; if fromCat's year
			' is not below this year, the list is empty.
			Dim intYr As Integer, scripts As New ArrayList
			Dim ext As String = IIf(Me.Program = "SCHOOL", "gz", "sql")
			Dim strScript As String
			' For SCHOOL from 2008 to 2010 the list is school-update2008-2009.gz,
			' encrypt-ecash2009.gz, populate-curriculum2009.gz and
			' populate-subject-unit-assignment2009.gz, then the same four for 2009 to 2010; other
			' programs get only the .sql update script for each year.
			For intYr = fromCat.Year To Me.Year - 1
				strScript = Me.Program.ToLower & "-update" & intYr & "-" & intYr + 1 & "." & ext
				AppendScript(strScript, scripts)
				If Me.Program = "SCHOOL" Then
					' The ecash script is added only for target years from 2008 onward.
					If intYr + 1 >= 2008 Then
						strScript = "encrypt-ecash" & intYr + 1 & ".gz"
						AppendScript(strScript, scripts)
					End If
					strScript = "populate-curriculum" & intYr + 1 & ".gz"
					AppendScript(strScript, scripts)
					strScript = "populate-subject-unit-assignment" & intYr + 1 & ".gz"
					AppendScript(strScript, scripts)

				End If
			Next

			Return scripts

		End Function


		'Encrypts the passwords in the user table if they were not set by Schema Migration.
		Public Sub EncryptPasswords()
			Dim dr As SqlClient.SqlDataReader, sql As String = ""

			' Collects all updates first and runs them after closing the reader, since both share
			' one connection; empty passwords become NULL and the rest are replaced by their
			' encrypted form.
			dr = Me.ExecuteReader("Select user_id, password from [user] where password is not null", UserType.sa)
			Do While dr.Read
				If dr(1).ToString.Length = 0 Then
					sql &= "Update [user] set password = NULL where user_id = '" & Util.esc(dr(0).ToString) & "'" & vbCrLf
				Else
					sql &= "Update [user] set password = '" & Util.esc(dr(1).ToString.Encrypt) & "' where user_id = '" & Util.esc(dr(0).ToString) & "'" & vbCrLf
				End If

			Loop
			dr.Close()
			Me.CloseConnection()
			' With no rows the SQL is empty, so ExecuteNonQuery finds no non-empty batch and runs
			' nothing.
			Me.ExecuteNonQuery(sql, UserType.sa)

		End Sub

		'Set blnCheck to True to help prevent against running the code twice
		Public Sub EncryptPasswords(ByVal blnCheck As Boolean)
			Dim Sql As String

			If blnCheck Then
				' Requires a 32-length password column on the user table before anything is
				' changed.
				Sql = "SELECT Count(*) FROM SYS.SYSCOLUMNS WHERE NAME = 'password' and id = object_id('user') and [length] = 32"
				If Me.ExecuteScaler(Sql, UserType.sa) = 0 Then Throw New Exception("The database does not appear to support this feature")

				Dim dr As SqlClient.SqlDataReader = Me.ExecuteReader("Select password from [user] where user_type = 'A'", UserType.sa), str_password As String
				dr.Read()
				str_password = dr(0).ToString
				dr.Close()
				Me.CloseConnection()

				' Judges by the first user of type A: a password under 13 characters is taken as
				' not yet encrypted.
				If str_password.Length < 13 Then
					Me.EncryptPasswords()
				Else
					Throw New InformationalException("The passwords appear to already have been encrypted")
				End If

			Else
				Me.EncryptPasswords()
			End If

		End Sub

		'After restoring, make sure that the login can connect to this one single database as the SOS user
		Public Sub FixOrphanedUsers()
			Dim Sql As String

			' Maps the database user named after the SOS user to the server login of the same
			' name.
			Sql = "Execute sp_change_users_login 'update_one', '" & Util.esc(Me.SOSUserName) & "', '" & Util.esc(Me.SOSUserName) & "'"
			Me.ExecuteNonQuery(Sql, UserType.sa)

		End Sub

		Public Sub AssociateLoginToUser( _
		)
			' Only delegates to FixOrphanedUsers.
			FixOrphanedUsers()
		End Sub

		Public Sub RecreateUser()
			Dim strUserName As String, strPassword As String

			strUserName = Me.SOSUserName
			strPassword = Me.SOSUserPassword
			RecreateUser(strUserName, strPassword)
		End Sub

		'load strUserName from host config, possibly copy back to local before calling
		'strPassword = u.getpassword()
		Public Sub RecreateUser(ByVal strUserName As String, ByVal strPassword As String)

			'recreate login on instance, for instance if they've obsoleted application roles.
			Me.Instance.EnsureLogin(strUserName, strPassword)

			' Runs as one batch without GO: drops the user if present, re-adds it for the
			' same-named login with the public role, adds db_backupoperator and db_owner, and
			' grants SELECT on five tables.
			Dim Sql = "If Exists(Select [name] From sysusers Where [name] = '" & Util.esc(strUserName) & "') " & vbCrLf
			Sql &= "EXEC sp_dropuser '" & Util.esc(strUserName) & "' " & vbCrLf
			Sql &= "EXEC sp_adduser '" & Util.esc(strUserName) & "', '" & Util.esc(strUserName) & "', 'public' " & vbCrLf
			Sql &= "EXEC sp_addrolemember 'db_backupoperator', '" & Util.esc(strUserName) & "' " & vbCrLf
			Sql &= "EXEC sp_addrolemember 'db_owner', '" & Util.esc(strUserName) & "' " & vbCrLf
			Sql &= "GRANT SELECT ON [dbo].[term] TO " & strUserName & vbCrLf
			Sql &= "GRANT SELECT ON [dbo].[user] TO " & strUserName & vbCrLf
			Sql &= "GRANT SELECT ON [dbo].[student_subject] TO " & strUserName & vbCrLf
			Sql &= "GRANT SELECT ON [dbo].[student_unit] TO " & strUserName & vbCrLf
			Sql &= "GRANT SELECT ON [dbo].[student_assignment] TO " & strUserName

			Me.ExecuteNonQuery(Sql, UserType.sa)
		End Sub


		'Used when master is updates to recreate the user's login and default schema.
		Public Sub RecreateLogin()

			' The login is recreated first and the schema dropped before the user is rebuilt with
			' both; the login is then enabled and the user remapped to it.
			Me.SOSLogin.Recreate(Me.SOSUserPassword)
			Me.SOSSchema.Drop()
			Me.SOSUser.Recreate(Me.SOSLogin, Me.SOSSchema)
			Me.SOSUser.AddRoles("db_owner", "db_backupoperator")
			Me.SOSLogin.Enable()
			Me.AssociateLoginToUser()
		End Sub

		Public Sub AddSOSUser(ByVal fromCat As Catalog)

			' The user object from fromCat is pointed at this catalog and created here with
			' fromCat's login and schema.
			Me.SOSUser = fromCat.SOSUser
			Me.SOSUser.Catalog = Me
			Me.SOSUser.Create(fromCat.SOSLogin, fromCat.SOSSchema)

		End Sub

		Public ReadOnly Property SOSSchema() As SqlSchema
			Get
				' A Static local, so each Catalog object keeps one schema object named after the
				' SOS user.
				Static schema As SqlSchema = Nothing
				If schema Is Nothing Then
					schema = New SqlSchema(Me, Me.SOSUserName)
				End If

				Return schema
			End Get
		End Property

		'Set this after creating or migrating to make sure that 8 calls in a row always are performed on the same user object
		Public Property SOSUser() As SosSqlUser
			Get
				' Built on first access from SOSUserName unless set through the property or
				' SetSOSUser.
				If msqlUser Is Nothing Then
					msqlUser = New SosSqlUser(Me, Me.SOSUserName)
				End If
				Return msqlUser
			End Get
			Set(ByVal value As SosSqlUser)
				Me.msqlUser = value
			End Set
		End Property
		Public Function SetSOSUser(ByVal user As SosSqlUser) As SosSqlUser 'needed by sync to set a user like "mysoshome_usersetup"
			Me.msqlUser = user
			Return msqlUser
		End Function
		Private msqlUser As SosSqlUser = Nothing

		Public ReadOnly Property SOSLogin() As SqlLogin
			Get
				' A Static local, so each Catalog object keeps one login object for the SOS user
				' on its instance.
				Static login As SqlLogin = Nothing
				If login Is Nothing Then
					login = New SqlLogin(Me.Instance, Me.SOSUserName, Me)
				End If
				Return login
			End Get
		End Property


		'At the end of the update process, cats should be enabled
		Public Sub EnableApp()
			' Turns off the registration prompt and marks registration complete and the
			' application enabled.
			Me.ExecuteNonQuery("Update [application_settings] set show_registration_ind = 0, registration_completed_ind = 1, app_enabled_ind = 1", UserType.sa)
		End Sub


#End Region

#Region " Drop "
		' Drops the catalog
		Public Sub Drop()
			' Drops the database through master, because a connection to the database itself would
			' be in use.
			Master.ExecuteNonQuery("drop database " & Me.Name, UserType.sa)
		End Sub

		Public Property RetryFailedConnections() As Boolean
			Get
				Return mRetryFailedConnections
			End Get
			Set(ByVal value As Boolean)
				mRetryFailedConnections = value
			End Set
		End Property

#End Region

		''' <summary>
		''' Creates the database through master with files named name.mdf and name_log.ldf in
		''' dataDir, starting at 2048 KB of data (1024 KB growth) and 1024 KB of log (10% growth);
		''' the overwrite flag deletes those files first.
		''' </summary>
		Public Sub Create(ByVal name As String, ByVal dataDir As Folder, ByVal overwriteExistingFiles As Boolean)
			'write mdf file into dataDir.
			Dim mdf As File = dataDir.NewFile(name & ".mdf")
			Dim ldf As File = dataDir.NewFile(name & "_log.ldf")
			If overwriteExistingFiles Then
				mdf.Delete()
				ldf.Delete()
			End If

			Dim Sql As String

			Sql = "create database " & name & _
			        "  on  " & _
			        "primary" & _
			        "( name = '" & Util.esc(name) & "' " & _
			        ", filename = '" & Util.esc(mdf.FullName) & "' " & _
			        ", size = 2048kb " & _
			        ", filegrowth = 1024kb )"

			Sql &= "log on " & _
			       "( name = '" & Util.esc(name) & "_log'" & _
			       ", filename = '" & Util.esc(ldf.FullName) & "' " & _
			       ", size = 1024kb " & _
			       ", filegrowth = 10%)"

			Me.Master.ExecuteNonQuery(Sql, UserType.sa)

		End Sub

		Public Sub Create(ByVal name As String, ByVal dataDir As Folder)
			Create(name, dataDir, False)
		End Sub


		Public Sub Create(ByVal overwriteExistingFiles As Boolean)
			' The new files go in the folder that holds the instance master catalog's data file.
			Dim dataFolder As Folder = Me.Instance.Master.MDF.Parent
			Me.Create(Me.Name, dataFolder, overwriteExistingFiles)
		End Sub

		Public Sub Create()
			Create(False) 'do not overwrite existing files
		End Sub

		''' <summary>
		''' Looks first for the year-specific Home data folder under Program Files, then for the
		''' application data folder, and returns Nothing when neither exists.
		''' </summary>
		Public Function FindSOSDataDirectory() As Folder

			Dim host As LocalHost = LocalHost.GetInstance
			Dim sospath As String, sosDataFolder As Folder = Nothing

			sospath = "BELVONO\Switched-On Schoolhouse " & Me.Year & " Home\Data\"

			sosDataFolder = host.ProgramFilesFolder.NewSubFolder(sospath)
			If sosDataFolder.Exists Then
				Return sosDataFolder
			End If

			'Windows Vista SP1
			sosDataFolder = host.ApplicationDataFolder
			If sosDataFolder.Exists Then
				Return sosDataFolder
			End If

			Return Nothing
		End Function

	End Class

End Namespace
