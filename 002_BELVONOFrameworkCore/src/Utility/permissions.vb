' Grants a user account a named level of access to an existing file or folder through the Windows
' security API. SetPermissions turns the permission label into an access mask and reads the
' object's current DACL with GetNamedSecurityInfo. It merges one new entry for the user into a
' copy with SetEntriesInAcl, writes that copy back with SetNamedSecurityInfo and frees the native
' buffers with LocalFree. The constants and structures mirror the native declarations these calls
' expect.
Imports System.Drawing
Imports System.Runtime.InteropServices

Namespace Utility
Module permissions
#Region "Constants"
    Const SE_FILE_OBJECT As Integer = &H1
    Const DACL_SECURITY_INFORMATION As Integer = &H4

    'ACCESS_MODE enumeration
    Const SET_ACCESS As Integer = 2

    Const SYNCHRONIZE As Integer = &H100000
    Const READ_CONTROL As Integer = &H20000
    Const WRITE_DAC As Integer = &H40000
    Const WRITE_OWNER As Integer = &H80000
    Const STANDARD_RIGHTS_READ As Integer = READ_CONTROL
    Const STANDARD_RIGHTS_WRITE As Integer = READ_CONTROL
    Const DELETE = &H10000
    Const DELETE_CHILD = &H40

    Const ALL_ACCESS As Integer = &H1F01FF
    Const GENERIC_ALL As Integer = &H10000000
    Const GENERIC_EXECUTE As Integer = &H20000000
    Const GENERIC_READ As Integer = &H80000000
    Const GENERIC_WRITE As Integer = &H40000000
    Const CONTAINER_INHERIT_ACE As Integer = &H2
    Const OBJECT_INHERIT_ACE As Integer = &H1

#End Region

#Region "Structures"

    ''' <summary>
    ''' Passed by reference to native code, so the fields must keep this order and these sizes to
    ''' match the native layout.
    ''' </summary>
    Public Structure EXPLICIT_ACCESS
        Public grfAccessPermissions As Integer
        Public grfAccessMode As Integer
        Public grfInheritance As Integer
        Public Trustee As TRUSTEE
    End Structure

    Public Structure TRUSTEE
        Public pMultipleTrustee As IntPtr
        Public MultipleTrusteeOperation As Integer
        Public TrusteeForm As Integer
        Public TrusteeType As Integer
        Public ptstrName As IntPtr
    End Structure

#End Region

#Region "DECLARATIONS"

    ''' <summary>
    ''' Auto selects the Unicode entry points on Windows NT systems, which matches the LPWStr
    ''' marshalling of the string arguments.
    ''' </summary>
    Declare Auto Sub BuildExplicitAccessWithName Lib "AdvAPI32.DLL" _
    (ByRef pExplicitAccess As EXPLICIT_ACCESS, _
    <MarshalAs(UnmanagedType.LPWStr)> ByVal pTrusteeName As String, _
    ByVal AccessPermissions As Integer, _
    ByVal AccessMode As Integer, _
    ByVal Inheritance As Integer)

    Declare Auto Function SetEntriesInAcl Lib "AdvAPI32.DLL" _
    (ByVal cCountOfExplicitEntries As Integer, _
    ByRef pListOfExplicitEntries As EXPLICIT_ACCESS, _
    ByVal OldAcl As IntPtr, _
    ByRef NewAcl As IntPtr) As Integer

    Declare Auto Function GetNamedSecurityInfo Lib "AdvAPI32.DLL" _
    (<MarshalAs(UnmanagedType.LPWStr)> ByVal pObjectName As String, _
    ByVal ObjectType As Integer, _
    ByVal SecurityInfo As Integer, _
    ByRef ppsidOwner As IntPtr, _
    ByRef ppsidGroup As IntPtr, _
    ByRef ppDacl As IntPtr, _
    ByRef ppSacl As IntPtr, _
    ByRef ppSecurityDescriptor As IntPtr) As Integer

    Declare Auto Function SetNamedSecurityInfo Lib "AdvAPI32.DLL" _
    (<MarshalAs(UnmanagedType.LPWStr)> ByVal pObjectName As String, _
    ByVal ObjectType As Integer, _
    ByVal SecurityInfo As Integer, _
    ByVal psidOwner As IntPtr, _
    ByVal psidGroup As IntPtr, _
    ByVal pDacl As IntPtr, _
    ByVal pSacl As IntPtr) As Integer

    ''' <summary>
    ''' Frees the buffers that the security calls allocate: the descriptor from GetNamedSecurityInfo
    ''' and the ACL from SetEntriesInAcl.
    ''' </summary>
    Declare Function LocalFree Lib "kernel32" Alias "LocalFree" _
    (ByVal hMem As IntPtr) As Integer

#End Region

    Sub SetPermissions(ByRef strPath As String, _
                       ByVal strUserName As String, _
                       ByVal strPerm As String)


        ' Filled by BuildExplicitAccessWithName with SET_ACCESS, which replaces any existing
        ' entries for this user instead of adding to them. The two inheritance flags let child
        ' folders and files receive the entry.
        Dim explicitAccess As EXPLICIT_ACCESS = New EXPLICIT_ACCESS
        Dim flagIsFile As Boolean = True
        Dim intAR As Integer

        ' A path that is neither a file nor a folder is rejected before any native call;
        ' flagIsFile matters only for "List Folder Contents".
        If Not System.IO.File.Exists(strPath) Then
            If Not System.IO.Directory.Exists(strPath) Then
                Throw New Exception("File or Directory not found")
            End If
            flagIsFile = False
        End If

        ' strPerm must be one of these six labels; any other value throws before the object is
        ' touched.
        Select Case strPerm

            Case "Full Control"
                intAR = ALL_ACCESS

            Case "Modify"
                intAR = &H1301BF

            Case "Read & Execute"
                intAR = GENERIC_READ Or GENERIC_EXECUTE

            Case "List Folder Contents"
                If Not flagIsFile Then
                    intAR = GENERIC_EXECUTE

                Else
                    Throw New Exception("Permission argument not applicable to files")
                End If

            Case "Read"
                intAR = GENERIC_READ

            Case "Write"
                intAR = GENERIC_WRITE

            Case Else
                Throw New Exception("Invalid permission argument")

        End Select

        'The method proceeds with the actual task of setting permissions using API functions.
        'First we retrieve the ACL from the object using GetNamedSecurityInfo
        'Then we create an EXPLICIT ACCESS structure using the access mask of the specified
        'permission, and merge the new access with the old using SetEntriesInACL

        Dim pACL As IntPtr
        ' Only the DACL is requested. pACL points into the buffer returned in secDescriptor, so
        ' freeing secDescriptor also releases it, and pACL is never freed on its own.
        Dim secDescriptor As IntPtr
        Dim newACL As IntPtr
        Dim ErrorCode As Integer
        Dim ntemp As IntPtr

        'use a specific enumerator for an object type: SE_FILE_OBJECT for file and directory
        ErrorCode = GetNamedSecurityInfo(strPath, SE_FILE_OBJECT, DACL_SECURITY_INFORMATION, ntemp, ntemp, pACL, ntemp, secDescriptor)

        ' A nonzero return is a Win32 error code, which is turned into its system message text.
        If ErrorCode <> 0 Then
            Dim win32ex As New System.ComponentModel.Win32Exception(ErrorCode)
            Throw New Exception(win32ex.Message)
        End If

        'Build new key using ADVAPI32.DLL
        BuildExplicitAccessWithName(explicitAccess, strUserName, intAR, SET_ACCESS, CONTAINER_INHERIT_ACE Or OBJECT_INHERIT_ACE)

        'Replace old ACL with a new one
        ErrorCode = SetEntriesInAcl(1, explicitAccess, pACL, newACL)

        ' No new ACL exists when this call fails, so only the descriptor is freed.
        If ErrorCode <> 0 Then
            LocalFree(secDescriptor)
            Dim win32ex As New System.ComponentModel.Win32Exception(ErrorCode)
            Throw New Exception(win32ex.Message)
        End If

        'Assign the ACL to the directory
        ErrorCode = SetNamedSecurityInfo(strPath, SE_FILE_OBJECT, DACL_SECURITY_INFORMATION, ntemp, ntemp, newACL, ntemp)

        If ErrorCode <> 0 Then
            LocalFree(newACL)
            LocalFree(secDescriptor)
            Dim win32ex As New System.ComponentModel.Win32Exception(ErrorCode)
            Throw New Exception(win32ex.Message)
        End If

        ' Both native buffers are freed on success, just as each failure branch frees the ones
        ' allocated so far.
        LocalFree(newACL)
        LocalFree(secDescriptor)
    End Sub
End Module
End Namespace
