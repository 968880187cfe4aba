''' <summary>
''' Checks three helper extensions: IsIn matches against a list, ArrayList Add with True skips
''' duplicates while False appends, and Char array Add grows the array in place.
''' </summary>
Public Class ExtensionTests
    <Fact>
    Public Sub HelpersTakeTheFormsRevisionsUses()
        Assert.True("dla".IsIn("swf", "dla"))
        Assert.False("txt".IsIn("swf", "dla"))

        Dim list As New ArrayList
        list.Add("a\b\swf", True)
        list.Add("a\b\swf", True)
        Assert.Equal(1, list.Count)
        list.Add("a\b\swf", False)
        Assert.Equal(2, list.Count)

        Dim chars As Char() = {"*"c}
        chars.Add("/"c, "\"c)
        Assert.Equal(New Char() {"*"c, "/"c, "\"c}, chars)
    End Sub
End Class
