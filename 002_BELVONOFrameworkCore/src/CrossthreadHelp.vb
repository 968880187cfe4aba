' Lets code on any thread set a control property or call a parameterless control method by name,
' through reflection. Each public method checks InvokeRequired; when it is true, it runs the
' private worker through the form's Invoke, which waits for the UI thread, and otherwise it calls
' the worker directly.
Imports System.Reflection.MethodInfo
Imports System.Reflection
Imports System.Windows.Forms

Public Class CrossthreadHelp

    Private Delegate Sub SetValD(ByVal ctrl As Control, ByVal method As String, ByVal value As Object)
    ''' <summary>
    ''' Turns Text into set_Text and finds that setter by the value's runtime type; a Nothing value,
    ''' or a name with no such setter, ends in NullReferenceException.
    ''' </summary>
    Private Shared Sub SetVal_(ByVal ctrl As Control, ByVal method As String, ByVal value As Object)
        Dim types(0) As Type
        types(0) = value.GetType

        method = "set_" & method

        Dim met As MethodInfo = ctrl.GetType.GetMethod(method, types)

        met.Invoke(ctrl, New Object() {value})
    End Sub
    Public Shared Sub SetVal(ByVal frm As Form, ByVal ctrl As Control, ByVal method As String, ByVal value As Object)
        ' Only ObjectDisposedException is swallowed, so setting a value while the form closes does
        ' nothing.
        Try
            If ctrl.InvokeRequired Then

                frm.Invoke(New SetValD(AddressOf SetVal_), New Object() {ctrl, method, value})
            Else
                SetVal_(ctrl, method, value)
            End If
        Catch e As ObjectDisposedException
            'Whatever
        End Try

    End Sub

    Private Delegate Sub InvokeD(ByVal ctrl As Control, ByVal method As String)
    Private Shared Function Invoke_(ByVal ctrl As Control, ByVal method As String) As Object
        Dim met As MethodInfo = ctrl.GetType.GetMethod(method, New Type() {})

        Return met.Invoke(ctrl, New Object() {})

    End Function
    Public Shared Sub Invoke(ByVal frm As Form, ByVal ctrl As Control, ByVal method As String)
        If ctrl.InvokeRequired Then
            frm.Invoke(New InvokeD(AddressOf Invoke_), New Object() {ctrl, method})
        Else
            Invoke_(ctrl, method)
        End If
    End Sub

End Class
