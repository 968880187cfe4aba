''' <summary>
''' Collection class to hold Section objects.
''' </summary>
<System.ComponentModel.DefaultProperty("Item")> _
Public Class SectionCollection
    Inherits CollectionBase

    ''' <summary>
    ''' Strongly-typed indexer to return Section objects.
    ''' </summary>
    Public Default ReadOnly Property Item(ByVal index As Integer) As Section
        Get
            ' The cast always succeeds for items put in through Add, since both Add overloads
            ' accept only Section objects.
            Return CType(Me.List(index), Section)
        End Get
    End Property

    ''' <summary>
    ''' Constructor.
    ''' Set the Inner Collection.
    ''' </summary>
    <System.Security.Permissions.StrongNameIdentityPermissionAttribute( _
    System.Security.Permissions.SecurityAction.LinkDemand, _
    PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub Add(ByVal section As Section)
        ' A Nothing entry would make a later Contains with useLoadSequence throw when it reads
        ' current.LoadSequence.
        Me.List.Add(section)
    End Sub
    Public Sub Add(ByVal sections As SectionCollection)
        For Each s As Section In sections
            Add(s)
        Next
    End Sub

    Public Sub Remove(ByVal index As Integer)
        ' An index outside 0 to Count - 1 leaves the list unchanged and raises no exception.
        If index > (Count - 1) Or index < 0 Then

        Else
            Me.List.RemoveAt(index)
        End If
    End Sub

    Public Function Contains(sec As Section, Optional useLoadSequence As Boolean = False) As Boolean
        For Each current As Section In Me
            If useLoadSequence Then
                ' The check runs only while looping, so an empty collection returns False even
                ' when sec has no LoadSequence.
                If (Not sec.LoadSequence.HasValue) Or (Not current.LoadSequence.HasValue) Then Throw New Exception("LoadSequence is Nothing")
                ' With useLoadSequence, a different Section object that has the same LoadSequence
                ' value counts as contained.
                If sec.LoadSequence = current.LoadSequence Then Return True
            Else
                ' Matching is by reference identity, so an equal-looking copy is not found.
                If sec Is current Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Uses reference identity like Contains's default mode and returns the first matching
    ''' position, or -1.
    ''' </summary>
    Public Function GetIndex(sec As Section) As Integer
        For i As Integer = 0 To Me.Count - 1
            If Me(i) Is sec Then Return i
        Next
        Return -1
    End Function

End Class
