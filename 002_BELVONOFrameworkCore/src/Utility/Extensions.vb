Imports System.IO.Compression

Namespace Utility

Public Module ArrayListExtensions

	''' <summary>
	''' Adds e unless addOnlyIfUnique is set and ArrayList.Contains finds an equal element. The
	''' result is the new index, or 0 when skipped, which is also the index of a first element. So
	''' the return value alone does not show whether anything was added.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()> _
	Function Add(ByVal al As ArrayList, ByVal e As Object, ByVal addOnlyIfUnique As Boolean) As Int32
		If addOnlyIfUnique AndAlso al.Contains(e) Then
			Return 0
		Else
			Return al.Add(e)
		End If
	End Function

End Module

Public Module StringExtensions

	''' <summary>
	''' Encrypt and Decrypt both use the ASCII bytes of this constant as the DES key and as the IV.
	''' It must therefore stay exactly eight ASCII characters. Changing it makes text encrypted
	''' earlier impossible to decrypt.
	''' </summary>
	Private Const ENCRYPTSTRING_KEY As String = "CHANGEME"

	''' <summary>
	''' Case-insensitive replace through the VB Replace function with CompareMethod.Text. For
	''' example, "Foo foo".iReplace("FOO", "x") gives "x x".
	''' </summary>
	<System.Runtime.CompilerServices.Extension()> _
	Function iReplace(ByVal s As String, ByVal find As String, ByVal replacement As String) As String
		Return Replace(s, find, replacement, , , CompareMethod.Text)
	End Function

	''' <summary>
	''' Splits on CR LF, LF or CR via StringReader.ReadLine. A trailing line break adds no empty
	''' final entry, so "a\r\nb\n" gives two lines, and an empty string gives an empty list.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()> _
	Function ToLines(ByVal s As String) As ArrayList
		Dim line As String
		Dim result As New ArrayList
		Using sr As New System.IO.StringReader(s)
			While True
				line = sr.ReadLine
				If line Is Nothing Then
					Exit While
				Else
					result.Add(line)
				End If
			End While
		End Using
		Return result
	End Function

	''' <summary>
	''' Matches against each of ss using VB string =, which follows the project's Option Compare
	''' setting and treats Nothing and "" as equal. CiEq is the case-insensitive counterpart.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()> _
	Function IsIn(ByVal s As String, ByVal ParamArray ss As String()) As Boolean
		For Each s2 As String In ss
			If s = s2 Then
				Return True
			End If
		Next s2
		Return False
	End Function

	<System.Runtime.CompilerServices.Extension()> _
	Function IsNumeric(ByVal s As String) As Boolean
		' Qualified with Information so the call reaches the VB runtime function rather than this
		' extension, which would otherwise call itself.
		Return Information.IsNumeric(s)
	End Function

	''' <summary>
	''' Round-trip partner of GunzipToString: encodes the text as UTF-8, gzips it and returns
	''' Base64. An empty string returns "", and GunzipToString maps "" back to "".
	''' </summary>
	<System.Runtime.CompilerServices.Extension()> _
	Function GZipToString(ByVal s As String) As String
		If s.Length = 0 Then
			Return ""
		Else
			Return New System.Text.UTF8Encoding().GetBytes(s).GzipToString()
		End If
	End Function

	''' <summary>
	''' Reverses GzipToString: Base64-decodes s, then decompresses into a buffer sized from the gzip
	''' trailer.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()> _
	Function Gunzip(ByVal s As String) As Byte()
		If s.Length = 0 Then
			Return New Byte() {}
		End If

		Dim buf(3) As Byte
		Dim len As Int32
		Dim ms As New System.IO.MemoryStream(System.Convert.FromBase64String(s))
		Dim sm As New GZipStream(ms, CompressionMode.Decompress)
		' Last 4 bytes hold the length of the uncompressed data
		ms.Position = ms.Length - 4
		ms.Read(buf, 0, 4)
		' The gzip trailer stores the length little-endian, and BitConverter reads in machine byte
		' order, so they agree on little-endian hosts. For example, trailer bytes 05 00 00 00 give
		' len 5.
		len = BitConverter.ToInt32(buf, 0)
		' Rewinds after peeking at the trailer; the GZipStream reads ms from its current position,
		' so without this, decompression would start at the trailer.
		ms.Position = 0
		Dim result(len - 1) As Byte
		Dim total As Int32 = 0
		Dim count As Int32
		' Read may return fewer bytes than requested, so the loop continues until len bytes are
		' filled. A 0 return means the data ended early, and the rest of result stays zeroed.
		Do While total < len
			count = sm.Read(result, total, len - total)
			If count = 0 Then Exit Do
			total += count
		Loop
		sm.Dispose() : ms.Dispose()
		Return result
	End Function

	<System.Runtime.CompilerServices.Extension()> _
	Function GunzipToString(ByVal s As String) As String
		Dim utf8 As New System.Text.UTF8Encoding
		Return utf8.GetString(Gunzip(s))
	End Function

	''' <summary>
	''' The LinkDemand admits only immediate callers signed with the given strong-name public key;
	''' Decrypt carries the same demand.
	''' </summary>
	<System.Runtime.CompilerServices.Extension() _
	, System.Security.Permissions.StrongNameIdentityPermission( _
		System.Security.Permissions.SecurityAction.LinkDemand _
		, publickey:= _
			"00240000048000009400000006020000002400005253413100040000010001" + _
			"00CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D9" + _
			"75352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED" + _
			"7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765" + _
			"A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203" + _
			"FFF6C936A1")> _
	Function Encrypt(ByVal s As String) As String
		Dim cl As New System.Security.Cryptography.DESCryptoServiceProvider
		Dim ba() As Byte = System.Text.Encoding.UTF8.GetBytes(s)
		Dim ms As New System.IO.MemoryStream
		Dim sb As New System.Text.StringBuilder
		cl.Key = System.Text.Encoding.ASCII.GetBytes(ENCRYPTSTRING_KEY)
		cl.IV = System.Text.Encoding.ASCII.GetBytes(ENCRYPTSTRING_KEY)
		Dim sm As New System.Security.Cryptography.CryptoStream( _
			ms, cl.CreateEncryptor, System.Security.Cryptography.CryptoStreamMode.Write)
		sm.Write(ba, 0, ba.Length)
		' FlushFinalBlock writes the padded last block. Output is always a multiple of 8 bytes, so
		' 3 input bytes give 8 bytes, which become 16 hex digits below.
		sm.FlushFinalBlock()
		For Each b As Byte In ms.ToArray
			sb.AppendFormat("{0:X2}", b)
		Next b
		Return sb.ToString
	End Function

	<System.Runtime.CompilerServices.Extension() _
	, System.Security.Permissions.StrongNameIdentityPermission( _
		System.Security.Permissions.SecurityAction.LinkDemand _
		, publickey:= _
			"00240000048000009400000006020000002400005253413100040000010001" + _
			"00CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D9" + _
			"75352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED" + _
			"7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765" + _
			"A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203" + _
			"FFF6C936A1")> _
	Function Decrypt(ByVal s As String) As String
		Dim b As Int32
		Dim i As Integer
		Dim cl As New System.Security.Cryptography.DESCryptoServiceProvider
		' Expects an even-length hex string as produced by Encrypt; each pair of characters
		' becomes one byte.
		Dim ba(s.Length / 2 - 1) As Byte
		For i = 0 To s.Length / 2 - 1
			b = Convert.ToInt32(s.Substring(i * 2, 2), 16)
			ba(i) = CType(b, Byte)
		Next i
		Dim ms As New System.IO.MemoryStream
		Dim sb As New System.Text.StringBuilder
		cl.Key = System.Text.Encoding.ASCII.GetBytes(ENCRYPTSTRING_KEY)
		cl.IV = System.Text.Encoding.ASCII.GetBytes(ENCRYPTSTRING_KEY)
		Dim sm As New System.Security.Cryptography.CryptoStream( _
			ms, cl.CreateDecryptor, System.Security.Cryptography.CryptoStreamMode.Write)
		sm.Write(ba, 0, ba.Length)
		' If the key or the text differs from what Encrypt produced, padding checks here typically
		' throw a CryptographicException.
		sm.FlushFinalBlock()
		sb.Append(System.Text.Encoding.UTF8.GetString(ms.ToArray))
		Return sb.ToString
	End Function

	''' <summary>
	''' Brackets the name only when it contains a space, so "Order Details" becomes "[Order
	''' Details]" while "Orders" is returned unchanged.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()> _
	Function SqlIdentifier(ByVal s As String) As String
		If s.Contains(" ") Then
			Return "[" & s & "]"
		Else
			Return s
		End If
	End Function

	''' <summary>
	''' True if s equals any argument under a current-culture, case-insensitive comparison. s must
	''' not be Nothing, since Equals is called on it.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()> _
	Function CiEq(ByVal s As String, ByVal ParamArray ss() As String) As Boolean
		For Each s2 As String In ss
			If s.Equals(s2, StringComparison.CurrentCultureIgnoreCase) Then Return True
		Next s2
		Return False
	End Function

End Module

Public Module ByteArrayExtensions

	<System.Runtime.CompilerServices.Extension()> _
	Function GzipToString(ByVal bs() As Byte) As String
		Dim ms As New System.IO.MemoryStream
		Dim sm As New GZipStream(ms, CompressionMode.Compress)
		sm.Write(bs, 0, bs.Length)
		' Closing the GZipStream flushes the data and writes the trailer holding the uncompressed
		' length, which Gunzip reads. ToArray must follow it and still works on a closed
		' MemoryStream. bs is ByVal, so reassigning it leaves the caller's array untouched.
		sm.Close() : bs = ms.ToArray() : ms.Close()
		sm.Dispose() : ms.Dispose()
		Return Convert.ToBase64String(bs)
	End Function

	''' <summary>
	''' Compares each value numerically with the byte at the same index, so {1, 2, 3}.StartsWith(1,
	''' 2) is True. An empty pattern gives True; a pattern longer than bs throws
	''' IndexOutOfRangeException.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()> _
	Function StartsWith(ByVal bs() As Byte, ByVal ParamArray bytes() As Int32) As Boolean
		For ix As Int32 = 0 To bytes.Length - 1
			If bs(ix) <> bytes(ix) Then Return False
		Next ix
		Return True
	End Function

End Module

Public Module CharArrayExtensions

	''' <summary>
	''' ReDim Preserve allocates a larger array, and original is ByRef so the caller's variable
	''' receives it. For example, {"a"c, "b"c}.Add("c"c) sets ix to 2, resizes to three elements and
	''' copies "c" into index 2.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()> _
	Sub Add(ByRef original() As Char, ByVal ParamArray cs() As Char)
		Dim ix = original.Length
		ReDim Preserve original(ix + cs.Length - 1)
		Array.Copy(cs, 0, original, ix, cs.Length)
	End Sub

End Module

End Namespace
