' Holds the process-wide list of revision catalogs on the current SOS instance and picks the one
' with the highest ordinal. All loads the list on first use and caches it in a shared field.
' RevisionCatalog adds each catalog it creates to that same list, so callers see it without a
' reload.
Imports System.Configuration
Imports BELVONO.Framework.Core.Utility
Public Class RevisionCatalogs
    Inherits Catalogs

    Public Const REVISION_CATALOG_PREFIX As String = "mmupdate"

    Private Shared mall As RevisionCatalogs = Nothing

    Private Sub New(ByVal inst As Instance)
        MyBase.New(inst)
    End Sub

    ''' <summary>
    ''' With ensureDatabaseIsCorrect set to True, the choice is handed to
    ''' RevisionCatalog.EnsureDatabaseIsCorrect, which may create a new catalog. Otherwise the
    ''' highest ordinal wins, and an empty list gives Nothing.
    ''' </summary>
    Friend Shared Function _GetHighestRevisionCatalog(ByVal ensureDatabaseIsCorrect As Boolean, ByVal cats As RevisionCatalogs) As RevisionCatalog
        Dim revCat As RevisionCatalog = Nothing

        If ensureDatabaseIsCorrect Then
            revCat = RevisionCatalog.EnsureDatabaseIsCorrect()
            If revCat IsNot Nothing Then
                Return revCat
            End If
        End If

        For Each cat As RevisionCatalog In cats
            If revCat Is Nothing OrElse cat.Ordinal > revCat.Ordinal Then
                revCat = cat
            End If
        Next
        Return revCat
    End Function

    Public Shared Function GetHighestRevisionCatalog(ByVal ensureDatabaseIsCorrect As Boolean) As RevisionCatalog
        Return RevisionCatalogs._GetHighestRevisionCatalog(ensureDatabaseIsCorrect, RevisionCatalogs.All())
    End Function

    Public Shared Function GetHighestRevisionCatalog() As RevisionCatalog
        Return RevisionCatalogs.GetHighestRevisionCatalog(True)
    End Function

    Public Shared Function All() As RevisionCatalogs
        ' The list is loaded only on the first call, so catalogs later added to the instance by
        ' other means are not picked up. Selection matches catalog names that start with the
        ' uppercased prefix.
        If RevisionCatalogs.mall Is Nothing Then
            Dim sosInst As Instance = Instance.GetCurrentSOSInstance
            sosInst.SAPassword = ConfigurationManager.AppSettings("SAPassword").Decrypt
            RevisionCatalogs.mall = New RevisionCatalogs(sosInst)
            For Each cat As Catalog In sosInst.Catalogs
                If cat.Name.StartsWith(REVISION_CATALOG_PREFIX.ToUpper) Then
                    RevisionCatalogs.mall.Add(New RevisionCatalog(cat))
                End If
            Next
        End If
        Return RevisionCatalogs.mall
    End Function
End Class
