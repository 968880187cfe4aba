Imports System.IO

Namespace Utility
  ''' <summary>A collection of Drive objects</summary>
  Public Class Drives
    Inherits CollectionBase

#Region "Singleton pattern"
    Private Shared mInstance As Drives
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Builds one shared instance on the first call and fills it with fixed drives only. Later
    ''' calls return that same list, so drives attached afterwards are not seen. The public New
    ''' still allows separate, empty instances.
    ''' </summary>
    Shared Function GetInstance() As Drives
      If mInstance Is Nothing Then
        mInstance = New Drives
        mInstance.Load()
      End If
      Return mInstance
    End Function
    Sub Load()
      Dim dr As Drive

      For Each drv As String In Directory.GetLogicalDrives()
        dr = New Drive(drv)
        If dr.DriveType = DriveType.Fixed Then
          Add(dr)
        End If
      Next
    End Sub
    Function Add(ByVal dr As Drive) As Drive
      List.Add(dr)
      Return dr
    End Function
#End Region

    ''' <summary>
    ''' Unlike GetInstance, this returns a new, uncached list on each call, and the list holds
    ''' drives of every type.
    ''' </summary>
    Shared Function GetDrives() As Drives
      Dim drvs As New Drives
      Dim drv As DriveInfo
      For Each drv In DriveInfo.GetDrives()
        drvs.Add(New Drive(drv))
      Next
      Return drvs
    End Function

  End Class
End Namespace
