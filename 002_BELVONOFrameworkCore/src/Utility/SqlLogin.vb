' Manages one server login by name, issuing its statements as sa through the instance's master
' catalog.
Namespace Utility
    Public Class SqlLogin
        Private mname As String
        Private minst As Instance
        Private mdefaultCat As Catalog
        Public Sub New(inst As Instance, name As String, defaultCat As Catalog)
            mname = name
            minst = inst
            mdefaultCat = defaultCat
        End Sub

        Public Sub Enable()
            minst.Master.ExecuteNonQuery("alter login " + QuoteName(Me.Name) + " enable", UserType.sa, True)
        End Sub

        Private Shared Function QuoteName(name As String) As String
            Return "[" + Replace(name, "]", "]]") + "]"
        End Function
        ''' <summary>
        ''' Drop is skipped when the login is missing, so Recreate also works for a login that does
        ''' not exist yet.
        ''' </summary>
        Public Sub Recreate(pwd As String)
            Me.Drop()
            Me.Create(pwd)
        End Sub

        Public Sub Drop()
            If Not Me.Exists Then Return
            minst.Master.ExecuteNonQuery("sp_droplogin @loginame =  '" + Replace(Me.Name, "'", "''") + "'", UserType.sa, True)
        End Sub

        Public Sub Create(pwd As String)
            ' Quotes in the password are doubled for the string literal, and names are
            ' bracket-quoted. The default database is the catalog given to the constructor;
            ' expiration checks are off and policy checks are on.
            Dim sql As String = "create login " + QuoteName(Me.Name) + " with password='" + Replace(pwd, "'", "''") + "', default_database=" + QuoteName(mdefaultCat.Name) + ", default_language=[us_english], check_expiration=off, check_policy=on"
            minst.Master.ExecuteNonQuery(sql, UserType.sa, True)
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return mname
            End Get
        End Property
        ''' <summary>
        ''' True only when syslogins has exactly one row with this name.
        ''' </summary>
        Public ReadOnly Property Exists As Boolean
            Get
                Dim qty As Integer = minst.Master.ExecuteScaler("select count(*) from syslogins where name = '" + Replace(Me.Name, "'", "''") + "'", UserType.sa)
                Return qty = 1
            End Get
        End Property
    End Class
End Namespace
