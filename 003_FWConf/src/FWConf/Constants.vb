' Holds the SQL Server firewall rule name, a description naming this executable in lower case, and
' the executable's file name.
Namespace FWConf
Module Constants

    Public SQL_RULE_NAME As String = "SQL Server"
    Public SQL_RULE_DESC As String = "Allows SQL Server to receive connections from other hosts. Created by " & System.IO.Path.GetFileName(Application.ExecutablePath).ToLower & "."
    Public APP_NAME As String = System.IO.Path.GetFileName(Application.ExecutablePath)

End Module
End Namespace
