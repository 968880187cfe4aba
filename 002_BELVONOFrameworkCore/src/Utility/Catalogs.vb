' Holds Catalog objects in the list inherited from UtilityCollectionBase, optionally tied to an
' Instance, and can push one user type to every catalog it holds. All Add overloads end in the
' three-argument version, which stores the catalog before optionally creating it.
Namespace Utility
    Public Class Catalogs
        Inherits UtilityCollectionBase

        Private mInstance As Instance = Nothing
        Public Sub New()
        End Sub

        Public Sub New(ByVal inst As Instance)
            mInstance = inst
        End Sub

        ''' <summary>
        ''' The value goes only to catalogs held at the moment it is set; catalogs added later keep
        ''' their own value.
        ''' </summary>
        Public WriteOnly Property UserTypeForExecute() As UserType?
            Set(value As UserType?)
                For Each cat As Catalog In Me
                    cat.UserTypeForExecute = value
                Next
            End Set
        End Property

        Public Property Instance() As Instance
            Get
                Return mInstance
            End Get
            Set(ByVal value As Instance)
                mInstance = value
            End Set
        End Property

        Public Overloads Function Add(ByVal cat As Catalog, ByVal create As Boolean, _
                                        ByVal overwriteExistingFiles As Boolean) As Catalog
            ' The catalog is listed before Create runs, so it stays in the collection even if
            ' Create throws.
            List.Add(cat)
            If create Then cat.Create(overwriteExistingFiles)
            Return cat
        End Function

        Public Overloads Function Add(ByVal cat As Catalog, _
                                      ByVal create As Boolean) As Catalog
            ' Existing files are not overwritten when this overload creates the catalog.
            Return Add(cat, create, False)
        End Function

        Public Overloads Function Add(ByVal cat As Catalog) As Catalog
            ' The catalog is only stored, never created.
            Return Add(cat, False)
        End Function


    End Class
End Namespace
