''' <summary>
''' Value-type pair of a script's name and body text; Dim makes both fields public.
''' </summary>
Public Structure Script
    Dim Name As String
    Dim Body As String
End Structure
