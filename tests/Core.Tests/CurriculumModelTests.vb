''' <summary>
''' Checks the curriculum and student model classes through test subclasses whose DA_ overrides
''' return fixed objects. Reading Units or Assignments therefore shows the collections filling
''' through those members. The other checks cover custom assignment HTML and the staging path. They
''' also cover reordering and removal in the typed collections, Section matching, and sorting a base
''' collection by a property name, including Nothing values.
''' </summary>
Public Class CurriculumModelTests
    Private Class TestSubject : Inherits CurriculumSubject
        Sub New(ByVal ns As String)
            MyBase.New(ns)
        End Sub
        Public Overrides Function DA_GetUnits(ByVal ns As String) As CurriculumUnitCollection
            Dim units As New CurriculumUnitCollection
            For id As Integer = 1 To 3
                ' Each unit keeps the namespace it was loaded for, and the ids run from 1 to 3.
                units.Add(New TestUnit(id) With {.SubjectNamespace = ns})
            Next
            Return units
        End Function
    End Class

    Private Class TestUnit : Inherits CurriculumUnit
        Sub New(ByVal id As Integer)
            MyBase.New(id)
        End Sub
        Public Overrides Function DA_GetAssignments(ByVal unitId As Integer) As CurriculumAssignmentCollection
            Dim assignments As New CurriculumAssignmentCollection
            ' The title carries the unit id, so "Lesson 1" to "Lesson 3" show that each unit
            ' loaded its own assignments.
            assignments.Add(New TestCurriculumAssignment With {.UnitId = unitId, .Title = "Lesson " & unitId})
            Return assignments
        End Function
    End Class

    Private Class TestCurriculumAssignment : Inherits CurriculumAssignment
    End Class

    Private Class TestStudentUnit : Inherits Unit
        Public Overrides Function DA_GetAssignments(ByVal unitId As Integer) As AssignmentCollection
            Dim assignments As New AssignmentCollection(Me)
            assignments.Add(New Assignment With {.Title = "Essay"})
            Return assignments
        End Function
        Public Overrides Function DA_GetSkippedProblems(ByVal unitId As Integer) As System.Data.DataTable
            Return New System.Data.DataTable
        End Function
    End Class

    ''' <summary>
    ''' A minimal business object whose one property the sort test orders by.
    ''' </summary>
    Private Class Named : Inherits SOSBusinessBase
        Property Name As String
    End Class

    <Fact>
    Public Sub AssignmentKeepsCustomHtmlAndFilename()
        ' The presentation HTML keeps only the body and adds target="_blank" to links. The
        ' filename is returned as given, and input that is not XML makes CreateCustomXML return
        ' Nothing.
        Dim xml As String = Assignment.CreateCustomXML("<html><body><p>Read <a href=""notes.htm"">this</a></p></body></html>", "essays\mine.doc")
        ' The spaces around Math2012 do not reach the staging path checked below.
        Dim ass As New Assignment With {.CustomXML = xml, .SubjectNamespace = " Math2012 ", .UnitFolder = "Unit1"}
        Assert.Equal("<body><p>Read <a href=""notes.htm"" target=""_blank"">this</a></p></body>", ass.CustomPresentationHTML)
        Assert.Equal("essays\mine.doc", ass.CustomFilename)
        Assert.Null(Assignment.CreateCustomXML("not xml", "f"))
        ' Words on two lines stay apart, and preformatted text keeps its lines.
        Dim lines As New Assignment With {.CustomXML = Assignment.CreateCustomXML("<html><body><pre>Read" & Environment.NewLine & "this</pre></body></html>", "f")}
        ' Environment.NewLine inside pre comes back as a single LF.
        Assert.Equal("<body><pre>Read" & vbLf & "this</pre></body>", lines.CustomPresentationHTML)

        Dim client As String = TestEnv.NewTempFolder("client")
        WithClientFolders(Sub() Assert.True(ass.StagingFolder.Equals(New Folder(System.IO.Path.Combine(client, "STAGING/math2012/unit1")))), client)
    End Sub

    <Fact>
    Public Sub CollectionsLoadThroughTheDataAccessMembers()
        Dim units As CurriculumUnitCollection = New TestSubject("math2012").Units
        Assert.Equal({"Lesson 1", "Lesson 2", "Lesson 3"}, units.Cast(Of CurriculumUnit).Select(Function(u) u.Assignments(0).Title))
        ' Moving index 0 to index 2 turns ids 1, 2, 3 into 2, 3, 1.
        units.ChangeSequence(0, 2)
        Assert.Equal({2, 3, 1}, units.Cast(Of CurriculumUnit).Select(Function(u) u.Id))
        ' Remove(7) matches nothing and does not throw. Removing units(0) by reference leaves two
        ' units.
        units.Remove(7)
        units.Remove(units(0))
        Assert.Equal(2, units.Count)

        Dim unit As New TestStudentUnit
        Assert.Equal("Essay", unit.Assignments(0).Title)
        Dim studentUnits As New UnitCollection(New Subject)
        studentUnits.Add(unit)
        studentUnits.Remove(unit)
        Assert.Equal(0, studentUnits.Count)

        Dim sections As New SectionCollection
        sections.Add(New Section With {.LoadSequence = 1})
        Dim second As New Section With {.LoadSequence = 2}
        sections.Add(second)
        ' A different Section with the same LoadSequence is found only when the second argument is
        ' True.
        Assert.True(sections.Contains(New Section With {.LoadSequence = 2}, True))
        Assert.False(sections.Contains(New Section With {.LoadSequence = 2}))
        Assert.Equal(1, sections.GetIndex(second))
        Dim problems As New ProblemCollection
        problems.Add(New Problem)
        ' Remove(1) leaves the only problem in place.
        problems.Remove(1)
        Assert.Equal(1, problems.Count)
    End Sub

    <Fact>
    Public Sub SortsByANamedProperty()
        Dim list As New SOSCollectionBase
        For Each name As String In {"b", Nothing, "a"}
            CType(list, IList).Add(New Named With {.Name = name})
        Next
        ' Ascending puts Nothing after "a" and "b", and descending puts it first. An unknown
        ' property name throws.
        list.Sort("Name")
        Assert.Equal({"a", "b", Nothing}, list.Cast(Of Named).Select(Function(n) n.Name))
        list.Sort("Name", System.Windows.Forms.SortOrder.Descending)
        Assert.Equal({Nothing, "b", "a"}, list.Cast(Of Named).Select(Function(n) n.Name))
        Assert.ThrowsAny(Of Exception)(Sub() list.Sort("Missing"))
    End Sub
End Class
