' Gathers uninstall entries from the current-user key and from both the 32- and 64-bit machine
' keys into one cached list. The two filter functions then pick the Switched-On Schoolhouse
' products or databases out of it by display name. GetApplications reads the registry only on its
' first call and returns the same collection afterwards. The filters build fresh collections of
' wrapper objects from it on every call.
Namespace Utility
Public Class InstalledApplications
    Inherits CollectionBase
    Public Sub Add(ByVal path As RegistryPath)
        Add(New InstalledApplication(path))
    End Sub
    Public Sub Add(ByVal app As InstalledApplication)
        List.Add(app)
    End Sub
    Public Shared Function GetApplications() As InstalledApplications
        ' A Static local in a Shared function is one cache for the whole process, so entries
        ' installed or removed after the first call are not seen.
        Static apps As InstalledApplications = Nothing
        Dim uninstallPaths As RegistryPaths
        uninstallPaths = New RegistryPaths
        If apps Is Nothing Then
            apps = New InstalledApplications
            uninstallPaths.Add("CurrentUser\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall")
            '32 bit version of registry in win2k3
            uninstallPaths.Add("LocalMachine\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall")
            '64 bit version of registry in win7
            uninstallPaths.Add("LocalMachine\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall")
            For Each p As RegistryPath In uninstallPaths
                If Not p.Exists Then
                    Continue For
                End If
                ' Subkey names are compared case-insensitively and the paths are read in the order
                ' added, so an entry already taken from CurrentUser hides a LocalMachine entry
                ' with the same key name.
                For Each sub_key As RegistryPath In p.GetSubKeys
                    Dim found As Boolean = False
                    For Each check As InstalledApplication In apps
                        If check.Name.ToLower = sub_key.BaseName.ToLower Then
                            found = True
                        End If
                    Next
                    If Not found Then
                        apps.Add(sub_key)
                    End If
                Next
            Next
        End If
        Return apps
    End Function
    Public Shared Function GetSOSApplications() As InstalledSOSApplications
        Dim apps As New InstalledSOSApplications
        For Each _app As InstalledApplication In GetApplications()
            ' The pattern is unanchored at the start but the name must end in Edition, so
            ' "Switched-On Schoolhouse 2011 Home Edition Database" is left for
            ' GetSOSDatabaseInstallations.
            If Text.RegularExpressions.Regex.IsMatch(_app.DisplayName, "switched-on schoolhouse.*Edition$", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                apps.Add(New InstalledSOSApplication(_app))
            End If
        Next
        Return apps
    End Function
    Public Shared Function GetSOSDatabaseInstallations() As InstalledSOSApplications
        Dim apps As New InstalledSOSApplications
        For Each _app As InstalledApplication In GetApplications()
            If Text.RegularExpressions.Regex.IsMatch(_app.DisplayName, "switched-on schoolhouse.*edition database$", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                apps.Add(New InstalledSOSDatabaseApplication(_app))
            End If
        Next
        Return apps
    End Function
End Class
End Namespace
