Imports System.Data.SqlClient

<Collection("SqlServer")>
Public Class ExecuteTests
    <Fact>
    Public Sub RunsBatchesQueriesAndProcedures()
        Dim cat As Catalog = SqlServerFixture.NewCatalog("SOSHOME2012")
        Dim progress As New List(Of Integer)
        ' One percentage is added to the list per batch finished.
        AddHandler cat.BatchProgressUpdate, Sub(pct) progress.Add(pct)

        ' The script is split on GO lines whatever their case and surrounding spaces, with CRLF or
        ' LF endings, which gives three batches.
        Dim script As String = "create table term(id int, name varchar(20))" & vbCrLf & "GO" & vbCrLf &
            "insert into term values (1, 'Fall')" & vbCrLf & "insert into term values (2, 'Spring')" & vbCrLf & " go " & vbLf &
            "update [dbo].[term] set name = 'Autumn' where id = 1"
        ' The create batch reports -1, the inserts 2 and the update 1.
        Assert.Equal(2, cat.ExecuteNonQuery(script, UserType.sa))
        ' The percentages are rounded up: one of three batches gives 34, two of three give 67.
        Assert.Equal({34, 67, 100}, progress)

        Assert.Equal(2, cat.ExecuteScaler("select count(*) from term", UserType.sa))
        Using dr As SqlDataReader = cat.ExecuteReader("select name from term where id = @id", UserType.sa, New SqlParameter("@id", 1))
            Assert.True(dr.Read)
            Assert.Equal("Autumn", dr("name"))
            Assert.False(dr.Read)
        End Using
        ' CloseReader is still called after the Using block.
        cat.CloseReader()

        Dim ex As SqlException = Assert.Throws(Of SqlException)(Sub() cat.ExecuteScaler("select count(*) from missing", UserType.sa))
        Assert.Equal(208, ex.Number)

        ' A login and a user must exist before CallProc is used.
        cat.Instance.EnsureLogin(cat.SOSUserName, cat.SOSUserPassword)
        cat.SOSUser.Create(cat.SOSLogin, cat.SOSSchema)
        ' The procedure's argument is passed as an anonymous object's configname property.
        Dim setting As Data.DataTable = cat.CallProc("sp_configure", New With {.configname = "show advanced options"})
        Assert.Equal("show advanced options", setting.Rows(0)("name"))
    End Sub
End Class
