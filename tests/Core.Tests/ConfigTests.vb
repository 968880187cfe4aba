''' <summary>
''' Checks the shipped configuration and the Instance and Catalog objects built from it. Query paths
''' ignore case and leading or trailing slashes. A missing value reads as "", and a missing
''' sub-configuration reads as Nothing. QueryList flattens a section into names and name=value
''' strings, ten entries for the catalogs. One instance is configured, SOSHOME, with catalogs
''' SOSHOME2011 and SOSHOME2012. The second of these is the main catalog, and Next_ and Previous
''' link the two in order, with Nothing after the last.
''' </summary>
Public Class ConfigTests
    <Fact>
    Public Sub QueriesTheShippedConf()
        Dim conf As Config = Singleton.GetInstance.Config
        Assert.Equal("", conf.Errors)
        Assert.True(conf.IsValid)
        Assert.Equal("8736A5B3BDBFA124D27CB2A630F73817", conf.Query("/Instances/SOSHOME/sapwd"))
        Assert.Equal("", conf.Query("Instances/SOSHOME/missing"))
        Dim main As Config = conf.QuerySubConf("instances/soshome/soscatalogs/SOSHOME2012/")
        Assert.Equal("1", main.Query("maincat"))
        Assert.Equal("2012.1.0", main.Query("latestdbversion"))
        Assert.Null(conf.QuerySubConf("Instances/SOSSCHOOL"))
        Assert.Equal({"SOSHOME2011", "SOSHOME2012"}, conf.QuerySubConfs("/Instances/SOSHOME/SOSCatalogs").Cast(Of Config).Select(Function(c) c.Name))
        Dim list As ArrayList = conf.QueryList("Instances/SOSHOME/SOSCatalogs")
        Assert.Equal(10, list.Count)
        Assert.Equal({"SOSHOME2011", "sosuid=SOSUSER"}, list.GetRange(0, 2).Cast(Of String))
        Assert.Equal({"SOSHOME", "sapwd=8736A5B3BDBFA124D27CB2A630F73817"}, conf.QueryList("/Instances/").GetRange(0, 2).Cast(Of String))
        Assert.Equal("SOSCatalogs", conf.QuerySubConf("Instances").GetList("SOSHOME")(1))
    End Sub

    <Fact>
    Public Sub FindsTheConfiguredInstanceAndItsCatalogs()
        Dim current As Instance = Instance.GetCurrentSOSInstance()
        Assert.Equal("(local)\SOSHOME", current.FullName)
        Assert.Equal("MSSQL$SOSHOME", current.ServiceName)
        Assert.True(current.IsMain)
        Assert.False(current.IsDefault)
        ' An instance name with no backslash part counts as the default instance.
        Assert.True(New Instance("SERVER").IsDefault)

        Dim inst As Instance = Instances.GetAllSOSConfiguredInstances().Cast(Of Instance).Single()
        Assert.Equal("(local)\SOSHOME", inst.FullName)
        Dim cats As Catalog() = inst.ConfiguredCatalogs.Cast(Of Catalog).ToArray
        Assert.Equal({"SOSHOME2011", "SOSHOME2012"}, cats.Select(Function(c) c.Name))
        Assert.Equal("2011.1.0", cats(0).LatestDBVersion)

        Dim main As Catalog = Catalog.GetMainCatalog()
        Assert.Equal("SOSHOME2012", main.Name)
        Assert.Equal("(local)\SOSHOME", main.Instance.FullName)
        Assert.Equal("SOSHOME2012", cats(0).Next_.Name)
        Assert.Equal("SOSHOME2011", main.Previous.Name)
        Assert.Null(main.Next_)
    End Sub
End Class
