Namespace Utility
Public Class PathSOSFile
    Private mobjFile As File
    Sub New(ByVal strFile As String)
        mobjFile = New File(strFile)
    End Sub
    Public ReadOnly Property Exists() As Boolean
        Get
            Return Me.File.Exists()
        End Get
    End Property

    Public Property File() As File
        Get
            Return mobjFile
        End Get
        Set(ByVal val As File)
            mobjFile = val
        End Set
    End Property

    'MDF file is in the strFile, LDF file is then
    Private mobjMDF As File
    Public Property MDF() As File
        Get
            Return mobjMDF
        End Get
        Set(ByVal val As File)
            mobjMDF = val
        End Set
    End Property
    Public ReadOnly Property LDF() As File
        Get
            ' The extension's case is kept. For example, C:\DB\X.MDF becomes C:\DB\X_log.LDF and
            ' C:\DB\x.mdf becomes C:\DB\x_log.ldf.
            Return New File(mobjMDF.FullName.Replace(".MDF", "_log.LDF").Replace(".mdf", "_log.ldf"))
        End Get
    End Property

    Private mobjCatalog As Catalog
    Public Property Catalog() As Catalog
        Get
            Return mobjCatalog
        End Get
        Set(ByVal Val As Catalog)
            mobjCatalog = Val
        End Set
    End Property

    Private mstrConnectionString As String
    Public Property ConnectionString() As String
        Get
            Return mstrConnectionString
        End Get
        Set(ByVal Val As String)
            mstrConnectionString = Val
        End Set
    End Property

    Public Sub Delete()
        File.Delete()
    End Sub

    ''' <summary>
    ''' Writes three lines in the order Load expects: the MDF path, the instance's full name
    ''' (server\instance, as Load's Instance takes it) and the encrypted connection string. MDF,
    ''' Catalog and Catalog.Instance must all be set.
    ''' </summary>
    Public Sub Save()
        Dim wrtr As System.IO.StreamWriter = File.CreateText
        Try
            wrtr.WriteLine(Me.MDF.FullName.ToUpper)
            wrtr.WriteLine(Me.Catalog.Instance.FullName)
            wrtr.WriteLine(Me.Catalog.SAConnectionString.Encrypt)
        Catch ex As Exception
            Throw ex
        Finally
            wrtr.Close()
        End Try
    End Sub

    Private mobjInstance As Instance
    Public Property Instance() As Instance
        Get
            Return mobjInstance
        End Get
        Set(ByVal val As Instance)
            mobjInstance = val
        End Set
    End Property

    ''' <summary>
    ''' Reads the three lines in Save's order. Catalog is not restored; the instance name goes into
    ''' Instance and the connection string into ConnectionString.
    ''' </summary>
    Public Sub Load()
        Dim rdr As System.IO.StreamReader = Me.File.OpenText
        Try
            Me.MDF = New File(rdr.ReadLine)
            Me.Instance = New Instance(rdr.ReadLine)
            Me.ConnectionString = rdr.ReadLine.Decrypt
        Catch ex As Exception
            Throw ex
        Finally
            rdr.Close()
        End Try
    End Sub

End Class
End Namespace
