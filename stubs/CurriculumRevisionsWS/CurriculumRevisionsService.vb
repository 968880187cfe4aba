' Stand-in for the curriculum revisions web service (CurriculumRevisions/Service.asmx), which these
' machines lack: a SOAP 1.1 service on loopback (HttpListener) that answers the six operations of
' the CurriculumRevisionsWS.CurriculumUpdate proxy from a revisions folder of its own, laid out as
' base\namespace\folder\filename\version\file.ext.
' Run on its own: CurriculumRevisionsWS.exe revisionsFolder password [port]
Imports System.Net
Imports BELVONO.Framework.Core
Imports BELVONO.Framework.Core.Utility

Public Class CurriculumRevisionsService
    Implements IDisposable

    Private Shared ReadOnly SOAP As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Shared ReadOnly NS As XNamespace = "http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions"
    Private ReadOnly mListener As New HttpListener
    Private ReadOnly mFolder As Folder
    Private ReadOnly mPassword As String
    Private ReadOnly mConnections As New Dictionary(Of String, Integer)
    Private mHeld As Revisions
    Private mLoads, mHits As Integer

    Public Shared Sub Main(ByVal args() As String)
        Using svc As New CurriculumRevisionsService(args(0), args(1), If(args.Length > 2, CInt(args(2)), 8731))
            Console.WriteLine("Serving " & svc.Url & "; press Enter to stop.")
            Console.ReadLine()
        End Using
    End Sub

    Public Sub New(ByVal revisionsFolder As String, ByVal password As String, ByVal port As Integer)
        mFolder = New Folder(revisionsFolder)
        mPassword = password
        Url = "http://localhost:" & port & "/CurriculumRevisions/Service.asmx"
        mListener.Prefixes.Add("http://localhost:" & port & "/CurriculumRevisions/")
        mListener.Start()
        Dim listening As New Threading.Thread(AddressOf Listen)
        listening.IsBackground = True
        listening.Start()
    End Sub

    ''' <summary>
    ''' The address to give the proxy (CurriculumUpdate.Url).
    ''' </summary>
    Public ReadOnly Property Url As String

    Private Sub Listen()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = mListener.GetContext()
            Catch ex As Exception
                Return ' stopped
            End Try
            Serve(ctx)
        Loop
    End Sub

    Private Sub Serve(ByVal ctx As HttpListenerContext)
        Dim reply As XElement
        Try
            Dim client As String = ctx.Request.RemoteEndPoint.Address.ToString
            mConnections(client) = If(mConnections.ContainsKey(client), mConnections(client), 0) + 1
            Dim op As XElement = XDocument.Load(ctx.Request.InputStream).Root.Element(SOAP + "Body").Elements.First
            reply = New XElement(NS + (op.Name.LocalName & "Response"), Answer(op))
        Catch ex As Exception
            ctx.Response.StatusCode = 500
            reply = New XElement(SOAP + "Fault", New XElement("faultcode", "soap:Server"), New XElement("faultstring", ex.Message), New XElement("detail"))
        End Try
        Dim envelope As New XElement(SOAP + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", SOAP), New XElement(SOAP + "Body", reply))
        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(envelope.ToString(SaveOptions.DisableFormatting))
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    ''' <summary>
    ''' The operation's Result element, or Nothing for SetRevisions, which returns nothing.
    ''' </summary>
    Private Function Answer(ByVal op As XElement) As XElement
        Dim result As New XElement(NS + (op.Name.LocalName & "Result"))
        Select Case op.Name.LocalName
            Case "Login"
                result.Value = If(op.Element(NS + "pwd").Value = mPassword, "true", "false")
            Case "GetRevisions", "GetMMRevisions"
                If op.Element(NS + "pwd").Value <> mPassword Then Throw New UnauthorizedAccessException("Wrong password")
                Dim mm As Boolean = op.Name.LocalName = "GetMMRevisions"
                For Each rev As Revision In Newer(op.Element(NS + "requestChunk").Value)
                    If rev.IsMultimedia = mm Then result.Add(ToElement(rev, mm))
                Next
            Case "SetRevisions"
                For Each e As XElement In op.Element(NS + "revsData").Elements
                    Dim rev As New Revision(e.Element(NS + "NameSpace_").Value, e.Element(NS + "Folder").Value, e.Element(NS + "Filename").Value, e.Element(NS + "Extension").Value, CInt(e.Element(NS + "Version").Value))
                    rev.CompressedContents = e.Element(NS + "Content").Value
                    rev.UpdateServerFile(mFolder)
                Next
                mHeld = Nothing
                Return Nothing
            Case "GetConnections"
                For Each c As KeyValuePair(Of String, Integer) In mConnections
                    result.Add(New XElement(NS + "string", c.Key & " " & c.Value & " requests"))
                Next
            Case "GetCacheStatistics"
                result.Add(New XElement(NS + "string", "Cached revisions: " & If(mHeld Is Nothing, 0, mHeld.Count)),
                           New XElement(NS + "string", "Loads: " & mLoads), New XElement(NS + "string", "Hits: " & mHits))
            Case Else
                Throw New NotSupportedException("Unknown operation " & op.Name.LocalName)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' The held revisions, in the namespaces of a chunk made by Revisions.GetChunks (a tab and a
    ''' namespace, then lines folder\filename\version\extension), that the chunk lists with a lower
    ''' version or not at all.
    ''' </summary>
    Private Function Newer(ByVal chunk As String) As Revisions
        Dim asked As New Revisions
        Dim ns As String = Nothing
        For Each line As String In chunk.Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If line.StartsWith(vbTab) Then
                ns = line.Trim
                asked.Add(ns)
            Else
                Dim p() As String = line.Split("\"c)
                asked.Add(ns, p(0), p(1), p(3), If(p(2) = "", -1, CInt(p(2))))
            End If
        Next
        Return Held().Where(Function(r) asked.Where(r.Namespace_).Count > 0 AndAlso asked.Where(r).Length(Function(a) a.Version >= r.Version) = 0)
    End Function

    ''' <summary>
    ''' The newest version of each revision in the folder, read once and kept until SetRevisions
    ''' stores new ones.
    ''' </summary>
    Private Function Held() As Revisions
        If mHeld Is Nothing Then
            mLoads += 1
            mHeld = New Revisions
            If mFolder.Exists(True) Then
                For Each f As File In mFolder.GetFiles("file.*", True)
                    mHeld.Add(f, True)
                Next
            End If
        Else
            mHits += 1
        End If
        Return mHeld
    End Function

    Private Shared Function ToElement(ByVal rev As Revision, ByVal mm As Boolean) As XElement
        Dim d As MMRevisionData = rev.MMRevisionData
        Return New XElement(NS + If(mm, "MMRevisionData", "RevisionData"),
            New XElement(NS + "Content", d.Content), New XElement(NS + "NameSpace_", d.NameSpace_),
            New XElement(NS + "Folder", d.Folder), New XElement(NS + "Filename", d.Filename),
            If(mm, New XElement(NS + "Extension", d.Extension), Nothing), New XElement(NS + "Version", d.Version))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mListener.Close()
    End Sub

End Class
