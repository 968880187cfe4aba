' Builds the connection string for the archive database by adding "_ARCHIVE" after the database
' name in the ConnectionString app setting. The result is worked out on first request and cached
' in a module field.
Imports System.Configuration

Public Module ArchiveSettings
    Private mblnAccessArchive As Boolean
    Private mstrConnectionString As String = String.Empty

    Public Property AccessArchive() As Boolean
        Get
            Return mblnAccessArchive
        End Get
        Set(ByVal value As Boolean)
            mblnAccessArchive = value

        End Set
    End Property

    Private Sub SetArchiveConnectionString()

        Dim strConnectionString As String = String.Empty
        Dim arrParts() As String
        Dim strPart As String
        Dim strDBName As String = String.Empty
        Dim intStartPos As Integer

        Try

            strConnectionString = ConfigurationManager.AppSettings.Item("ConnectionString")


            arrParts = strConnectionString.Split(";")

            For Each strPart In arrParts
                If strPart.Trim().ToLower.StartsWith("initial catalog") Then
                    ' 16 and 9 are the lengths of "initial catalog=" and "database=", so each
                    ' Substring keeps only the value.
                    strDBName = strPart.Substring(16)
                ElseIf strPart.Trim().ToLower.StartsWith("database=") Then
                    strDBName = strPart.Trim().Substring(9)
                End If
            Next

            If strDBName = String.Empty Then
                strDBName = "SOSSCHOOL2013"
            End If

            ' The name is looked for from the catalog keyword on, so a server or user of the same
            ' name is passed over.
            intStartPos = strConnectionString.IndexOf(strDBName, Math.Max(0, strConnectionString.IndexOf("initial catalog", StringComparison.OrdinalIgnoreCase)))

            ' For "Data Source=S;Initial Catalog=Db1" the name is found at 30, giving "Data
            ' Source=S;Initial Catalog=Db1_ARCHIVE". A name that is not found, or is found only at
            ' index 0, leaves the string unchanged.
            If intStartPos > 0 Then
                ' Only the catalog value gets the suffix.
                mstrConnectionString = strConnectionString.Insert(intStartPos + strDBName.Length, "_ARCHIVE")
            Else
                mstrConnectionString = strConnectionString
            End If

        Catch ex As Exception
            ' Any failure, such as a missing setting, keeps whatever was read, which may be
            ' Nothing.
            mstrConnectionString = strConnectionString
        End Try

    End Sub

    Public Function GetArchiveConnectionString() As String
        ' An empty or unset result is worked out again on every call, not just the first.
        If String.IsNullOrEmpty(mstrConnectionString) Then
            SetArchiveConnectionString()
        End If

        Return mstrConnectionString
    End Function

End Module
