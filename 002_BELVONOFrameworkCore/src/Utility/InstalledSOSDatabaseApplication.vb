' Extends an SOS entry with the paths of its database files in the Data subfolder of the install
' location, naming them from ProductType and Year.
Namespace Utility
Public Class InstalledSOSDatabaseApplication
    Inherits InstalledSOSApplication
    Public Sub New(ByVal app As InstalledApplication)
        MyBase.New(app)
    End Sub
    Public Function DataFolder() As Folder
        'this is an order violation, but...
        Return InstallLocation.NewSubFolder("Data")
    End Function
    Public ReadOnly Property MDF() As File
        Get
            ' A Static local in an instance property is kept per object, so the path is built
            ' once; for example, HOME and 2011 give sosHOME2011.mdf.
            Static f As File = Nothing
            If f Is Nothing Then
                Dim fn As String = "sos" & ProductType & Year & ".mdf"
                f = New File(DataFolder.FullName & "\" & fn)
            End If
            Return f
        End Get
    End Property
    Public ReadOnly Property LDF() As File
        Get
            Static f As File = Nothing
            If f Is Nothing Then
                Dim fn As String = "sos" & ProductType & Year & "_log.ldf"
                f = New File(DataFolder.FullName & "\" & fn)
            End If
            Return f
        End Get
    End Property
End Class
End Namespace
