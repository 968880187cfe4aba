Imports System.Windows.Forms
Public Class UtilityCollectionBase
    Inherits CollectionBase


    Public Sub Sort(ByVal prop As String, Optional ByVal ord As SortOrder = SortOrder.Ascending)
        ' Each item must be a UtilityBusinessBase. ArrayList.Sort then compares the items through
        ' their IComparable implementation, using these settings.
        For Each obj As UtilityBusinessBase In Me
            obj.CompareProperty = prop
            obj.SortOrder = ord
        Next
        Me.InnerList.Sort()
    End Sub

End Class
