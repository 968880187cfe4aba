#Region " Imports "
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports System.Text
Imports System.Windows.Forms
#End Region

Namespace Utility

#Region " Util Class "
    ''' <summary>General purpose helper methods</summary>
    Public NotInheritable Class Util

#Region " Constants "
        ''' <summary>The default key used for encrypting/decrypting strings</summary>
        Public Const ENCRYPTSTRING_KEY As String = "CHANGEME"
#End Region

#Region "Encrypt Routine"

        ''' <summary>
        ''' Encrypts the file and writes the result to a file with the new extension.
        ''' </summary>
        ''' <param name="strFilePath">Absolute path to the location of the file to be encrypted.</param>
        ''' <param name="strNewExt">The extension of the encrypted file.</param>
        ''' <param name="strKey">The key to be used to encrypt the file.</param>
        ''' <param name="strInitVector">The Initialization Vector to be used to encrypt the file.</param>
        ''' <exception cref="System.IO.FileNotFoundException">Thrown if the file does not exist</exception>
        <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")>
        Public Shared Sub Encrypt(ByVal strFilePath As String, ByVal strNewExt As String, ByVal strKey As String, ByVal strInitVector As String)
            Dim arrBytes() As Byte
            Dim fsInput As System.IO.FileStream

            If Not System.IO.File.Exists(strFilePath) Then
                Throw New System.IO.FileNotFoundException("The file to encrypt does not exist.")
            End If

            If strFilePath.ToLower.EndsWith(strNewExt.ToLower) Then
                Throw New Exception("The file to encrypt can not have the same filename as the destination file.")
            End If

            ' Read the whole file into an array of bytes
            fsInput = New System.IO.FileStream(strFilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            ReDim arrBytes(Convert.ToInt32(fsInput.Length - 1))
            fsInput.Read(arrBytes, 0, Convert.ToInt32(fsInput.Length))
            fsInput.Close()

            EncryptBytesToFile(arrBytes, System.IO.Path.ChangeExtension(strFilePath, strNewExt), strKey, strInitVector)
        End Sub

        ''' <summary>
        ''' Encrypts the contents of the memory stream and writes the result to a new file.
        ''' </summary>
        <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")>
        Public Shared Sub Encrypt(ByVal msInput As System.IO.MemoryStream, ByVal strPathNewFile As String, ByVal strKey As String, ByVal strInitVector As String)
            EncryptBytesToFile(msInput.ToArray(), strPathNewFile, strKey, strInitVector)
        End Sub

        ''' <summary>
        ''' Encrypts the array of bytes and writes the result to a new file.
        ''' </summary>
        <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")>
        Public Shared Sub EncryptBytesToFile(ByVal arInput() As Byte, ByVal strPathFileNew As String, ByVal strKey As String, ByVal strInitVector As String)
            Dim fsOutput As System.IO.FileStream
            Dim csEncrypt As CryptoStream

            ' Create DES Service Provider
            Dim descsp As New DESCryptoServiceProvider

            fsOutput = New System.IO.FileStream(strPathFileNew, System.IO.FileMode.Create, System.IO.FileAccess.Write)

            ' Set the Key and Initialization Vector for DES encryption
            With descsp
                .Key = Encoding.ASCII.GetBytes(strKey)
                .IV = Encoding.ASCII.GetBytes(strInitVector)
                csEncrypt = New CryptoStream(fsOutput, .CreateEncryptor(), CryptoStreamMode.Write)
            End With

            csEncrypt.Write(arInput, 0, arInput.Length)
            csEncrypt.Close()
        End Sub

#End Region

#Region "Decrypt Routine"

        ''' <summary>
        ''' Decrypts the file using the given key and initialization vector.
        ''' </summary>
        ''' <param name="strFilePath">Absolute path to the location of the file to be decrypted.</param>
        ''' <param name="strKey">The key to be used to decrypt the file. If a word is used as key,
        ''' it can be converted to the correct format (as used by this method) using the encoding ASCII class</param> 
        ''' <param name="strInitVector">The Initialization Vector to be used to decrypt the file. If a word is used as key,
        ''' it can be converted to the correct format (as used by this method) using the encoding ASCII class</param>
        ''' <exception cref="System.IO.FileNotFoundException">Thrown if the file does not exist</exception>
        <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")>
        Public Shared Function Decrypt(ByVal strFilePath As String, ByVal strKey As String, ByVal strInitVector As String) As String
            If Not System.IO.File.Exists(strFilePath) Then
                Throw New System.IO.FileNotFoundException("The file to decrypt does not exist.")
            End If

            ' Create DES Service Provider
            Dim descsp As New DESCryptoServiceProvider

            ' Create the File Stream to read the encrypted file
            Dim fsInput As System.IO.FileStream = Nothing
            Dim csDecrypt As CryptoStream

            Try
                fsInput = New System.IO.FileStream(strFilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read)

                ' Set the Key and Initialization Vector for DES decryption
                With descsp
                    .Key = Encoding.ASCII.GetBytes(strKey)
                    .IV = Encoding.ASCII.GetBytes(strInitVector)
                End With
                csDecrypt = New CryptoStream(fsInput, descsp.CreateDecryptor(), CryptoStreamMode.Read)

                Return New System.IO.StreamReader(csDecrypt, New UnicodeEncoding).ReadToEnd()

            Catch cre As CryptographicException
            Catch ex As Exception
            Finally
                If fsInput IsNot Nothing Then fsInput.Close()
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Decrypts an array of bytes using the default key
        ''' </summary>
        <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")>
        Public Shared Function Decrypt(ByVal arrBytes() As Byte) As String
            ' Create a CryptoStream using the memory stream and the 
            ' default key and initialization vector (IV).
            Dim cs As CryptoStream

            ' Declare a new Crypto Service Provider
            Dim descsp As New DESCryptoServiceProvider

            Dim fsDecrypt As New System.IO.MemoryStream

            With descsp
                .Key = Encoding.ASCII.GetBytes(ENCRYPTSTRING_KEY)
                .IV = Encoding.ASCII.GetBytes(ENCRYPTSTRING_KEY)
                cs = New CryptoStream(fsDecrypt, .CreateDecryptor, CryptoStreamMode.Write)
            End With

            ' Decrypt the array of bytes
            cs.Write(arrBytes, 0, arrBytes.Length)
            cs.FlushFinalBlock()
            Return Encoding.Unicode.GetString(fsDecrypt.ToArray)
        End Function

#End Region

#Region "ReadResource"
        ''' <summary>
        ''' Reads the specified resource from the assembly, and places it in a stream,
        ''' which is then returned.
        ''' </summary>
        ''' <param name="strResourceName">Name of the resource embedded in the assembly</param>
        ''' <returns>The contents of the resource, in a stream</returns>
        <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")>
        Public Shared Function ReadResource(ByVal strResourceName As String) As System.IO.StreamReader
            Dim sm As System.IO.StreamReader = Nothing
            Dim stream As System.IO.Stream = Nothing

            'Get the calling assembly
            Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetCallingAssembly

            Dim names() As String = asm.GetManifestResourceNames

            'Get the name
            Dim name As String
            For Each name In names

                Dim nameEx() As String = name.Split("."c)

                If (nameEx(nameEx.Length - 2) & "." & nameEx(nameEx.Length - 1)).ToLower.Trim = strResourceName.ToLower.Trim Then
                    'Get the resource from the assembly
                    stream = asm.GetManifestResourceStream(name)
                    Exit For
                End If

            Next

            'If we still have a stream being returned
            If stream Is Nothing Then
                Return Nothing
            Else
                sm = New System.IO.StreamReader(stream)
            End If

            Return sm
        End Function
#End Region

#Region "ResourceToStream"
        ''' <summary>
        ''' Extracts an Embedded Resource file embedded in the dll file
        ''' </summary>
        ''' <param name="strResourceName">The name of the Embedded Resource file to be extracted</param>
        ''' <returns>A stream of data representing the Embedded Resource</returns>
        <StrongNameIdentityPermission(SecurityAction.LinkDemand, PublicKey:="0024000004800000940000000602000000240000525341310004000001000100CD8539705049DC55D3BDEF5087D28CCE7D1CAED38B81B6BBE54704A392D975352D644EDC9F683060129BC60BB4323BBDA9227437BE4808F7FCEFB880ED7E265793D1BE9EAF72FCF0CDFE9231A2810E63457C6597976DA643FA275765A67606BF461220738E0F92345183A50164D18D71B79B93B470B19300D74203FFF6C936A1")>
        Public Shared Function ResourceToStream(ByVal strResourceName As String, ByVal strDLLPath As String, Optional ByVal strBaseName As String = "theme") As System.IO.Stream
            Dim stream As System.IO.Stream = Nothing

            'Load the assembly
            Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(strDLLPath)
            Dim names() As String = asm.GetManifestResourceNames
            'Get the name
            For Each name As String In names
                Dim nameEx() As String = name.Split("."c)
                If (nameEx(nameEx.Length - 2) & "." & nameEx(nameEx.Length - 1)).ToLower.Trim = strResourceName.ToLower.Trim Then
                    'Get the resource from the assembly
                    stream = asm.GetManifestResourceStream(name)
                    Exit For
                End If
            Next

            If stream Is Nothing Then
                Try
                    ' Load the resource from the ResX of the assembly
                    Dim resourceManager As New System.Resources.ResourceManager(strBaseName, asm)
                    resourceManager.IgnoreCase = True

                    Dim buffer As Byte() = DirectCast(resourceManager.GetObject(strResourceName), Byte())
                    stream = New System.IO.MemoryStream(buffer)
                Catch
                    stream = Nothing
                End Try
            End If
            asm = Nothing

            If stream Is Nothing Then
                Return Nothing
            Else
                Return stream
            End If
        End Function

#End Region

#Region "GetDecimal From String"

        Public Shared Function GetDecimalFromString(ByVal strNumber As String) As Decimal
            ' The number is always passed with a period (.) as the
            ' decimal separator, whatever the current culture.
            Dim nfi As New System.Globalization.NumberFormatInfo
            nfi.NumberDecimalSeparator = "."
            Return Decimal.Parse(strNumber, nfi)
        End Function
#End Region

#Region "Get String From Decimal"
        Public Shared Function GetStringFromDecimal(ByVal decNumber As Decimal) As String
            ' The number is always written with a period (.) as the
            ' decimal separator, whatever the current culture.
            Dim nfi As New System.Globalization.NumberFormatInfo
            nfi.NumberDecimalSeparator = "."
            Return Math.Round(decNumber, 2).ToString("F2", nfi)
        End Function
#End Region

#Region "Decrypt Password"

        ''' <summary>
        ''' Decrypts the password.
        ''' </summary>
        ''' <param name="textPassword">The password to decrypt.</param>
        ''' <returns>The decrypted password. If the password is not in an encrypted format,
        ''' returns the password as it was passed.</returns>
        Public Shared Function DecryptedPassword(ByVal textPassword As String) As String
            Try
                Return textPassword.Decrypt()
            Catch cre As CryptographicException
                'Incorrect format for the password 
                Return textPassword
            End Try
        End Function
#End Region

        Private Sub New()

        End Sub

#Region "GetResourceContents"

        Public Shared Function GetResourceContents(ByVal strName As String, Optional ByVal strDecompress As String = "", Optional ByVal blnThrowExIfNotfound As Boolean = True) As String
            Dim assembly As System.Reflection.Assembly
            Dim objStreamReader As System.IO.StreamReader
            Dim objInputStream As System.IO.Stream
            Dim strResourceContents As String = ""
            Dim strAssemblyName As String

            assembly = System.Reflection.Assembly.GetExecutingAssembly()
            strAssemblyName = assembly.GetName().Name

            strDecompress = strDecompress.ToLower.Trim
            If strDecompress.Length > 0 Then
                If strDecompress <> "gz" Then Throw New Exception("Unsupported compression type: " & strDecompress)
            Else
                ' No compression defined... but if it looks like gzip, assume gzip
                If strName.ToLower.EndsWith(".gz") Then strDecompress = "gz"
            End If

            objInputStream = assembly.GetManifestResourceStream(strName)
            If objInputStream Is Nothing Then
                ' Prefix the name with the assembly name
                strName = strAssemblyName & "." & strName
                objInputStream = assembly.GetManifestResourceStream(strName)
            End If

            If Not objInputStream Is Nothing Then
                If strDecompress = "gz" Then
                    objStreamReader = New System.IO.StreamReader(New System.IO.Compression.GZipStream(objInputStream, System.IO.Compression.CompressionMode.Decompress), Encoding.GetEncoding("iso-8859-15"))
                Else
                    objStreamReader = New System.IO.StreamReader(objInputStream, Encoding.GetEncoding("iso-8859-15"))
                End If
                strResourceContents = objStreamReader.ReadToEnd()
                objStreamReader.Close()
                Return strResourceContents
            Else
                If blnThrowExIfNotfound Then
                    Throw New Exception("Resource not found (" & strName & "). Ensure it is in the project and its build action is set to ""Embedded Resource""")
                Else
                    Return Nothing
                End If
            End If

        End Function

        Public Shared Function GetFileFromUser(ByVal strTitle As String, ByVal strFilter As String, ByVal owner As IWin32Window, Optional ByRef StartingFile As File = Nothing) As File
            Dim dlgSave As New SaveFileDialog

            With dlgSave
                .Filter = strFilter
                .FilterIndex = 1
                .Title = strTitle
                .CheckFileExists = False
                .OverwritePrompt = False
                .RestoreDirectory = True
                If Not StartingFile Is Nothing Then
                    .InitialDirectory = StartingFile.Parent.FullName
                    .FileName = StartingFile.FullName
                End If
                If .ShowDialog(owner) = DialogResult.Cancel Then
                    Return Nothing
                Else
                    Return New File(.FileName)
                End If
            End With
        End Function

#End Region

#Region "RemoveExtention"
        Public Shared Function RemoveExtention(ByVal strFilename As String) As String
            Dim strTemp() As String
            strTemp = strFilename.Split(".".ToCharArray)
            Dim strNewName As String = ""
            Dim first As Boolean = False
            For i As Integer = 0 To UBound(strTemp) - 1
                If first Then strNewName += "." Else first = True
                strNewName += strTemp(i)
            Next
            Return strNewName
        End Function
#End Region

#Region "IsUserAdmin"
        ''' <summary>
        ''' Gets whether the user is running as administrator or not. Crucial
        ''' for operations on services needing administrative privilege.
        ''' </summary>
        ''' <returns>True if running as admin</returns>
        Public Shared Function IsUserAdmin() As Boolean
            With New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent)
                Return .IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
            End With
        End Function
#End Region

#Region "esc"

        Public Shared Function esc(ByVal str As String) As String
            Return str.Replace("'", "''")
        End Function

#End Region

    End Class
#End Region

End Namespace
