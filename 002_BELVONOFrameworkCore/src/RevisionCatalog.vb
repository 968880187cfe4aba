' Picks or creates the database catalog where revision contents are stored; catalogs are named
' with a shared prefix followed by an ordinal. EnsureDatabaseIsCorrect starts from the highest
' existing catalog. When that catalog's data file nears the instance's size limit, it rolls over
' to a new catalog with the next ordinal. It then makes sure the contents table exists in the
' chosen catalog.
Imports System.Configuration
Imports BELVONO.Framework.Core.Utility
Public Class RevisionCatalog
    Inherits Catalog

    Public Const CONTENTS_TABLE_NAME As String = "curriculum_revision"

    Public Sub New(ByVal cat As Catalog)
        MyBase.New(cat)
    End Sub

    Public Sub New(ByVal catalogName As String)
        MyBase.New(catalogName)
    End Sub

    Public ReadOnly Property Ordinal() As Integer
        Get
            ' Parses the part of the name after the prefix, so "mmupdate3" gives 3.
            Return CInt(Me.Name.Substring(RevisionCatalogs.REVISION_CATALOG_PREFIX.Length))
        End Get
    End Property

    Public Shared Function EnsureDatabaseIsCorrect() As RevisionCatalog
        Dim maxUsage As Int64 = New ByteConverter("500 MB").Bytes
        Dim candidate As RevisionCatalog
        Dim tbl As Table
        Dim cols As Columns
        If RevisionCatalogs.All().Count = 0 Then
            candidate = CreateRevisionCatalog(0)
        Else
            ' Passing False keeps the lookup from calling back into this method.
            candidate = RevisionCatalogs.GetHighestRevisionCatalog(False)
        End If

        ' Keeps 500 MB of headroom. Once the data file has grown to within 500 MB of the limit, a
        ' catalog with the next ordinal is created and used instead.
        If CDbl(candidate.MDFSize) > candidate.Instance.MDFSizeLimit - maxUsage Then
            candidate = CreateRevisionCatalog(candidate.Ordinal + 1)
        End If

        'Check to see if the RevisionCatalog has the proper table created
        tbl = candidate.Tables.Item(CONTENTS_TABLE_NAME)
        If tbl Is Nothing Then
            tbl = New Table(CONTENTS_TABLE_NAME)
            cols = tbl.Columns
            ' The four name columns form a composite primary key, so each namespace, folder, file
            ' name and extension has at most one row. Revision and contents are plain columns.
            cols.Add("namespace", "varchar", True, 100).IsPrimaryKey = True
            cols.Add("folder", "varchar", True, 100).IsPrimaryKey = True
            cols.Add("filename", "varchar", True, 100).IsPrimaryKey = True
            cols.Add("extension", "varchar", True, 10).IsPrimaryKey = True
            cols.Add("revision", "int", True)
            cols.Add("contents", "varbinary", True, 0)
            candidate.Tables.Add(tbl, True)
        End If
        Return candidate
    End Function

    Private Shared Function CreateRevisionCatalog(ByVal ix As Integer) As RevisionCatalog
        Dim revCat As New RevisionCatalog(RevisionCatalogs.REVISION_CATALOG_PREFIX & ix)
        Dim sosInst As Instance = Instance.GetCurrentSOSInstance
        sosInst.SAPassword = ConfigurationManager.AppSettings("SAPassword").Decrypt
        sosInst.AddCatalog(revCat, True, True)
        revCat.AddSOSUser(Catalog.GetMainCatalog())
        revCat.SOSUser.AddRoles()
        revCat.AssociateLoginToUser()
        revCat.RecoveryModel = RecoveryModel.Simple
        ' Appending to the cached list lets later lookups find the new catalog without rescanning
        ' the instance.
        RevisionCatalogs.All().Add(revCat)
        Return revCat
    End Function

End Class
