' Wraps one embedded manifest resource, given by an assembly and a resource location, and exposes
' its bytes, UTF-8 text and size, and can copy it to disk. Bytes opens the manifest stream again
' on every read. Content, Length, the size conversions and Exists all go through Bytes, so each
' call rereads the resource, and a missing resource throws instead of coming back empty. CopyTo
' writes the bytes to a file object and then raises AfterCopy; GetResourceAsTempFile uses it to
' put the resource, under its name, in a given folder.
Imports System.Reflection
Imports System.IO

Namespace Utility
    Public Class Resources
        Inherits System.Collections.CollectionBase

    End Class
    Public Class Resource

        Implements ISizable
        Implements ICopyable

        Private mname As String
        Private masm As System.Reflection.Assembly = Nothing
        Private mlocation As String = Nothing

        ''' <summary>
        ''' name is used only for display, error text and the temp file name; location is the
        ''' manifest resource name looked up in asm, and that lookup is case-sensitive.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal asm As Assembly, ByVal location As String)
            mname = name
            masm = asm
            mlocation = location
        End Sub

        Public ReadOnly Property Assembly() As System.Reflection.Assembly
            Get
                Return masm
            End Get
        End Property

        Public ReadOnly Property Location() As String
            Get
                Return mlocation
            End Get
        End Property

        Public ReadOnly Property Bytes() As Byte()
            Get
                Dim asm As System.Reflection.Assembly = Me.Assembly
                Dim stream As System.IO.Stream = asm.GetManifestResourceStream(Me.Location)

                ' GetManifestResourceStream returns Nothing for a wrong location or a resource
                ' that was not embedded. That case becomes an exception whose text lists what to
                ' check.
                If stream Is Nothing Then
                    Dim msg As String = "Resource not found." & vbNewLine
                    msg &= "Ensure ""Build Action"" is set to ""Embedded Resource""." & vbNewLine
                    msg &= "Also ensure resource is spelled correctly. Note that the spelling is case-sensitive." & vbNewLine
                    msg &= "Resource: " & Me.Name
                    Throw New Exception(msg)
                End If

                ' The bound is the length minus one, so a 10-byte resource gets indices 0 to 9.
                Dim data(stream.Length - 1) As Byte
                stream.Read(data, 0, stream.Length)
                stream.Close()

                Return data
            End Get
        End Property

        Public ReadOnly Property Content() As String
            Get
                Dim enc As New System.Text.UTF8Encoding
                Return enc.GetString(Me.Bytes)
            End Get
        End Property

        Public Shared Function GetResourceContents(ByVal name As String, ByVal asm As Assembly, ByVal location As String) As String
            Dim res As New Resource(name, asm, location)
            Return res.Content
        End Function

        Public Function GetResourceAsTempFile(ByVal tmpDir As Folder) As File

            LogEntries.GetInstance.AddVerbose("Temp dir: " & tmpDir.FullName)

            ' The file takes the resource name, not its location, and CopyTo overwrites any file
            ' already there.
            Dim resx As File = tmpDir.NewFile(mname)

            LogEntries.GetInstance.AddVerbose("Destined resx file: " & resx.FullName)

            'write the exe bytes to a temp file using the resx
            Me.CopyTo(resx, True)

            Return resx

        End Function

        Public Sub CopyTo(ByVal fso As FileSystemObject) Implements ICopyable.CopyTo
            Me.CopyTo(fso, True)
        End Sub

        Public Sub CopyTo(ByVal fso As FileSystemObject, ByVal overwrite As Boolean) Implements ICopyable.CopyTo
            ' With overwrite off, an existing target is refused. A folder target is refused in
            ' every case, before any bytes are read.
            If Not overwrite AndAlso fso.Exists Then
                Throw New System.IO.IOException("Won't overwrite file: " & fso.FullName)
            End If

            If Not fso.IsFile Then
                Throw New System.IO.IOException("Can't write resource (" & Me.mname & ") to directory (" & fso.FullName & ")")
            End If

            Dim data() As Byte = Me.Bytes

            LogEntries.GetInstance.AddVerbose("Bytes count: " & data.Length)

            Using tarExe As FileStream = fso.ToFile.OpenWrite
                tarExe.Write(data, 0, data.Length)
                ' Cutting the stream to the data length drops any tail left over from a longer
                ' file that was there before.
                tarExe.SetLength(data.Length)
            End Using

            RaiseEvent AfterCopy(Me, fso)
        End Sub

#Region "ISizable"
        Public Function Length(Optional ByVal refresh As Boolean = False) As Long Implements ISizable.Length
            Return Me.Bytes.Length
        End Function
        Public Function Megabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Megabytes
            Return ByteConverter.GetInstance(Me.Length(refresh)).Megabytes
        End Function
        Public Function Kilobytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Kilobytes
            Return ByteConverter.GetInstance(Me.Length(refresh)).Kilobytes
        End Function
        Public Function Gigabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Gigabytes
            Return ByteConverter.GetInstance(Me.Length(refresh)).Gigabytes
        End Function
        Public Function Terabytes(Optional ByVal refresh As Boolean = False) As Double Implements ISizable.Terabytes
            Return ByteConverter.GetInstance(Me.Length(refresh)).Terabytes
        End Function
#End Region

        Public Function Exists(Optional ByVal refresh As Boolean = False) As Boolean Implements ICopyable.Exists
            ' True only for a resource with at least one byte; a missing resource throws from
            ' Bytes instead.
            Return Me.Bytes.Length > 0
        End Function

        Public Overrides Function ToString() As String
            Return Me.Name
        End Function

        Public ReadOnly Property Name() As String
            Get
                Return mname
            End Get
        End Property

        Public Event AfterCopy(ByVal src As ICopyable, ByVal dst As FileSystemObject) Implements ICopyable.AfterCopy

    End Class
End Namespace
