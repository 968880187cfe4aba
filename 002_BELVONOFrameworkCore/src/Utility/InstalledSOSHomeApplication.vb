' Adds home-edition checks to an SOS entry: it reads the student program's config to tell whether
' the database connection is local, and it looks up the matching configured catalog and the
' database install. Catalog and DatabaseApplication cache their result per object once one is
' found.
Imports System.IO
Imports System.Xml
Namespace Utility
Public Class InstalledSOSHomeApplication
    Inherits InstalledSOSApplication
    Public Sub New(ByVal app As InstalledApplication)
        MyBase.New(app)
    End Sub
    Public ReadOnly Property StudentConfig() As File
        Get
            Try
                Return InstallLocation.GetFile("SOSHStudentApp.exe.config")
            Catch ex As Exception
                ' Any failure in getting the file is raised as an IOException naming the install
                ' path, with the original exception kept as the inner exception.
                Throw New System.IO.IOException(" Problem accessing SOSHStudentApp.exe.config at " & InstallLocation.FullName, ex)
            End Try
        End Get
    End Property
    Public Function IsClient() As Boolean
        'soshstudentapp.exe.config - xmlns 2003
        Dim xpl As String = "/configuration/appSettings/add[@key=""ConnectionString""]"
        Dim add As XmlNode = StudentConfig.ToXML.SelectSingleNode(xpl)
        Dim sconstring As String = add.Attributes.ItemOf("value").Value
        ' A connection string naming "(local)\" points at this machine's SQL Server, so the app is
        ' not a client.
        Return Not sconstring.Contains("(local)\")
    End Function

    ''' <summary>
    ''' find catalog by teleog year which matches with core number; bail upon find
    ''' same year, different core version
    ''' </summary>
    Public ReadOnly Property Catalog() As Catalog
        Get
            Static c As Catalog = Nothing
            If c Is Nothing Then
                ' The first catalog with equal Year and ProductType, in instance order, is cloned
                ' and kept; when none matches, c stays Nothing and the next call searches again.
                For Each inst As Instance In Instances.GetAllSOSConfiguredInstances()
                    For Each cc As Catalog In inst.ConfiguredCatalogs
                        'this is probably redundant
                        If cc.Year = Year And cc.Program = ProductType Then
                            c = cc.Clone
                            Return c
                        End If
                    Next
                Next
            End If
            Return c
        End Get

    End Property

    Public ReadOnly Property DatabaseApplication() As InstalledSOSDatabaseApplication
        Get
            Static a As InstalledSOSDatabaseApplication = Nothing
            If a Is Nothing Then
                ' Versions are compared as System.Version values, and the loop does not exit
                ' early, so the last matching database install wins.
                For Each i As InstalledSOSDatabaseApplication In InstalledApplications.GetSOSDatabaseInstallations
                    If i.Version = Version Then
                        a = i
                    End If
                Next
            End If
            Return a
        End Get
    End Property
End Class
End Namespace
