' Gathers Subversion listing entries in a CollectionBase list, adding one built from listing event
' arguments, one given object (returned back), or every item of another collection in order.
Imports BELVONO.Framework.Core.Utility
Imports SharpSvn

Namespace SourceControl.Subversion
    Public Class SvnFileSystemObjects : Inherits CollectionBase

        Friend Function Add(ByVal listEventArgs As SvnListEventArgs) _
            As SvnFileSystemObject

            Return Me.Add(SvnFileSystemObject.Create(listEventArgs))
        End Function

        Public Function Add(ByVal sfso As SvnFileSystemObject) As SvnFileSystemObject
            Me.List.Add(sfso)

            Return sfso
        End Function

        Public Sub Add(ByVal sfsos As SvnFileSystemObjects)
            For Each sfso As SvnFileSystemObject In sfsos
                Me.Add(sfso)
            Next
        End Sub

    End Class

End Namespace
