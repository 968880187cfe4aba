Imports System.Text
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports System.Security.Cryptography

Namespace Utility
	''' <summary>Custom class used to work with files and their contents</summary>
	''' <remarks>
	''' Includes tools to compress files as well as perform File Encryption.
	''' </remarks>
	Public Class File
		Inherits FileSystemObject

#Region "New"
		Protected Sub New()
		End Sub

		Public Sub New(ByVal file As File)
			Me.New(file.FullName)
		End Sub

		Public Sub New(ByVal file As FileInfo)
			Me.New(file.FullName)
		End Sub

		Public Sub New(ByVal path As String)
			MyBase.New(New FileInfo(If(IsLocalUri(path), New Uri(path).LocalPath, path)))
		End Sub

#End Region

		Shared ReadOnly Property InvalidPathChars() As Char()
			Get
				Return System.IO.Path.GetInvalidPathChars()
			End Get
		End Property

		Shared Function ChangeExtension(ByVal path As String, ByVal ext As String) As String
			Return Global.System.IO.Path.ChangeExtension(path, ext)
		End Function

		Shared Function GetFileName(ByVal path As String) As String
			Return Global.System.IO.Path.GetFileName(path)
		End Function

		Shared Function Combine(ByVal path1 As String, ByVal path2 As String) As String
			Return Global.System.IO.Path.Combine(path1, path2)
		End Function

#Region "Members"

		Public Function OpenWrite() As FileStream
			Return Me.ToFileInfo.OpenWrite
		End Function

#Region "Copy"

		Public Overrides Sub CopyTo(ByVal fso As FileSystemObject)
			CopyTo(fso, False)
		End Sub
		Public Overrides Sub CopyTo(ByVal dst As FileSystemObject, ByVal overwrite As Boolean)
			CopyTo(dst, overwrite, False)
		End Sub

#End Region

#Region "Contents"
		''' <summary>
		''' In-memory copy of the file's bytes. Contents, Base64Content, encryption and compression
		''' all read and replace this buffer, and Save writes it back to disk.
		''' </summary>
		Dim mcontent As String = Nothing
		Dim mbinContents As Byte() = Nothing

		Public Property Contents() As String
			Get
				Dim b() As Byte = BinaryContents
				If b Is Nothing Then
					Return Nothing
				Else
					' Decodes the cached bytes as UTF-8. The setter encodes the same way and
					' replaces the buffer without touching the disk.
					Return System.Text.Encoding.UTF8.GetString(BinaryContents)
				End If
			End Get
			Set(ByVal value As String)
				mbinContents = System.Text.Encoding.UTF8.GetBytes(value)
			End Set
		End Property

		Public Property BinaryContents() As Byte()
			Get
				If mbinContents Is Nothing Then
					' Reads the whole file once and caches it, so later changes on disk stay
					' invisible until Reload clears the cache. Returns Nothing when the file is
					' missing.
					If Not Me.Exists(True) Then Return Nothing
					Using fs As New FileStream(FullName, FileMode.Open, FileAccess.Read)
						' ReDim takes the upper bound, so Length - 1 sizes the array to Length
						' bytes. An empty file gives ReDim(-1), which is a zero-length array.
						ReDim mbinContents(CInt(fs.Length - 1))
						fs.Read(mbinContents, 0, fs.Length)
					End Using
				End If
				Return mbinContents
			End Get
			Set(ByVal value As Byte())
				mbinContents = value
			End Set
		End Property

		Public Overridable Sub AppendLine(ByVal line As String)
			Dim str As String = Me.Contents
			If str Is Nothing Then str = ""
			' A missing file counts as empty text. vbNewLine appends CR LF, and the result stays
			' in memory until Save.
			str &= line & vbNewLine
			Me.Contents = str
		End Sub

		Public Sub Reload()
			mbinContents = Nothing
		End Sub

		ReadOnly Property Lines() As ArrayList
			Get
				Dim aresult As New ArrayList
				Using sr As New StringReader(Contents)
					Do While True
						Dim str As String = sr.ReadLine
						If str Is Nothing Then Exit Do
						aresult.Add(str)
					Loop
				End Using
				Return aresult
			End Get
		End Property

#End Region 'Contents

#Region "Encryption & Compression"
		'SOS Security
		Sub SOSEncrypt(ByVal key As String)
			' DES needs an 8-byte key, so key must be 8 ASCII characters, and the same bytes serve
			' as the IV. The buffer is replaced by its encrypted form.
			Using encrypt As New DESCryptoServiceProvider
				encrypt.Key = System.Text.Encoding.ASCII.GetBytes(key)
				encrypt.IV = System.Text.Encoding.ASCII.GetBytes(key)
				Using objStream As New MemoryStream
					Using CryStream As New CryptoStream(objStream, encrypt.CreateEncryptor, CryptoStreamMode.Write)
						CryStream.Write(BinaryContents, 0, BinaryContents.Length)
					End Using
					' Taken after the CryptoStream closes, so the final padded block is already in
					' the MemoryStream.
					mbinContents = objStream.ToArray
				End Using
			End Using
		End Sub
		Sub SOSDecrypt(ByVal key As String)
			Dim decrypt As New DESCryptoServiceProvider
			Dim binData As New MemoryStream

			decrypt.Key = System.Text.Encoding.ASCII.GetBytes(key)
			decrypt.IV = System.Text.Encoding.ASCII.GetBytes(key)

			Dim cstream As New System.Security.Cryptography.CryptoStream(binData, decrypt.CreateDecryptor, CryptoStreamMode.Write)

			cstream.Write(BinaryContents, 0, BinaryContents.Length)
			' Reverses SOSEncrypt when given the same key. FlushFinalBlock writes the last block
			' and removes the padding before the buffer is replaced.
			cstream.FlushFinalBlock()
			mbinContents = binData.ToArray

		End Sub
		Public Sub DecryptToFile(ByVal file As File, ByVal key As String)
			' Defaults to UTF-16 (UnicodeEncoding) when turning the decrypted bytes into text.
			Me.DecryptToFile(file, key, New System.Text.UnicodeEncoding)
		End Sub

		Private Sub Compress()
			Using objStream As New MemoryStream
				Using zipStream As New GZipStream(objStream, System.IO.Compression.CompressionMode.Compress)
					zipStream.Write(BinaryContents, 0, BinaryContents.Length)
				End Using
				' Closing the GZipStream before ToArray writes the gzip trailer. The flag is set
				' so that EnsureCompressed won't compress twice.
				BinaryContents = objStream.ToArray
				IsCompressed = True
			End Using
		End Sub
		Public Sub Decompress()
			Dim buffer(4095) As Byte, lread As Integer = 0
			Using oStream As New GZipStream(New MemoryStream(BinaryContents), CompressionMode.Decompress)
				Using mstream As New MemoryStream
					Do
						' Reads 4096-byte chunks until Read returns 0. The flag is not checked
						' here, so the buffer must hold gzip data or GZipStream raises an
						' InvalidDataException.
						lread = oStream.Read(buffer, 0, 4096)
						If lread > 0 Then mstream.Write(buffer, 0, lread)
					Loop While lread > 0
					BinaryContents = mstream.ToArray
				End Using
			End Using
			IsCompressed = False
		End Sub
		Public Sub EnsureDecompressed()
			If Me.IsCompressed Then Me.Decompress()
		End Sub
		Public Sub EnsureCompressed()
			If Not Me.IsCompressed Then Me.Compress()
		End Sub

		Dim mIsCompressed As Boolean
		Public Property IsCompressed() As Boolean
			Get
				Return mIsCompressed
			End Get
			Set(ByVal value As Boolean)
				mIsCompressed = value
			End Set
		End Property

		Public Overrides ReadOnly Property IsEmpty() As Boolean?
			Get
				' Returns Nothing for a missing file. Otherwise the answer is judged on the cached
				' buffer, so unsaved contents count.
				If Not Exists() Then
					Return Nothing
				Else
					Return BinaryContents.Count = 0
				End If
			End Get
		End Property

#End Region 'Encryption & Compression

#Region "Encryption"
		'SOS Security
		Public Sub DecryptToFile(ByVal file As File, ByVal key As String, ByVal encoder As System.Text.Encoding)
			Dim decrypt As New DESCryptoServiceProvider
			Dim binData As New MemoryStream
			With decrypt
				.Key = System.Text.Encoding.ASCII.GetBytes(key)
				.IV = System.Text.Encoding.ASCII.GetBytes(key)

				Using cstream As New System.Security.Cryptography.CryptoStream(binData, decrypt.CreateDecryptor, CryptoStreamMode.Write)
					cstream.Write(BinaryContents, 0, BinaryContents.Length)
				End Using
				' The closed CryptoStream has already flushed its final block, and ToArray still
				' works on the closed MemoryStream. StreamWriter writes the decoded text in UTF-8
				' and replaces any existing file.
				Using swCSVData As New System.IO.StreamWriter(file.FullName, False)
					swCSVData.Write(encoder.GetString(binData.ToArray))
				End Using
			End With
		End Sub

		''' <summary>
		''' Streams inFile through a DES decryptor straight into outFile, which FileMode.Create
		''' creates or truncates. Neither file's cached buffer is used.
		''' </summary>
		Shared Sub DecryptFile(ByVal inFile As File, ByVal outFile As File, ByVal pwd As String)
			Dim decStream As CryptoStream
			Dim encrypt As New DESCryptoServiceProvider

			encrypt.Key = System.Text.Encoding.ASCII.GetBytes(pwd)
			encrypt.IV = System.Text.Encoding.ASCII.GetBytes(pwd)

			Using stream As New FileStream(inFile.FullName, FileMode.Open, FileAccess.Read)

				decStream = New CryptoStream(stream, encrypt.CreateDecryptor(), CryptoStreamMode.Read)

				Using output As New FileStream(outFile.FullName, FileMode.Create)
					decStream.CopyTo(output)
				End Using
			End Using
		End Sub

		Public Sub EncryptToFile(ByVal file As File, ByVal key As String)
			Dim cstream As CryptoStream
			Dim encrypt As New DESCryptoServiceProvider
			' The target is created or truncated. The plaintext comes from BinaryContents, so any
			' unsaved in-memory changes are what get encrypted.
			Dim FilStr_csv As New FileStream(file.FullName, FileMode.Create, FileAccess.Write)
			With encrypt
				.Key = System.Text.Encoding.ASCII.GetBytes(key)
				.IV = System.Text.Encoding.ASCII.GetBytes(key)
				cstream = New CryptoStream(FilStr_csv, encrypt.CreateEncryptor, CryptoStreamMode.Write)
			End With
			cstream.Write(BinaryContents, 0, BinaryContents.Length)
			' Close writes the final padded block and closes the underlying file stream.
			cstream.Close()
		End Sub
#End Region 'Encryption

#Region "Open File"
		Public Function OpenText() As StreamReader
			Return Me.ToFileInfo.OpenText
		End Function

		Public Function CreateText() As StreamWriter
			Return Me.ToFileInfo.CreateText
		End Function
#End Region 'Open File

		Sub Save(ByVal testLength As Boolean)
			' With testLength, the write is skipped whenever the on-disk length equals the buffer
			' length, even if the bytes differ. For example, 100 bytes on disk and 100 different
			' bytes in memory are not saved.
			If Not testLength OrElse Me.Length(True) <> BinaryContents.Length Then
				System.IO.File.WriteAllBytes(FullName, BinaryContents)
			End If
		End Sub
		Sub Save()
			Save(False)
		End Sub

		Public Overloads Sub CopyTo(ByVal dst As FileSystemObject, ByVal overwrite As Boolean, ByVal testLength As Boolean)
			' A folder destination becomes a file of the same name inside that folder.
			If dst.IsFolder Then dst = dst.ToFolder.NewFile(Name)
			Dim copied As Integer
			' With testLength, the copy is skipped when the target exists with an equal length.
			' AfterCopy is raised either way, and the file on disk is copied, not the buffer.
			If testLength AndAlso dst.Exists(False) AndAlso Me.Length(False) = dst.Length(False) Then
				copied = 0
			Else
				copied = 1
			End If
			If copied Then ToFileInfo.CopyTo(dst.FullName, overwrite)
			RaiseAfterCopy(Me, dst)
		End Sub

		Function ToXML() As XmlDocument
			Dim doc As New XmlDocument
			doc.Load(FullName)
			Return doc
		End Function

#Region "Name"

		Public ReadOnly Property NameWithoutExtension() As String
			Get
				Return System.IO.Path.GetFileNameWithoutExtension(FullName)
			End Get
		End Property

#End Region

#End Region

#Region "Extension"
		Property Extension() As String
			Get
				' GetExtension includes the dot, which is stripped here. So a.tar.gz gives gz, and
				' a name without an extension gives an empty string.
				Dim ext As String = System.IO.Path.GetExtension(FullName)
				If ext <> "" Then
					Return ext.Substring(1)
				Else
					Return ""
				End If
			End Get
			Set(ByVal value As String)
				' Rebuilds the path from the parent folder and the bare name, then appends a dot
				' and the new extension. For example, C:\d\a.txt set to csv becomes C:\d\a.csv.
				FullName = Parent.NewFile(NameWithoutExtension).FullName
				FullName &= "." & value
			End Set
		End Property

		Public Function Clone() As File
			' The copy is built from FullName alone, so it has no cached buffer and its
			' IsCompressed is False.
			Return New File(Me)
		End Function
		Public Function Clone(ByVal newExtension As String) As File
			Dim c As File = Clone()
			c.Extension = newExtension
			Return c
		End Function

		Public Property Base64Content() As String
			Get
				Return Convert.ToBase64String(BinaryContents)
			End Get
			Set(ByVal value As String)
				BinaryContents = Global.System.Convert.FromBase64String(value)
			End Set
		End Property

		WriteOnly Property CompressedBase64Content() As String
			Set(ByVal value As String)
				Base64Content = value
				' Gunzips the decoded bytes when IsCompressed is False, as it is for a new File,
				' and leaves them as they are when the flag is True.
				If Not IsCompressed Then Decompress()
			End Set
		End Property

#End Region

	End Class
End Namespace
