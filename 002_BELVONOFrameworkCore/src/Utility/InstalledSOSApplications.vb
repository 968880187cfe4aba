' Adds selection over a collection of Switched-On Schoolhouse entries: Latest picks the entry with
' the highest parsable DisplayVersion, and the two filters copy the home-edition products or the
' home-edition databases into new collections.
Namespace Utility
Public Class InstalledSOSApplications
    Inherits InstalledApplications
    Public ReadOnly Property Latest() As InstalledSOSApplication
        Get
            Dim latestApp As InstalledSOSApplication = Nothing
            Dim latestv As Version = Nothing
            For Each x As InstalledSOSApplication In Me
                Dim v As Version
                ' Entries whose DisplayVersion System.Version cannot parse are skipped, so Latest
                ' is Nothing when none parse or the collection is empty.
                Try
                    v = New Version(x.DisplayVersion)
                Catch
                    Continue For
                End Try
                If Not latestv Is Nothing Then
                    ' The strict comparison keeps the first of equal versions; for example,
                    ' versions 1.0.2, 1.2.0, 1.2.0 in that order yield the second entry.
                    If v > latestv Then
                        latestv = v
                        latestApp = x
                    End If
                Else
                    latestv = v
                    latestApp = x
                End If
            Next
            Return latestApp
        End Get
    End Property
    Public Function HomeApplications() As InstalledSOSApplications
        Dim coll As New InstalledSOSApplications
        For Each _app As InstalledApplication In Me
            ' Names ending in "home edition database" do not match, because the name must end
            ' right after "home edition".
            If Text.RegularExpressions.Regex.IsMatch(_app.DisplayName, "switched-on schoolhouse.*home edition$", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                coll.Add(_app)
            End If
        Next
        Return coll
    End Function
    Public Function HomeDbApplications() As InstalledSOSApplications
        Dim coll As New InstalledSOSApplications
        For Each _app As InstalledApplication In Me
            ' Here the name must end in "home edition database", the suffix that
            ' GetSOSDatabaseInstallations accepts.
            If Text.RegularExpressions.Regex.IsMatch(_app.DisplayName, "switched-on schoolhouse.*home edition database$", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                coll.Add(_app)
            End If
        Next
        Return coll
    End Function
End Class
End Namespace
