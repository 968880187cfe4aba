Imports Microsoft.Win32

Public Class RegistryPathsTests
    Public Sub New()
        TestEnv.Init()
    End Sub

    <Fact>
    Public Sub NormalisesTheHiveNames()
        ' Each hive is accepted by its full name in any case, by its abbreviation and by its
        ' Registry field name, even padded with spaces. Path always gives the full upper-case
        ' name.
        Dim hives As New Dictionary(Of String, String()) From {
            {"HKEY_CLASSES_ROOT", {"HKEY_CLASSES_ROOT", "hkcr", "ClassesRoot"}},
            {"HKEY_CURRENT_USER", {"hkey_current_user", "HKCU", "CurrentUser"}},
            {"HKEY_LOCAL_MACHINE", {"HKEY_LOCAL_MACHINE", "HKLM", " localmachine "}},
            {"HKEY_USERS", {"HKEY_USERS", "HKU", "Users"}}}
        For Each hive In hives
            For Each name As String In hive.Value
                Assert.Equal(hive.Key & "\SOFTWARE\A", New RegistryPath(name & "\SOFTWARE\A").Path)
            Next
        Next
        ' A misspelt hive throws a plain Exception whose message names it, raised when Path is
        ' read.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New RegistryPath("HKEY_CLASS_ROOT\A").Path)
        Assert.Equal("No base key: HKEY_CLASS_ROOT", ex.Message)
    End Sub

    <Fact>
    Public Sub ListsOpensAndDeletesUnderClassesRoot()
        Using key As RegistryKey = Registry.ClassesRoot.CreateSubKey("CoreTests.Document")
            key.SetValue("", "Core document")
            key.SetValue("Content Type", "text/plain")
            key.CreateSubKey("shell").Close()
        End Using
        Dim doc As New RegistryPath("HKCR\CoreTests.Document")
        Assert.True(doc.Exists)
        ' GetNameDataPairs yields one RegistryPath per value, the default included. Their order is
        ' not fixed, so the values are sorted.
        Dim pairs As RegistryPaths = doc.GetNameDataPairs()
        Assert.Equal({"Core document", "text/plain"}, pairs.Cast(Of RegistryPath).Select(Function(p) p.Value).OrderBy(Function(v) v))
        Using key As RegistryKey = doc.OpenSubKey()
            Assert.Equal({"shell"}, key.GetSubKeyNames())
        End Using
        ' OpenSubKey on a missing key throws IOException rather than returning Nothing.
        Assert.Throws(Of System.IO.IOException)(Function() New RegistryPath("HKCR\CoreTests.Missing").OpenSubKey())

        ' One Delete call on a RegistryPaths removes both a value and a subkey, leaving only the
        ' default value's empty name.
        Dim paths As New RegistryPaths("HKCR\CoreTests.Document\Content Type", "HKCR\CoreTests.Document\shell")
        paths.Delete()
        Using key As RegistryKey = doc.OpenSubKey()
            Assert.Equal({""}, key.GetValueNames())
            Assert.Empty(key.GetSubKeyNames())
        End Using
        RegistryPath.Delete("HKEY_CLASSES_ROOT\CoreTests.Document")
        Assert.False(doc.Exists)
    End Sub
End Class
