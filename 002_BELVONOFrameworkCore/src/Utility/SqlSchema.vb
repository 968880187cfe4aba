' Checks for and drops one schema by name inside a catalog, running as sa.
Namespace Utility
    Public Class SqlSchema
        Private mname As String
        Private mcat As Catalog
        Public Sub New(cat As Catalog, name As String)
            mname = name
            mcat = cat
        End Sub

        ''' <summary>
        ''' Returns without sending a statement when the schema is missing, so dropping twice is
        ''' harmless.
        ''' </summary>
        Public Sub Drop()
            If Not Me.Exists Then Return
            mcat.ExecuteNonQuery("drop schema " + QuoteName(Me.Name), UserType.sa, True)
        End Sub

        ''' <summary>
        ''' Wraps the name in brackets and doubles ']' so it stays one identifier.
        ''' </summary>
        Private Shared Function QuoteName(name As String) As String
            Return "[" + Replace(name, "]", "]]") + "]"
        End Function

        Public ReadOnly Property Name As String
            Get
                Return mname
            End Get
        End Property
        Public ReadOnly Property Exists As Boolean
            Get
                ' Looks in this catalog's sys.schemas; true only for exactly one match.
                Dim qty As Integer = mcat.ExecuteScaler("select count(*) from sys.schemas where name = '" + Replace(Me.Name, "'", "''") + "'", UserType.sa)
                Return qty = 1
            End Get
        End Property

    End Class
    'end SqlSchema
End Namespace
