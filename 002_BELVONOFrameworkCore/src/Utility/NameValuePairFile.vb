' Reads and writes a text file of name=value lines in which '#' starts a comment. Comments are
' stripped first. BrokenRules and IsValid then check that every non-blank line has an '=', and
' ToHashTable turns the lines into trimmed pairs. GetValue looks a key up in that table, which is
' rebuilt from the file contents on each call.
Imports System.Configuration
Namespace Utility
Public Class NameValuePairFile
    Inherits File
    Implements IBreakable
    Sub New(ByVal path As String)
        MyBase.New(path)
    End Sub
    Sub New(ByVal file As File)
        MyBase.New(file)
    End Sub
    Public ReadOnly Property ContentsWithoutComments() As String
        Get
            Return RemoveComments(Contents)
        End Get
    End Property
    Private Function RemoveComments(ByVal str As String) As String
        Dim ret As String = ""
        Dim idx As Integer
        Dim currentLine As String
        Dim newLine As String
        For Each currentLine In str.ToLines
            ' Everything from the first '#' to the end of the line is removed, including a '#'
            ' inside a value; the line itself stays, so line numbers are kept.
            idx = currentLine.IndexOf("#")
            newLine = currentLine
            If idx > -1 Then
                newLine = currentLine.Substring(0, idx)
            End If
            ret = ret & newLine & vbNewLine
        Next
        Return ret
    End Function

    ''' <summary>
    ''' A missing key returns an empty string unless throwExIfNotFound is set, so without the flag
    ''' an empty value and a missing key look the same.
    ''' </summary>
    Public Function GetValue(ByVal key As String, _
                             Optional ByVal throwExIfNotFound As Boolean = False) As String
        For Each i As DictionaryEntry In Me.ToHashTable()
            If key = i.Key Then
                Return i.Value
            End If
        Next
        If throwExIfNotFound Then
            Throw New ConfigurationException("'" & key & _
                                "' not found in config file: " & FullName)
        End If
        Return ""
    End Function

    Public ReadOnly Property BrokenRules() As System.Collections.ArrayList _
        Implements IBreakable.BrokenRules
        Get
            Dim strLines As ArrayList = ContentsWithoutComments.ToLines
            Dim aryRet As New ArrayList
            Dim ln As String
            Dim i As Integer
            For i = 0 To strLines.Count - 1
                ln = CType(strLines(i), String)
                If ln.Trim.Length = 0 Then
                    'ignore
                ElseIf ln.IndexOf("=") = -1 Then
                    ' i + 1 is the 1-based line number, and it matches the file because stripping
                    ' comments keeps every line.
                    aryRet.Add("Missing '=' in config file at line: " & i + 1)
                End If
            Next
            Return aryRet
        End Get
    End Property

    Public ReadOnly Property IsValid() As Boolean _
        Implements IBreakable.IsValid
        Get
            Return BrokenRules.Count = 0
        End Get
    End Property


    Public Function ToHashTable() As System.Collections.Hashtable
        'Should already be a valid name=param file
        Dim ht As New Hashtable
        Dim arr(2) As String
        Dim key, val, ln As String

        For Each ln In Me.ContentsWithoutComments.ToLines
            If ln.Trim.Length = 0 Then
                Continue For
            End If
            ' Only lines with exactly one '=' become pairs; "a=b=c" splits into three parts and is
            ' skipped, even though BrokenRules accepts it. A repeated key makes Hashtable.Add
            ' throw an ArgumentException.
            arr = ln.Split("=".ToCharArray)
            If arr.Length = 2 Then
                key = arr(0).Trim
                val = arr(1).Trim
                ht.Add(key, val)
            End If
        Next
        Return ht
    End Function

    Public Overloads Sub AppendLine(ByVal key As String, _
                                 ByVal value As String)
        MyBase.AppendLine(key & "=" & value)
    End Sub

    Private Overloads Sub AppendLine(ByVal line As String)
        Throw New NotImplementedException("Use AppendLine(String, String) instead.")
    End Sub

End Class
End Namespace
