Imports System.Data.SqlClient
Namespace Utility

''' <summary>
''' Adds no members; each constructor passes straight to Exception, so only its type distinguishes
''' it.
''' </summary>
<Serializable()> _
Public Class TerminalException : Inherits Exception

	Sub New()
		MyBase.new()
	End Sub

	Sub New(ByVal message As String)
		MyBase.new(message)
	End Sub

	Sub New(ByVal message As String, ByVal innerException As Exception)
		MyBase.new(message, innerException)
	End Sub

End Class

End Namespace
