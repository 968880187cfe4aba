' Reads a tab-indented text configuration from an assembly resource and answers '/'-separated path
' queries against it. The root instance loads the text and strips '#' comments. Each section
' lookup builds a new non-root Config that holds only that section's lines, each with one tab
' removed, so inside any instance tab depth 0 means a direct child. QuerySubConf walks the path
' one section per segment; Query then reads the last segment as a key=value line, and QueryList
' reads it as a list of indented lines. Section names and keys match regardless of case.
Imports System.IO
Imports System.Reflection

Namespace Utility
    Public Class Config
        Private mstrText As String, mstrName As String, mblnIsRoot As Boolean
        Private masm As Assembly

        Public Sub New()
            Me.New(System.Reflection.Assembly.GetExecutingAssembly(), "BELVONO.Framework.Core.conf.txt")
        End Sub
        ''' <summary>
        ''' Both the root constructor and GetSubConf use this constructor. GetSubConf passes
        ''' blnIsRoot False, so a child shares the assembly and location but starts with no text.
        ''' </summary>
        Public Sub New(blnIsRoot As Boolean, asm As Assembly, location As String)
            Me.mblnIsRoot = blnIsRoot
            Me.masm = asm
            Me.mlocation = location
        End Sub
        ''' <summary>
        ''' The text is loaded through Resource and comments are stripped before any query, because
        ''' every query method reads mstrText directly.
        ''' </summary>
        Public Sub New(asm As Assembly, location As String)
            Me.New(True, asm, location)
            If Not Me.mblnIsRoot Then Throw New InvalidOperationException("Init() can't be called in non-root Config")
            mstrText = (New Resource("conf.txt", Assembly, Location)).Content
            Me.StripComments()
            Name = "root"
        End Sub

        Public ReadOnly Property Assembly As Assembly
            Get
                Return masm
            End Get
        End Property

        Private mlocation As String = Nothing

        Public ReadOnly Property Location As String
            Get
                Return mlocation
            End Get
        End Property

        Public Property Name() As String
            Get
                Return mstrName
            End Get
            Set(ByVal value As String)
                mstrName = value
            End Set
        End Property

        Public ReadOnly Property Text() As String
            Get
                Return mstrText
            End Get
        End Property

        ''' <summary>
        ''' Keeps each line only up to its first '#' and rejoins the lines with vbCrLf, adding one
        ''' after the last line too. This normalises line endings so GetValue and GetList can split
        ''' on vbCrLf. A second run leaves the text unchanged.
        ''' </summary>
        Private Sub StripComments()
            Dim strNew As String = "", str As String = ""
            Dim s As String, i As Integer
            Using sr As New StringReader(mstrText)
                While True
                    str = sr.ReadLine()
                    If str Is Nothing Then Exit While
                    For i = 0 To str.Length - 1 Step 1
                        s = str.Chars(i)
                        If s <> "#" Then
                            strNew += s
                        Else
                            Exit For
                        End If
                    Next
                    strNew += vbCrLf
                End While
            End Using
            mstrText = strNew
        End Sub

        ReadOnly Property IsValid() As Boolean
            Get
                Return Me.Errors.Length = 0
            End Get
        End Property

        ''' <summary>
        ''' Builds one message per problem, with 1-based line numbers, and throws on empty text. A
        ''' space anywhere before a line's first letter counts as a leading space, because tabs and
        ''' other characters don't stop the scan. A line more than one tab deeper than the line
        ''' before it is flagged, e.g. depth 0 followed by depth 2; shallower steps are never
        ''' flagged.
        ''' </summary>
        ReadOnly Property Errors() As String
            Get
                Dim chr As Char, strRet As String = "", str As String = ""
                Dim chrArr() As Char, i As Integer, iLast As Integer = -1, c As Integer
                Dim il As Integer

                If mstrText.Length = 0 Then Throw New InvalidOperationException("Can't validate before load")
                StripComments()
                Using sr As New StringReader(mstrText)
                    While True
                        str = sr.ReadLine()
                        If str Is Nothing Then Exit While
                        chrArr = str.ToCharArray()
                        For i = 0 To chrArr.Length - 1
                            chr = chrArr(i)
                            If Char.IsLetter(chr) Then
                                Exit For
                            ElseIf chr = " " Then
                                strRet += "Leading space(s) detected at line " & (c + 1) & vbCrLf
                                Exit For
                            End If
                        Next
                        ' On the first line iLast is still -1, so that line's depth is not
                        ' measured and il stays 0; the second line is compared against depth 0.
                        If iLast <> -1 Then
                            il = Me.GetIndentLevel(str)
                            If il - iLast > 1 Then
                                strRet += "Indentation seems incorrect at line " & (c + 1) & vbCrLf
                            End If
                        End If
                        iLast = il
                        c = c + 1
                    End While
                End Using
                Return strRet
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing when no depth-0 line equals strValue. Blank lines are skipped
        ''' throughout, so they never reach the child. The child collects the following lines until
        ''' the next non-blank line at depth 0.
        ''' </summary>
        Private Function GetSubConf(ByVal strValue As String) As Config
            Dim conf As Config = Nothing, iCur As Integer, str As String = ""
            iCur = -1
            Using sr As New StringReader(mstrText)
                While True
                    str = sr.ReadLine()
                    If str Is Nothing Then Exit While
                    If (str.Trim().Length = 0) Then Continue While
                    If IsNothing(conf) Then
                        iCur = Me.GetIndentLevel(str)
                        If iCur > 0 Then Continue While
                        If str.Trim().ToLower() = strValue.ToLower() Then
                            conf = New Config(False, Assembly, Location)
                            conf.Name = strValue
                        End If
                    Else
                        If Me.GetIndentLevel(str) = 0 Then Exit While
                        conf.Append(str)
                    End If
                End While
            End Using
            Return conf
        End Function

        ''' <summary>
        ''' strPath must name an existing section. Each depth-0 line of that section is looked up
        ''' again as path/line from this config, and the results are added in order, one per line.
        ''' </summary>
        Public Function QuerySubConfs(ByVal strPath As String) As ArrayList
            Dim al As New ArrayList()
            Dim curConf As Config = Me.QuerySubConf(strPath), subConf As Config, str As String = ""
            strPath = Me.FixPath(strPath)
            Using sr As New StringReader(curConf.Text)
                While True
                    str = sr.ReadLine()
                    If str Is Nothing Then Exit While
                    If Me.GetIndentLevel(str) = 0 Then
                        str = str.Trim()
                        subConf = Me.QuerySubConf((strPath + "/") & str)
                        al.Add(subConf)
                    End If
                End While
            End Using
            Return al
        End Function

        ''' <summary>
        ''' Removes one leading '/' and every trailing '/', so "/db/main/" becomes "db/main"; empty
        ''' segments in the middle are kept.
        ''' </summary>
        Public Function FixPath(ByVal strPath As String) As String
            If strPath.StartsWith("/") Then strPath = strPath.Substring(1)
            If strPath.EndsWith("/") Then strPath = strPath.TrimEnd("/".ToCharArray())
            Return strPath
        End Function

        ''' <summary>
        ''' Applies one GetSubConf per segment, starting at this config; a segment that is not found
        ''' yields Nothing.
        ''' </summary>
        Public Function QuerySubConf(ByVal strPath As String) As Config
            Dim conf As Config = Me
            Dim arr As String(), i As Integer
            strPath = Me.FixPath(strPath)
            arr = strPath.Split("/"c)
            For i = 0 To arr.Length - 1
                If IsNothing(conf) Then Return Nothing
                conf = conf.GetSubConf(arr(i))
            Next
            Return conf
        End Function

        ''' <summary>
        ''' All segments except the last name the section, and the last names the key.
        ''' "db/main/host" finds section "/db/main" and then key "host" inside it, while a single
        ''' segment reads this config's own keys. A missing section or key gives "" rather than
        ''' Nothing.
        ''' </summary>
        Public Function Query(ByVal strPath As String) As String
            Dim arr() As String, i As Integer, conf As Config, strTemp As String = ""
            strPath = Me.FixPath(strPath)
            arr = strPath.Split("/"c)
            If arr.Length > 1 Then
                For i = 0 To arr.Length - 2
                    strTemp += "/" + arr(i)
                Next
                conf = Me.QuerySubConf(strTemp)
                If conf Is Nothing Then Return ""
            Else
                conf = Me
            End If
            Return conf.GetValue(arr(UBound(arr)))
        End Function

        ''' <summary>
        ''' Uses the first depth-0 line whose trimmed text before the first '=' matches strKey. The
        ''' value is everything after that '=', untrimmed: "Host = srv" returns " srv", and any
        ''' later '=' signs stay in the value.
        ''' </summary>
        Private Function GetValue(ByVal strKey As String) As String
            Dim arr() As String, str As String, iPos As Integer
            arr = Split(mstrText, vbCrLf)
            For Each str In arr
                iPos = str.IndexOf("=")
                If iPos <> -1 AndAlso Me.GetIndentLevel(str) = 0 Then
                    Dim strLeft As String
                    strLeft = str.Substring(0, iPos).Trim()
                    If strLeft.ToLower() = strKey.ToLower() Then Return str.Substring(iPos + 1)
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' The last segment names a list section inside the section given by the preceding
        ''' segments. A single segment names a list of this config.
        ''' </summary>
        Public Function QueryList(ByVal strPath As String) As ArrayList
            Dim conf As Config = Me, arr() As String, i As Integer, strTemp As String = ""
            strPath = Me.FixPath(strPath)
            arr = strPath.Split("/"c)
            For i = 0 To arr.Length - 2
                strTemp += "/" + arr(i)
            Next
            If arr.Length > 1 Then conf = Me.QuerySubConf(strTemp)
            If conf Is Nothing Then Return New ArrayList()
            Return conf.GetList(arr(UBound(arr)))
        End Function


        ''' <summary>
        ''' Finds the depth-0 line equal to strKey, then collects every following non-blank line,
        ''' trimmed, until the next non-blank depth-0 line; deeper nesting is flattened. Lines
        ''' "hosts", tab "a", tab "b", "port=1" give a and b. No match gives an empty list.
        ''' </summary>
        Public Function GetList(ByVal strKey As String) As ArrayList
            Dim al As New ArrayList(), i As Integer, str As String, blnInside As Boolean, arr() As String = Split(mstrText, vbCrLf)
            For i = 0 To arr.Length - 1
                str = arr(i)
                If Not blnInside Then
                    If Me.GetIndentLevel(str) > 0 Then Continue For
                    If str.Trim.ToLower() = strKey.ToLower() Then blnInside = True
                Else
                    If Me.GetIndentLevel(str) = 0 AndAlso str.Trim <> "" Then Exit For
                    str = str.Trim()
                    If str <> "" Then al.Add(str.Trim())
                End If
            Next
            Return al
        End Function

        ''' <summary>
        ''' Removing exactly one leading tab is what makes depth 0 mean a direct child inside a
        ''' section config. Lines are joined with vbCrLf, with no break after the last line.
        ''' </summary>
        Private Sub Append(ByVal strLine As String)
            If strLine.StartsWith(vbTab) Then strLine = strLine.Substring(1)
            If mstrText <> "" Then mstrText += vbCrLf
            mstrText += strLine
        End Sub

        ''' <summary>
        ''' Counts only leading tab characters, so leading spaces count as depth 0; Errors reports
        ''' such spaces.
        ''' </summary>
        Private Function GetIndentLevel(ByVal strLine As String) As Integer
            Dim chr As Char, chrArr() As Char, i As Integer, iLev As Integer
            chrArr = strLine.ToCharArray()
            For i = 0 To chrArr.Length - 1
                chr = chrArr(i)
                If chr = vbTab Then iLev = iLev + 1 _
                Else Exit For
            Next
            Return iLev
        End Function

    End Class

End Namespace
