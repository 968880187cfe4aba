' Looks up "-name" options and their values in the process command line.
Namespace Utility
    Public Class ParameterLine
        ''' <summary>
        ''' The option must match an argument exactly, case included, and its value is the next
        ''' argument, trimmed. With "app -db main", asking for "db" gives "main". If the next
        ''' argument starts with '-' or there is no next argument, the result is "".
        ''' </summary>
        Public Function GetValueFor(ByVal opt As String) As String
            Dim s As String(), i As Integer, e As String
            If Not opt.StartsWith("-") Then opt = "-" + opt
            s = Environment.GetCommandLineArgs()
            i = Array.IndexOf(s, opt)
            If i > -1 And i < s.Length - 1 Then
                e = s(i + 1)
                If Not e.StartsWith("-") Then
                    Return e.Trim()
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        End Function
        Public Function DoesOptionExist(ByVal opt As String) As Boolean
            If Not opt.StartsWith("-") Then opt = "-" + opt
            Return Array.IndexOf(Environment.GetCommandLineArgs(), opt) <> -1
        End Function
    End Class
    'end ParameterLine
End Namespace
