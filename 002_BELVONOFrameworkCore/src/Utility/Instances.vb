Namespace Utility
Public Class Instances
    Inherits UtilityCollectionBase
    Public Sub Add(ByVal inst As Instance)
        List.Add(inst)
    End Sub
    Public Shared Function GetAllSOSConfiguredInstances() As Instances
        ' The instances are built once per process from the configuration. Sub-configurations
        ' added afterwards are not seen.
        Static insts As Instances = Nothing
        If insts Is Nothing Then
            ' The list is filled before it is kept, so no caller sees it half-built.
            Dim found As New Instances
            Dim master_config As Config = Singleton.GetInstance.Config
            For Each sql_config As Config In master_config.QuerySubConfs("/Instances/")
                ' Each sub-configuration's name is treated as a named SQL instance on this
                ' machine.
                found.Add(New Instance("(local)\" + sql_config.Name))
            Next
            insts = found
        End If
        Return insts
    End Function
End Class
End Namespace
