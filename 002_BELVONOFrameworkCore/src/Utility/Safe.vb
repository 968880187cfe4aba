' Calls a method by name through reflection and logs each call at Debug level, with a shared
' switch that turns the calls into logged no-ops.
Namespace Utility
Public Class Safe
    Public Shared SafetyOn As Boolean = False
    Public Shared Function Invoke(ByVal obj As Object, _
                                  ByVal method As String, _
                                  ByVal ParamArray params As Object()) As Object
        Try
            ' Read once so that the log prefix and the decision to skip the call agree.
            Dim blnSafe As Boolean = SafetyOn
            Dim tp As Type
            ' A String is read as a type name, so a static method can be called by naming its
            ' type.
            If TypeOf obj Is String Then
                tp = Type.GetType(CStr(obj))
            Else
                tp = obj.GetType
            End If

            Dim strMsg As String = "safeinvoke: " & tp.ToString & "." & method & "()"
            If blnSafe Then
                strMsg = "[dry] " & strMsg
            End If
            LogEntries.GetInstance.AddDebug(strMsg)
            If blnSafe Then
                Return Nothing
            Else
                Return tp.InvokeMember(method, Reflection.BindingFlags.InvokeMethod, Nothing, obj, params)
            End If
        Catch ex As System.Reflection.TargetInvocationException
            ' Exceptions from the invoked method arrive wrapped in TargetInvocationException. The
            ' inner exception is rethrown, and its trace is first saved into Exception's private
            ' remote-trace field so that it is not lost on the rethrow.
            Dim remoteStackTraceString As System.Reflection.FieldInfo = _
            System.Type.GetType("System.Exception"). _
                GetField("_remoteStackTraceString", _
                     System.Reflection.BindingFlags.Instance Or _
                     System.Reflection.BindingFlags.NonPublic)

            remoteStackTraceString.SetValue(ex.InnerException, _
                                    ex.InnerException.StackTrace & _
                                    Environment.NewLine)
            Throw ex.InnerException
        End Try
    End Function
End Class
End Namespace
