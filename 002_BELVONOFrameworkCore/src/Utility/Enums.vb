' Declares three utility enumerations; RecoveryModel starts its explicit values at 1, so casting 0
' to it gives no named member.
Namespace Utility

#Region " Enum RecoveryModel "
    Public Enum RecoveryModel As Integer
        Full = 1
        Bulk_Logged = 2
        Simple = 3
    End Enum
#End Region

#Region " Enum StringCase "
    Public Enum StringCase As Integer
        Upper
        Lower
        Capitalize
        DontChange
    End Enum
#End Region

#Region " Enum PathStyle "
    Public Enum PathStyle As Integer
        Fullname = 0
        Name = 1
    End Enum
#End Region

End Namespace
