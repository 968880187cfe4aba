' Manages a database user in one catalog, running every statement as sa. It covers existence
' checks, drop and create, role membership and the mapping to a server login. Login is read lazily
' by matching SIDs and then cached, and assigning it remaps the user. SosSqlUser adds a fixed set
' of roles.
Namespace Utility
    Public Class SqlUser
        Private mname As String
        Private mcat As Catalog
        Private mlogin As SqlLogin = Nothing
        Public Sub New(cat As Catalog, name As String)
            mname = name
            mcat = cat
        End Sub
        Public Property Catalog As Catalog
            Get
                Return mcat
            End Get
            Set(value As Catalog)
                mcat = value
            End Set
        End Property
        ''' <summary>
        ''' The first read joins server and database principals on SID to find the login name, then
        ''' caches a SqlLogin for it. When the lookup gives Nothing, nothing is cached and the next
        ''' read queries again.
        ''' </summary>
        Public Property Login As SqlLogin
            Get
                If mlogin Is Nothing Then
                    Dim sql As String = "", strLogin As String
                    sql += "select sp.name "
                    sql += "from sys.server_principals sp "
                    sql += "    join sys.database_principals dp "
                    sql += "        on sp.sid = dp.sid "
                    sql += "where dp.name = '" + Replace(Me.Name, "'", "''") + "'"
                    strLogin = mcat.ExecuteScaler(sql, UserType.sa)
                    If strLogin Is Nothing Then Return Nothing
                    mlogin = New SqlLogin(Me.Catalog.Instance, strLogin, Me.Catalog)
                End If
                Return mlogin
            End Get
            Set(ByVal value As SqlLogin)
                ' value must not be Nothing; sp_change_users_login 'update_one' points this user
                ' at that login's SID.
                mlogin = value
                Dim sql As String = "Execute sp_change_users_login 'update_one', '" + Replace(Me.Name, "'", "''") + "', '" + Replace(mlogin.Name, "'", "''") + "'"
                mcat.ExecuteNonQuery(sql, UserType.sa, True)
            End Set
        End Property

        Public Sub AddRoles(ParamArray roles As String())
            For Each role As String In roles
                Me.AddRole(role)
            Next
        End Sub

        ''' <summary>
        ''' sp_addrolemember takes the role first and the member second.
        ''' </summary>
        Public Sub AddRole(role As String)
            Dim sql As String = "exec sp_addrolemember '" + Replace(role, "'", "''") + "', '" + Replace(Me.Name, "'", "''") + "'"
            mcat.ExecuteNonQuery(sql, UserType.sa, True)
        End Sub

        ''' <summary>
        ''' Drop is skipped for a missing user, so Recreate also serves a first creation.
        ''' </summary>
        Public Sub Recreate(sqlLogin As SqlLogin, sqlSchema As SqlSchema)
            Me.Drop()
            Me.Create(sqlLogin, sqlSchema)
        End Sub

        Public Sub Drop()
            If Not Me.Exists Then Return
            mcat.ExecuteNonQuery("drop user " + QuoteName(Me.Name), UserType.sa, True)
        End Sub

        Private Shared Function QuoteName(name As String) As String
            Return "[" + Replace(name, "]", "]]") + "]"
        End Function

        Public Sub Create(sqlLogin As SqlLogin, sqlSchema As SqlSchema)
            ' The default schema is the one named like the user, bracket-quoted.
            Dim sql As String = "create user " + QuoteName(Me.Name) + " for login " + QuoteName(sqlLogin.Name) + " with default_schema=" + QuoteName(Me.Name)
            mcat.ExecuteNonQuery(sql, UserType.sa, True)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mname
            End Get
        End Property
        Public ReadOnly Property Exists As Boolean
            Get
                ' Looks in this catalog's sys.database_principals; true only for exactly one
                ' match.
                Dim qty As Integer = mcat.ExecuteScaler("select count(*) from sys.database_principals where name = '" + Replace(Me.Name, "'", "''") + "'", UserType.sa)
                Return qty = 1
            End Get
        End Property

    End Class
    'end SqlUser

    Public Class SosSqlUser
        Inherits SqlUser

        Public Sub New(cat As Catalog, name As String)
            MyBase.New(cat, name)
        End Sub
        ''' <summary>
        ''' A parameterless overload that grants db_owner and db_backupoperator through the base
        ''' ParamArray method.
        ''' </summary>
        Public Overloads Sub AddRoles()
            MyBase.AddRoles("db_owner", "db_backupoperator")
        End Sub
    End Class
End Namespace
