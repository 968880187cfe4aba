' Carries the result of a failed Shell run: the output captured so far, the exit code and the
' rebuilt command line, all copied when the exception is made.
Imports BELVONO.Framework.Core.Utility

Namespace Utility
Public Class ShellException
    Inherits Exception

    Public STDOUT As String
    Public STDERR As String
    Public ExitCode As Integer
    Public CommandLine As String

    Public Sub New(ByVal sh As Shell, ByVal proc As Process)
        With sh
            Me.STDOUT = .STDOUT
            Me.STDERR = .STDERR
        End With

        Me.ExitCode = proc.ExitCode
        Me.CommandLine = sh.CommandLine
    End Sub

    Public Overrides ReadOnly Property Message() As String
        Get
            Dim resp As String = ""

            resp &= Me.CommandLine & vbNewLine
            resp &= "Exit code: " & Me.ExitCode.ToString & vbNewLine

            ' Message gives the command line and exit code, then stderr if there is any and
            ' otherwise stdout.
            If (Me.STDERR & Me.STDOUT).Length > 0 Then
                resp &= "From output:" & vbNewLine

                If Me.STDERR.Length > 0 Then
                    resp &= Me.STDERR
                Else
                    resp &= Me.STDOUT
                End If
            End If

            Return resp

        End Get
    End Property

End Class
End Namespace
