' Stand-in for ComponentOne's C1.C1Zip streams, which no registry serves: only the members that
' 002's Utilities calls. The compression is System.IO.Compression's GZip. Each Flush of the writer
' packs what was written since the last one as a part: its length (4 bytes, little-endian), then
' one GZip member. The reader unpacks the parts one after another; bytes that are not in this form
' raise an InvalidDataException.
Namespace C1.C1Zip

    ''' <summary>A stream that only reads or only writes; the rest is not supported.</summary>
    Public MustInherit Class C1ZStreamBase
        Inherits Stream

        Public Overrides ReadOnly Property CanSeek() As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property Length() As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property
        Public Overrides Property Position() As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(ByVal value As Long)
                Throw New NotSupportedException()
            End Set
        End Property
        Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function
        Public Overrides Sub SetLength(ByVal value As Long)
            Throw New NotSupportedException()
        End Sub
        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            Throw New NotSupportedException()
        End Function
        Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            Throw New NotSupportedException()
        End Sub
        Public Overrides Sub Flush()
        End Sub
    End Class

    ''' <summary>Compresses what is written to it into the stream it was given.</summary>
    Public Class C1ZStreamWriter
        Inherits C1ZStreamBase

        Private ReadOnly mBaseStream As Stream
        Private ReadOnly mPending As New MemoryStream

        Public Sub New(ByVal baseStream As Stream)
            mBaseStream = baseStream
        End Sub

        Public Overrides ReadOnly Property CanRead() As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            mPending.Write(buffer, offset, count)
        End Sub

        Public Overrides Sub Flush()
            If mPending.Length = 0 Then Return
            Dim part As New MemoryStream
            Using gz As New GZipStream(part, CompressionMode.Compress, True)
                mPending.WriteTo(gz)
            End Using
            mBaseStream.Write(BitConverter.GetBytes(CInt(part.Length)), 0, 4)
            part.WriteTo(mBaseStream)
            mBaseStream.Flush()
            mPending.SetLength(0)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Flush()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>Gives back what a C1ZStreamWriter compressed into the stream it is given.</summary>
    Public Class C1ZStreamReader
        Inherits C1ZStreamBase

        Private ReadOnly mPacked As New MemoryStream
        Private mPart As Stream = Stream.Null

        Public Sub New(ByVal baseStream As Stream)
            baseStream.CopyTo(mPacked)
            mPacked.Position = 0
        End Sub

        Public Overrides ReadOnly Property CanRead() As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            Do
                Dim n As Integer = mPart.Read(buffer, offset, count)
                If n > 0 OrElse count = 0 Then Return n
                If mPacked.Position = mPacked.Length Then Return 0
                Dim header(3) As Byte
                Dim partLength As Integer = If(mPacked.Read(header, 0, 4) = 4, BitConverter.ToInt32(header, 0), 0)
                If partLength <= 0 OrElse partLength > mPacked.Length - mPacked.Position Then Throw New InvalidDataException("The data is not compressed.")
                mPart = New GZipStream(New MemoryStream(mPacked.GetBuffer(), CInt(mPacked.Position), partLength), CompressionMode.Decompress)
                mPacked.Position += partLength
            Loop
        End Function
    End Class

End Namespace
