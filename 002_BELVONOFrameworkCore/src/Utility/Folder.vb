Imports System.IO

Namespace Utility
	Public Class Folder
		Inherits FileSystemObject

		Public Const MAX_PATH As Integer = 260

#Region " New "
		Sub New(ByVal path As String)
			Me.New(New DirectoryInfo(path))
		End Sub

		Sub New(ByVal dir As DirectoryInfo)
			MyBase.New(dir)
		End Sub
#End Region

		Public Overrides ReadOnly Property IsEmpty() As Boolean?
			Get
				If Not Me.Exists() Then
					Return Nothing
				Else
					' Returns Nothing for a missing folder. Otherwise the folder is empty when it
					' holds no top-level file or subfolder.
					Return FileSystemObjects.Count = 0
				End If
			End Get
		End Property

#Region "Current"

		Public Shared ReadOnly Property Current() As Folder
			Get
				' Returns a new Folder for the process's current directory on each access.
				Return New Folder(My.Computer.FileSystem.CurrentDirectory)
			End Get
		End Property
#End Region

#Region "Delete"
		Public Overloads Sub Delete(ByVal recursive As Boolean)
			Dim attempts As Integer = 0
			' Makes up to three attempts, numbered 0 to 2, with no pause between them. An
			' IOException is retried only when its message matches that exact text. Any other
			' error, or a third failure, is rethrown.
			Do While attempts <= 2
				Try
					ToDirectoryInfo.Delete(recursive)
					Return
				Catch ex As IOException
					If ex.Message <> "The directory is not empty." OrElse attempts = 2 Then Throw ex
				End Try
				System.Diagnostics.Debug.WriteLine("Folder delete failed on attempt " & attempts & "; recursive=" & recursive)
				attempts += 1
			Loop
		End Sub
#End Region

#Region "Contains"
		Public Function Contains(ByVal file As String) As Boolean
			Return Contains(file, False)
		End Function
		''' <summary>
		''' file is a search pattern such as *.txt. recursive extends the search to all subfolders.
		''' </summary>
		Public Function Contains(ByVal file As String, ByVal recursive As Boolean) As Boolean
			Dim sso As SearchOption = If(recursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
			Return ToDirectoryInfo.GetFiles(file, sso).Length > 0
		End Function
#End Region

#Region "Copy"
		''' <summary>
		''' This handler is attached to each child during a copy, so every file copied at any depth
		''' raises this folder's AfterCopy. Nested folders re-raise their children's events, and the
		''' parent handles those in turn.
		''' </summary>
		Private Sub File_AfterCopy(ByVal src As File, ByVal dst As FileSystemObject)
			RaiseAfterCopy(src, dst)
		End Sub

		Public Overrides Sub CopyTo(ByVal dst As FileSystemObject)
			CopyTo(dst, False)
		End Sub
		Public Overrides Sub CopyTo(ByVal dst As FileSystemObject, ByVal overwrite As Boolean)
			CopyTo(dst, overwrite, False)
		End Sub
		Public Overloads Sub CopyTo(ByVal dst As FileSystemObject, ByVal overwrite As Boolean, ByVal testLength As Boolean)
			' dst is the parent, so copying C:\a to D:\b creates D:\b\a and fills it. Files land
			' in it by name through File.CopyTo, and subfolders recurse with the new folder as
			' their parent.
			dst = dst.ToFolder.NewSubFolder(Name)
			dst.Create()
			For Each fso As FileSystemObject In Me.FileSystemObjects
				AddHandler fso.AfterCopy, AddressOf File_AfterCopy
				If fso.IsFile Then
					fso.ToFile.CopyTo(dst, overwrite, testLength)
				ElseIf fso.IsFolder Then
					' Without overwrite, an existing target subfolder stops the copy with an
					' IOException before recursing.
					If Not overwrite AndAlso dst.ToFolder.NewSubFolder(fso.Name).Exists(False) Then Throw New IOException("Won't overwrite. Folder already exists: " & dst.FullName)
					fso.ToFolder.CopyTo(dst, overwrite, testLength)
				End If
			Next
		End Sub
#End Region

#Region "FileSystemObjects"

		ReadOnly Property FileSystemObjects() As FileSystemObjects
			Get
				' Re-enumerates the disk on every access.
				Return GetFileSystemObjects()
			End Get
		End Property

		Function GetFileSystemObjects() As FileSystemObjects
			Return GetFileSystemObjects("*", False, Nothing)
		End Function
		Function GetFileSystemObjects(ByVal pattern As String) As FileSystemObjects
			Return GetFileSystemObjects(pattern, False, Nothing)
		End Function
		Function GetFileSystemObjects(ByVal recursive As Boolean) As FileSystemObjects
			Return GetFileSystemObjects("*", recursive, Nothing)
		End Function
		Function GetFileSystemObjects(ByVal pattern As String, ByVal recursive As Boolean, ByVal typ As Type) As FileSystemObjects
			Dim result As New FileSystemObjects

			' The filter compares each entry's runtime type exactly. Folder and File are therefore
			' mapped to the DirectoryInfo and FileInfo types that the enumeration returns, and
			' Nothing keeps every entry.
			If typ Is GetType(Folder) Then typ = GetType(DirectoryInfo)
			If typ Is GetType(File) Then typ = GetType(FileInfo)
			Dim sso As SearchOption = If(recursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)

			For Each fsi As FileSystemInfo In ToDirectoryInfo.GetFileSystemInfos(pattern, sso)
				If (typ Is Nothing OrElse fsi.GetType Is typ) Then result.Add(fsi)
			Next
			Return result
		End Function
#End Region

		ReadOnly Property Files() As FileSystemObjects
			Get
				Return GetFiles()
			End Get
		End Property

		ReadOnly Property Folders() As FileSystemObjects
			Get
				Return GetFolders()
			End Get
		End Property

#Region "Sub Folder"
		Public Function GetFolders() As FileSystemObjects
			Return GetFolders("*", False)
		End Function
		Public Function GetFolders(ByVal pattern As String) As FileSystemObjects
			Return GetFolders(pattern, False)
		End Function
		Public Function GetFolders(ByVal recursive As Boolean) As FileSystemObjects
			Return GetFolders("*", recursive)
		End Function
		Public Function GetFolders(ByVal pattern As String, ByVal recursive As Boolean) As FileSystemObjects
			Return GetFileSystemObjects(pattern, recursive, GetType(Folder))
		End Function

		Public Function GetFolder(ByVal pattern As String) As Folder
			Dim fos As FileSystemObjects = GetFolders(pattern)

			' Expects at most one match: none gives Nothing, and several raise an IOException.
			If fos.Count = 0 Then
				Return Nothing
			ElseIf fos.Count > 1 Then
				Throw New IOException("Pattern matches more than one folder: " & pattern)
			End If
			Return CType(fos(0), Folder)
		End Function
#End Region

#Region "SubItem"
		Public Function GetFile(ByVal pattern As String) As File
			Dim fos As FileSystemObjects = GetFiles(pattern)

			' Follows the same rule as GetFolder.
			If fos.Count = 0 Then
				Return Nothing
			ElseIf fos.Count > 1 Then
				Throw New IOException("Pattern matches more than one file: " & pattern)
			End If
			Return CType(fos(0), File)
		End Function

		Public Function GetFiles() As FileSystemObjects
			' This is the only GetFiles overload that checks existence first, raising an
			' IOException that names the folder.
			If Not Exists(True) Then
				Throw New IOException("Can't get files in folder because it doesn't exist: " & FullName)
			End If
			Dim result As New FileSystemObjects
			For Each fi As FileSystemInfo In ToDirectoryInfo.GetFiles
				result.Add(fi)
			Next
			Return result
		End Function
		Public Function GetFiles(ByVal recursive As Boolean) As FileSystemObjects
			Return GetFiles("*", recursive)
		End Function
		Public Function GetFiles(ByVal pattern As String) As FileSystemObjects
			Return GetFiles(pattern, False)
		End Function
		Public Function GetFiles(ByVal pattern As String, ByVal recursive As Boolean) As FileSystemObjects
			Return GetFileSystemObjects(pattern, recursive, GetType(File))
		End Function
#End Region

#Region "New items"
		Public Function NewSubFolder(ByVal subPath As String) As Folder
			' Trimming backslashes stops Path.Combine from treating a rooted \x as a replacement
			' for FullName. So \logs\ under C:\app gives C:\app\logs. No folder is created.
			subPath = subPath.Trim("\".ToCharArray)
			Return New Folder(System.IO.Path.Combine(FullName, subPath))
		End Function
		Public Function NewSubFolder(ByVal ParamArray subfolders() As String) As Folder
			Dim subPath As String = ""
			' Joins the parts with backslashes, so a and b give a\b.
			For Each subfolder As String In subfolders
				If subPath.Length > 0 Then subPath &= "\"
				subPath &= subfolder
			Next
			Return NewSubFolder(subPath)
		End Function

		Public Function NewFile(ByVal subPath As String) As File
			' Trimmed as in NewSubFolder. The file is not created.
			subPath = subPath.Trim("\".ToCharArray)
			Return New File(System.IO.Path.Combine(FullName, subPath))
		End Function

		Public Function NewExecutable(ByVal subPath As String) As ExecutableFile
			subPath = subPath.Trim("\".ToCharArray)
			Return New ExecutableFile(System.IO.Path.Combine(FullName, subPath))
		End Function
#End Region

#Region "Folder.IO.Compress"
		Public Sub NTFSDecompress()
			' Runs the Windows compact command to remove NTFS compression from the folder and,
			' through /s, its subdirectories. The path is quoted so that spaces survive.
			Shell.Exec("compact /u /s """ & FullName & """")
		End Sub
#End Region

	End Class
End Namespace
