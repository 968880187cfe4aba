''' <summary>
''' Round-trips data through Utilities. A byte array of a repeated word must shrink to under a
''' quarter of its size. A DataSet must come back with its rows and column types.
''' </summary>
Public Class UtilitiesTests
    <Fact>
    Public Sub ZipsAndUnzipsBytes()
        Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(String.Join(";", Enumerable.Repeat("SOSHOME2012", 200)))
        Dim zipped As Byte() = Utilities.Zip(data)
        ' 200 copies of an 11-character word joined by ';' make 2,399 bytes, so the zipped form
        ' must be under 599 bytes.
        Assert.True(zipped.Length < data.Length \ 4, "zipped to " & zipped.Length & " of " & data.Length & " bytes")
        Assert.Equal(data, Utilities.UnZip(zipped))
        ' Bytes that were never zipped come back as they are.
        Assert.Equal(data, Utilities.UnZip(data))
    End Sub

    <Fact>
    Public Sub ZipsAndUnzipsADataSet()
        Dim ds As New System.Data.DataSet("Catalogs")
        Dim table As System.Data.DataTable = ds.Tables.Add("Catalog")
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("Version", GetType(Integer))
        table.Rows.Add("SOSHOME2011", 2011)
        table.Rows.Add("SOSHOME2012", 2012)

        Dim back As System.Data.DataTable = Utilities.UnZipToDataset(Utilities.Zip(ds)).Tables("Catalog")
        ' The Integer column type survives, so the schema travels with the rows.
        Assert.Equal(GetType(Integer), back.Columns("Version").DataType)
        Assert.Equal({"SOSHOME2011 2011", "SOSHOME2012 2012"}, back.Rows.Cast(Of System.Data.DataRow).Select(Function(r) r("Name") & " " & r("Version")))
    End Sub
End Class
