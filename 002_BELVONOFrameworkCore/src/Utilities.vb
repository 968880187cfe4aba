Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Security.Permissions

Imports C1.C1Zip
Imports System.Reflection
Imports System.Management
Imports System.Xml

''' <summary>
''' Shared helpers for DES encryption of files, bytes and strings, embedded resource lookup,
''' culture-fixed decimal text, CD drive discovery and C1Zip compression. The private constructor
''' stops instances.
''' </summary>
Public NotInheritable Class Utilities

    ''' <summary>
    ''' Its ASCII bytes serve as both the DES key and the IV in Decrypt(bytes), EncryptString and
    ''' DecryptString. Changing it makes every value those methods produced earlier undecryptable.
    ''' DES needs an 8-byte key and IV, so it must stay 8 ASCII characters.
    ''' </summary>
    Private Const ENCRYPTSTRING_KEY As String = "CHANGEME"

    Public Shared ReadOnly Property ErrorMessage() As String
        Get
            ' Rebuilt on every read, with the three sentences separated by Environment.NewLine.
            ErrorMessage = "An error has occurred in your application." & _
                            System.Environment.NewLine & _
                            "We apologize for the inconvenience." & _
                            System.Environment.NewLine & _
                            "If the problem continues please contact technical support."
        End Get
    End Property

#Region "Encrypt/Decrypt Files"

    ' Encrypt a file.
    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Public Shared Sub Encrypt( _
        ByVal strFilePath As String, _
        ByVal strNewExt As String, _
        ByVal strKey As String, _
        ByVal strInitVector As String _
    )

        ' This is checked before anything is read, so a missing source fails before any output
        ' file is created.
        If Not File.Exists(strFilePath) Then
            Throw New FileNotFoundException("The file to encrypt does not exist.")
        End If

        ' The output path is the input with its extension swapped, so a matching ending would
        ' write over the source. The check is case-insensitive: "data.ENC" with ".enc" throws.
        If strFilePath.ToLower.EndsWith(strNewExt.ToLower) Then
            Throw New Exception("The file to encrypt can not have the same filename as the destination file.")
        End If

        Dim fstmInput As New FileStream(strFilePath, FileMode.Open, FileAccess.Read)
        ' Sized to the whole file. An empty file gives upper bound -1, which is a zero-length
        ' array.
        Dim bytRead(Convert.ToInt32(fstmInput.Length - 1)) As Byte
        fstmInput.Read(bytRead, 0, Convert.ToInt32(fstmInput.Length))
        fstmInput.Close()

        ' The output sits beside the input with only the extension replaced. For example,
        ' "c:\d\a.txt" with ".enc" becomes "c:\d\a.enc", overwritten if present.
        EncryptBytesToFile(bytRead, Path.ChangeExtension(strFilePath, strNewExt), strKey, strInitVector)

    End Sub

    ' Encrypt a file.
    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Public Shared Sub Encrypt( _
        ByVal msInput As MemoryStream, _
        ByVal strPathNewFile As String, _
        ByVal strKey As String, _
        ByVal strInitVector As String _
    )

        ' ToArray copies the whole stream content whatever its Position, so the caller need not
        ' rewind it.
        EncryptBytesToFile(msInput.ToArray, strPathNewFile, strKey, strInitVector)

    End Sub

    ' Encrypt bytes to a file.
    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Public Shared Sub EncryptBytesToFile( _
        ByVal arInput() As Byte, _
        ByVal strPathFileNew As String, _
        ByVal strKey As String, _
        ByVal strInitVector As String _
    )

        ' DES defaults to CBC with PKCS7 padding, so output is the input length rounded up to the
        ' next multiple of 8, always adding at least one byte. For example, 10 bytes become 16,
        ' and 16 bytes become 24.
        Dim dcspEncrypt As New DESCryptoServiceProvider()
        Dim fsEncrypted As New FileStream(strPathFileNew, FileMode.Create, FileAccess.Write)

        With dcspEncrypt
            ' The key and IV strings must each be exactly 8 ASCII characters, or the setters throw
            ' CryptographicException.
            .Key = System.Text.Encoding.ASCII.GetBytes(strKey)
            .IV = System.Text.Encoding.ASCII.GetBytes(strInitVector)
        End With

        Dim csEncrypt As New CryptoStream(fsEncrypted, dcspEncrypt.CreateEncryptor, CryptoStreamMode.Write)
        csEncrypt.Write(arInput, 0, arInput.Length)
        ' Closing the CryptoStream writes the final padded block and also closes fsEncrypted.
        ' Without it, the file would lack its last block and would not decrypt.
        csEncrypt.Close()

    End Sub

    ' Decrypt a file.
    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Public Shared Function Decrypt( _
        ByVal strFilePath As String, _
        ByVal strKey As String, _
        ByVal strInitVector As String _
    ) As String

        ' This is thrown before the Try, so a missing file is the one failure that reaches the
        ' caller as an exception.
        If Not File.Exists(strFilePath) Then
            Throw New FileNotFoundException("The file to decrypt does not exist.")
        End If

        Dim dcsp As New DESCryptoServiceProvider
        Dim fsEncrypted As FileStream = Nothing

        ' Every exception inside, including a wrong key or corrupt data, is caught and not
        ' rethrown, so the function then returns Nothing. Callers must test for Nothing.
        Try

            fsEncrypted = New FileStream(strFilePath, FileMode.Open, FileAccess.Read)

            With dcsp
                .Key = System.Text.Encoding.ASCII.GetBytes(strKey)
                .IV = System.Text.Encoding.ASCII.GetBytes(strInitVector)
            End With

            Dim csDecrypt As New CryptoStream(fsEncrypted, dcsp.CreateDecryptor, CryptoStreamMode.Read)
            ' The decrypted bytes are read as UTF-16. The source file must therefore have held
            ' UTF-16 text when Encrypt or EncryptBytesToFile encrypted it with the same key and
            ' IV.
            Dim srDecrypt As New StreamReader(csDecrypt, New UnicodeEncoding)

            Dim strDecrypted As String = srDecrypt.ReadToEnd()

            srDecrypt.Close()
            csDecrypt.Close()
            fsEncrypted.Close()

            Decrypt = strDecrypted

        Catch ex As CryptographicException

        Catch ex As Exception

        Finally
            ' Runs on both paths, so the file handle is released even when decryption fails
            ' midway. A second Close after success is harmless.
            If fsEncrypted IsNot Nothing Then fsEncrypted.Close()
        End Try

    End Function

    ' Decrypt bytes.
    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Public Shared Function Decrypt(ByVal arrBytes() As Byte) As String

        ' Uses the constant key and IV and decodes as UTF-16, unlike DecryptString's UTF-8. Its
        ' input must therefore be UTF-16 text encrypted with the constant.
        Dim dcspDecrypt As New DESCryptoServiceProvider
        Dim msMemoryStream As New MemoryStream

        dcspDecrypt.Key = System.Text.Encoding.ASCII.GetBytes(ENCRYPTSTRING_KEY)
        dcspDecrypt.IV = System.Text.Encoding.ASCII.GetBytes(ENCRYPTSTRING_KEY)

        Dim csStream As CryptoStream = New CryptoStream(msMemoryStream, dcspDecrypt.CreateDecryptor(), CryptoStreamMode.Write)
        csStream.Write(arrBytes, 0, arrBytes.Length)
        ' FlushFinalBlock decrypts the last block and strips padding. Reading the stream before it
        ' would lose the tail. Bad padding throws CryptographicException here, uncaught.
        csStream.FlushFinalBlock()

        Return Encoding.Unicode.GetString(msMemoryStream.ToArray)

    End Function

#End Region

#Region "Resource"
    ' Read resource file from this assembly
    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Public Shared Function ReadResource(ByVal strResourceName As String) As StreamReader

        Dim streamData As Stream = Nothing
        Dim objAssembly As Assembly

        ' Resources are searched in the assembly whose code called ReadResource.
        objAssembly = Reflection.Assembly.GetCallingAssembly
        For Each strSource As String In objAssembly.GetManifestResourceNames()

            Dim astrParts As String() = strSource.Split(New Char() {"."c})
            ' Only the last two dot-separated parts are compared, ignoring case and outer spaces.
            ' For example, manifest "App.Res.Logo.PNG" matches "logo.png". If two folders hold the
            ' same file name, the first listed wins.
            If (astrParts(astrParts.Length() - 2) + "." + astrParts(astrParts.Length() - 1)).ToLower().Trim() = strResourceName.ToLower().Trim() Then
                streamData = objAssembly.GetManifestResourceStream(strSource)
                Exit For
            End If

        Next

        If streamData Is Nothing Then
            Return Nothing
        Else
            ' The caller owns the returned reader and should close it. Nothing means no name
            ' matched.
            Return New StreamReader(streamData)
        End If

    End Function
#End Region

#Region "Resource to File"
    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Public Shared Function ResourceToStream(ByVal strResourceName As String, ByVal strDLLPath As String, Optional ByVal strBaseName As String = "theme") As System.IO.Stream
        Dim streamData As System.IO.Stream = Nothing
        ' Loads the DLL at the given path so its manifest resources can be searched the same way
        ' as ReadResource does.
        Dim objAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFile(strDLLPath)
        For Each strSource As String In objAssembly.GetManifestResourceNames()
            Dim astrParts As String() = strSource.Split(New Char() {"."c})
            If (astrParts(astrParts.Length() - 2) + "." + astrParts(astrParts.Length() - 1)).ToLower().Trim() = strResourceName.ToLower().Trim() Then
                streamData = objAssembly.GetManifestResourceStream(strSource)
                Exit For
            End If
        Next

        ' Fallback for resources not embedded as files. It looks up strBaseName's .resources
        ' (default "theme") by case-insensitive key and expects a Byte array value.
        If streamData Is Nothing Then
            Try
                Dim objResourceManager As System.Resources.ResourceManager = New System.Resources.ResourceManager(strBaseName, objAssembly)
                objResourceManager.IgnoreCase = True
                Dim bytData() As Byte
                bytData = CType(objResourceManager.GetObject(strResourceName), Byte())
                streamData = New MemoryStream(bytData)
            Catch
                ' Ends here on a missing .resources, a non-byte value (InvalidCastException), or a
                ' missing key. A missing key gives Nothing, which makes New MemoryStream throw
                ' ArgumentNullException.
                streamData = Nothing
            End Try
        End If
        objAssembly = Nothing

        If Not streamData Is Nothing Then
            Return streamData
        Else
            Return Nothing
        End If
    End Function
#End Region


#Region "Stringify"

    ' Encrypts a string
    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Public Shared Function EncryptString(ByVal strToEncrypt As String) As String

        ' UTF-8 bytes are DES-encrypted with the constant, then written as hex. For example, "abc"
        ' is 3 bytes, padded to 8, giving 16 hex characters. An empty string still yields 16, so
        ' output length is always a multiple of 16.
        Dim dcspEncrypt As New DESCryptoServiceProvider
        Dim arrSource() As Byte = Encoding.UTF8.GetBytes(strToEncrypt)
        Dim msMemoryStream As New MemoryStream
        Dim sb As New StringBuilder

        dcspEncrypt.Key = System.Text.Encoding.ASCII.GetBytes(ENCRYPTSTRING_KEY)
        dcspEncrypt.IV = System.Text.Encoding.ASCII.GetBytes(ENCRYPTSTRING_KEY)

        Dim csStream As CryptoStream = New CryptoStream(msMemoryStream, dcspEncrypt.CreateEncryptor(), CryptoStreamMode.Write)
        csStream.Write(arrSource, 0, arrSource.Length)
        csStream.FlushFinalBlock()

        For Each b As Byte In msMemoryStream.ToArray()
            ' X2 writes two uppercase digits per byte, zero-padded, so 10 becomes "0A".
            ' DecryptString depends on these fixed two-character pairs.
            sb.AppendFormat("{0:X2}", b)
        Next

        Return sb.ToString()

    End Function

    ' Decrypts a string
    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
    Public Shared Function DecryptString(ByVal strToDecrypt As String) As String

        Dim dcspDecrypt As New DESCryptoServiceProvider
        Dim intIndex As Integer
        ' Half the string length: 16 characters give upper bound 7, which is 8 bytes.
        Dim arr(CInt(strToDecrypt.Length / 2 - 1)) As Byte
        Dim intTemp As Integer
        Dim msMemoryStream As New MemoryStream

        For intIndex = 0 To CInt(strToDecrypt.Length / 2 - 1)
            ' Base-16 parsing accepts either letter case. A non-hex pair throws FormatException.
            intTemp = Convert.ToInt32(strToDecrypt.Substring(intIndex * 2, 2), 16)
            arr(intIndex) = CByte(intTemp)
        Next

        dcspDecrypt.Key = System.Text.Encoding.ASCII.GetBytes(ENCRYPTSTRING_KEY)
        dcspDecrypt.IV = System.Text.Encoding.ASCII.GetBytes(ENCRYPTSTRING_KEY)

        Dim csStream As CryptoStream = New CryptoStream(msMemoryStream, dcspDecrypt.CreateDecryptor(), CryptoStreamMode.Write)
        csStream.Write(arr, 0, arr.Length)
        ' A wrong key or altered ciphertext fails the padding check here with
        ' CryptographicException, which DecryptedPassword relies on.
        csStream.FlushFinalBlock()

        Return Encoding.UTF8.GetString(msMemoryStream.ToArray())


    End Function

    Public Shared Function GetDecimalFromString(ByVal strNumber As String) As Decimal
        ' The separator is fixed to ".", so parsing ignores the thread culture: "3.5" gives 3.5
        ' everywhere. The default Number style also accepts a sign and "," groups, so "1,234.50"
        ' gives 1234.50.
        Dim objFormat As New System.Globalization.NumberFormatInfo
        objFormat.NumberDecimalSeparator = "."
        Return Decimal.Parse(strNumber, objFormat)
    End Function

    Public Shared Function GetStringFromDecimal(ByVal decNumber As Decimal) As String
        Dim objFormat As New System.Globalization.NumberFormatInfo
        objFormat.NumberDecimalSeparator = "."
        ' Math.Round uses banker's rounding, so 2.345 becomes "2.34" and 2.355 becomes "2.36". F2
        ' writes no group separator: 1234.5 becomes "1234.50".
        Return Math.Round(decNumber, 2).ToString("F2", objFormat)
    End Function

#End Region
   ''' <summary>
   ''' Hex that fails to decrypt is returned unchanged, so stored plain text that happens to be hex
   ''' passes through. Only CryptographicException is caught; non-hex input still throws
   ''' FormatException from DecryptString.
   ''' </summary>
   Public Shared Function DecryptedPassword(ByVal textPassword As String) As String
        Try

            Return Utilities.DecryptString(textPassword)
        Catch ex As System.Security.Cryptography.CryptographicException
            Return textPassword
        End Try
   End Function

   Public Shared Function FindCDDrive() As Collection
        Dim colNewDrive As New Collection

        Try
            ' Find all CD Drive. 
            Dim arrDrives As String()
            Dim strName As String
            ' Returns drive roots with a trailing backslash, such as "C:\".
            arrDrives = Directory.GetLogicalDrives()


            Dim intIndex As Integer
            For intIndex = 0 To arrDrives.Length - 1
                strName = arrDrives(intIndex)
                ' "D:\" becomes "D:", the form used as the Win32_LogicalDisk key.
                While strName.EndsWith("\")
                    strName = strName.Substring(0, strName.Length - 1)
                End While
                Dim objMo As New ManagementObject("Win32_logicaldisk='" & strName & "'")
                ' Loads the WMI properties. If this throws, the whole scan stops at this drive.
                objMo.Get()
                Dim intDriveType As Integer = Convert.ToInt32(objMo.Properties("DriveType").Value)
                ' The WMI DriveType values and System.IO.DriveType share the same numbering, so
                ' the enum member can be compared directly.
                If intDriveType = DriveType.CDRom Then
                    ' A 1-based VB Collection of names without backslash, such as "D:".
                    colNewDrive.Add(strName)
                End If
            Next

            Return colNewDrive
        Catch ex As Exception
            ' Any failure returns only the CD drives found before it; later drives are skipped.
            Return colNewDrive
        End Try

    End Function

    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
   Public Shared Function Zip(ByVal arrBytes() As Byte) As Byte()
        ' BinaryWriter.Write(Byte()) writes the raw bytes with no length prefix, so UnZip simply
        ' reads to the end.
        Dim msCompressed As New MemoryStream()
        Dim objZipWriter As New C1ZStreamWriter(msCompressed)
        Dim objBinaryWriter As New BinaryWriter(objZipWriter)

        objBinaryWriter.Write(arrBytes)
        ' Closing the BinaryWriter closes the zip writer, which flushes the compressed tail.
        ' ToArray still works on the closed MemoryStream.
        objBinaryWriter.Close()

        Return msCompressed.ToArray

    End Function

    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
   Public Shared Function UnZip(ByVal arrZipped() As Byte) As Byte()
        Try

            Dim msCompressed As New System.IO.MemoryStream(arrZipped)
            Dim objZipReader As New C1.C1Zip.C1ZStreamReader(msCompressed)
            Dim objBinaryReader As New BinaryReader(objZipReader)
            Dim intCount As Integer
            Dim msUnzipped As New System.IO.MemoryStream
            ' Upper bound 32768 makes a 32769-byte chunk buffer; the size only sets the step.
            Dim pBytes(32768) As Byte

            While (True)
                intCount = objBinaryReader.Read(pBytes, 0, pBytes.Length)
                ' Read returns 0 only at the end of the decompressed data.
                If (0 = intCount) Then
                    Exit While
                End If
                msUnzipped.Write(pBytes, 0, intCount)
            End While

            Return msUnzipped.ToArray
        Catch ex As Exception
            ' Assuming that the caller should still see the file
            Return arrZipped
        End Try
    End Function

    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
   Public Shared Function Zip(ByVal dsZip As DataSet) As Byte()
        Dim msCompressed As New System.IO.MemoryStream()
        Dim objZipWriter As New C1ZStreamWriter(msCompressed)
        Dim objTextWriter As New XmlTextWriter(objZipWriter, System.Text.Encoding.UTF8)

        ' The schema is embedded so UnZipToDataset can rebuild tables and column types without a
        ' separate schema.
        dsZip.WriteXml(objTextWriter, XmlWriteMode.WriteSchema)
        ' Closing the writer also closes the zip stream, completing the compressed data before
        ' ToArray.
        objTextWriter.Close()

        Return msCompressed.ToArray

    End Function

    <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")> _
   Public Shared Function UnZipToDataset(ByVal arrZipped() As Byte) As DataSet
        Dim msCompressed As New System.IO.MemoryStream(arrZipped)
        Dim objZipReader As New C1ZStreamReader(msCompressed)
        Dim objTextReader As New StreamReader(objZipReader)
        Dim dsUnzipped As New DataSet

        ' Expects Zip(DataSet) output with its inline schema. Unlike UnZip, bad input throws here.
        dsUnzipped.ReadXml(objTextReader, XmlReadMode.ReadSchema)
        Return dsUnzipped

    End Function


    ''' <summary>
    ''' All members are Shared, so no instances are needed.
    ''' </summary>
    Private Sub New()
    End Sub

End Class
