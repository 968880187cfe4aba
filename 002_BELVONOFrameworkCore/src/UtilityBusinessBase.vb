Imports System.Windows.Forms
Public Class UtilityBusinessBase
    Implements IComparable

    Private msortOrder As SortOrder
    Private mcompareProperty As String

    Public Property SortOrder() As SortOrder
        Get
            Return msortOrder
        End Get
        Set(ByVal Value As SortOrder)
            msortOrder = Value
        End Set
    End Property

    Public Property CompareProperty() As String
        Get
            Return mcompareProperty
        End Get
        Set(ByVal Value As String)
            mcompareProperty = Value
        End Set
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim result As Integer
        Dim PropInfo As System.Reflection.PropertyInfo
        Dim FirstVal As Object, SecondVal As Object

        'locate the property to compare with
        PropInfo = Me.GetType().GetProperty(CompareProperty)

        If PropInfo Is Nothing Then
            Throw New Exception("Invalid compare property: " & CompareProperty)
        End If

        'get the property value for both items
        FirstVal = PropInfo.GetValue(Me, Nothing)
        SecondVal = PropInfo.GetValue(obj, Nothing)

        If FirstVal Is Nothing Then
            If SecondVal Is Nothing Then
                'both are nothing, so they must be equal
                Return 0

            Else
                'second one has a value, so it should come 
                'before or after the first, depending on the sort order property
                Return IIf(SortOrder <> SortOrder.Ascending, -1, 1)
            End If
        Else
            If SecondVal Is Nothing Then
                'first one has a value, so it should come 
                'before or after the second, depending on the sort order property
                Return IIf(SortOrder = SortOrder.Ascending, -1, 1)
            End If
        End If

        'both have a value, so compare
        result = CType(FirstVal, IComparable).CompareTo(SecondVal)

        'may have to reverse the value, depending on the sort order flag
        Return IIf(SortOrder = SortOrder.Ascending, result, 0 - result)
    End Function
End Class
