''' <summary>
''' The student-side subject that a Unit and a UnitCollection name as their parent.
''' </summary>
Public Class Subject

End Class
