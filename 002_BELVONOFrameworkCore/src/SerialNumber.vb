''' <summary>
''' Performs data and checksumming functions.
''' </summary>
Public Class SerialNumber
    ' Force use of parameterized constructor
    Protected Sub New()
        ' Parameterless constructor not allowed
    End Sub
    ''' <summary>
    ''' The year is stored before the format check. A string that is not 16 digits or upper-case
    ''' letters throws FormatException, so an instance built here can index positions 0 to 15.
    ''' </summary>
    Public Sub New(sn As String, year As Integer)
        myear = year
        SetSerialNumber(sn)
        DemandCorrectFormat()
    End Sub
    Public Const EPOCH As Integer = 2011
    Private CHARACTER_SET As String() = New String() {"L1EW", "G0YP", "QR6V", "AFS4", "8JNB", "MDH7", "CTU9", "OIZ3", "2KX5"}

    ' internal data
    Protected msn As Byte() = New Byte(15) {}
    Protected myear As Integer?

    Public ReadOnly Property Year As Integer?
        Get
            Return myear
        End Get
    End Property

    Protected Sub SetYear(ByVal year As Integer)
        myear = year
    End Sub
    ''' <summary>
    ''' Convert the serial number to a byte array and add Step 1 (remove dashes, make uppercase)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Sub SetSerialNumber(sn As String)
        Dim charEncoder As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding()

        'Step 1: Remove dashes from the serial number and make sure it is in upper case
        sn = sn.ToUpper().Replace("-", "").Trim()

        ' ASCIIEncoding turns a non-ASCII character into '?' (63), which is outside the digit
        ' and letter ranges and so fails IsFormatValid.
        SetSerialNumber(charEncoder.GetBytes(sn))

    End Sub
    ''' <summary>
    ''' Set the serial number from a byte array
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Sub SetSerialNumber(sn As Byte())
        msn = sn
    End Sub
    ''' <summary>
    ''' CharacterSet (Base32 table) array, rotated based on year
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private mcharSet As String() = Nothing
    Protected ReadOnly Property CharacterSet As String()
        Get
            If mcharSet Is Nothing Then
                ' The array is cloned so that rotating it leaves CHARACTER_SET unrotated. The
                ' result is cached on first read.
                mcharSet = CHARACTER_SET.Clone()

                Rotate(mcharSet, Rotations)
            End If
            Return mcharSet
        End Get
    End Property
    ''' <summary>
    ''' Overall validation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property IsValid As Boolean
        Get
            Return IsFormatValid AndAlso IsSequenceValid
        End Get
    End Property
    Protected Sub DemandCorrectFormat()
        If Not IsFormatValid Then Throw New FormatException("Invalid format " & ToString())
    End Sub
    ''' <summary>
    ''' Check that the serial number has 16 chars that are digits or upper case letters
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsFormatValid As Boolean
        Get
            'Make sure there are 16 chars
            If msn.Length <> 16 Then Return False

            'Each character should be between 0 and 9 or A and Z
            Dim i As Integer, b As Byte
            For i = 0 To msn.Length - 1
                b = msn(i)
                If Not IsInRange(b) Then Return False
            Next

            Return True
        End Get
    End Property
    ''' <summary>
    ''' Check that the checksums are valid
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsSequenceValid As Boolean
        Get
            Dim sequenceArray As Integer() = Me.Sequences
            Dim checksum As Integer = msn(sequenceArray(0))
            Dim i, af As Integer
            Dim sequence As Integer
            ' Runs from 0 to 8 for the 10 entries in Sequences, which matches the 9 flags in
            ' NumberChecks.
            For i = 0 To sequenceArray.Length - 2
                Dim b As Byte = msn(i)
                Dim numberCheck = NumberChecks(i)
                ' Each step uses the character at the previous sequence position to predict
                ' the group the character at the next position must belong to.
                sequence = Sequences(i + 1)
                '--------------------------------------------------
                ' Calculate the checksum aka anticipated character
                '--------------------------------------------------

                'Abort if this is not a valid character
                If Not IsInRange(b) Then Return False

                'Get the index in the Base32 char set for this character
                af = GetCodeIndex(numberCheck, checksum)

                '-------------------------------------------------------------
                ' Check for the next sequence to see if it matches
                ' the anticipated value (checksum)
                '-------------------------------------------------------------

                ' Set checksum to specified value from this sequence
                checksum = msn(sequence)

                'Abort if the checksum doesn't match what we expected
                If CharacterSet(af).IndexOf(Chr(checksum)) = -1 Then
                    Return False
                End If
            Next

            Return True
        End Get
    End Property

    ' Returns the index in the base 32 table
    Protected Function GetCodeIndex(numberCheck As Boolean, b As Byte) As Integer

        Dim i As Integer
        ' Only digits 1 to 9 (49 to 57) take the number path. For example, '7' (55) gives 6.
        If numberCheck AndAlso (b >= 49 AndAlso b <= 57) Then
            i = 1
        Else
            i = 0
        End If

        If i = 1 Then
            Return b - 49
        End If
        ' The result is always 0 to 8, one of the 9 groups. For example, 'A' (65) gives 2 and
        ' '0' (48) gives 3.
        Return b Mod 9

    End Function

    ' Find out if the serial number chars are in a proper range
    Protected Function IsInRange(b As Byte) As Boolean
        Dim inRange As Boolean = False
        For Each ba As Byte() In Ranges()
            ' rangeList has three slots and the third stays Nothing, so null entries are
            ' skipped.
            If ba IsNot Nothing AndAlso ((b >= ba(0)) And (b <= ba(1))) Then
                inRange = True
                Exit For
            End If
        Next
        Return inRange
    End Function
    Protected Function Ranges() As Array
        Dim rangeList As Array() = New Array(2) {}
        ' ASCII '0' to '9'.
        rangeList(0) = New Byte() {48, 57}
        ' ASCII 'A' to 'Z'.
        rangeList(1) = New Byte() {65, 90}
        Return rangeList
    End Function
    ''' <summary>
    ''' The cyclic redundancy check
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected ReadOnly Property RandomCharacterPositions() As Integer()
        Get
            Return New Integer() {1, 2, 7, 9, 12, 14}
        End Get
    End Property
    ''' <summary>
    ''' Based on the cyclic redundancy check, determines the starting checksum.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected ReadOnly Property Start As Integer
        Get
            Dim sum As Integer = 0
            Dim i As Integer
            For Each i In RandomCharacterPositions
                sum += msn(i)
            Next

            ' sum Mod 10 is 0 to 9, so Start is always one of the ten values handled in
            ' Sequences and NumberChecks. For example, six 'A' characters give 390, then 0,
            ' then 3.
            Return Positions(sum Mod 10)
        End Get
    End Property
    Private ReadOnly Property Positions As Integer()
        Get
            Return New Integer() {3, 0, 11, 4, 15, 6, 8, 13, 10, 5}
        End Get
    End Property
    ''' <summary>
    ''' Describes the arrangement of the characters
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected ReadOnly Property Sequences As Integer()
        Get
            ' Every list holds the 10 positions {0,3,4,5,6,8,10,11,13,15} and begins with
            ' Start.
            Select Case Start
                Case 0
                    Return {0, 11, 8, 15, 4, 3, 10, 6, 13, 5}
                Case 3
                    Return {3, 10, 5, 13, 6, 0, 11, 4, 8, 15}
                Case 4
                    Return {4, 15, 11, 8, 0, 6, 3, 13, 5, 10}
                Case 5
                    Return {5, 6, 13, 10, 3, 15, 4, 11, 8, 0}
                Case 6
                    Return {6, 0, 4, 13, 10, 15, 5, 8, 3, 11}
                Case 8
                    Return {8, 15, 3, 0, 13, 11, 4, 5, 10, 6}
                Case 10
                    Return {10, 8, 5, 0, 15, 11, 3, 13, 6, 4}
                Case 11
                    Return {11, 15, 10, 8, 13, 6, 4, 5, 0, 3}
                Case 13
                    Return {13, 4, 0, 5, 3, 11, 15, 8, 10, 6}
                Case 15
                    Return {15, 3, 6, 4, 8, 0, 10, 11, 5, 13}

                Case Else
                    Throw New Exception("Invalid start value: " & Start)

            End Select
        End Get
    End Property
    ''' <summary>
    ''' Describe which bytes represent numbers rather than letters
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected ReadOnly Property NumberChecks As Boolean()
        Get
            ' Each flag tells GetCodeIndex whether a digit at that step maps by its value
            ' rather than by Mod 9.
            Select Case Start
                Case 0
                    Return New Boolean() {True, False, True, False, True, False, True, False, True}
                Case 3
                    Return New Boolean() {False, True, False, False, True, True, False, True, False}
                Case 4
                    Return New Boolean() {False, False, False, False, False, False, False, False, False}
                Case 5
                    Return New Boolean() {False, True, True, False, True, False, False, True, False}
                Case 6
                    Return New Boolean() {True, True, False, True, True, False, False, True, False}
                Case 8
                    Return New Boolean() {False, False, True, False, False, True, True, True, True}
                Case 10
                    Return New Boolean() {True, True, True, True, True, True, True, True, True}
                Case 11
                    Return New Boolean() {False, False, False, True, True, True, False, False, False}
                Case 13
                    Return New Boolean() {True, True, True, False, False, False, True, True, True}
                Case 15
                    Return New Boolean() {False, True, True, True, False, True, False, False, False}

                Case Else
                    Throw New Exception("Invalid start value: " & Start)

            End Select
        End Get
    End Property
    ''' <summary>
    ''' Describes rotations of characters for each letter 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected ReadOnly Property Rotations As Integer
        Get
            Dim n As Integer = CHARACTER_SET.Length

            ' Years before EPOCH get no rotation.
            Return If(Year < EPOCH, 0, (Year - EPOCH) Mod n)
        End Get
    End Property
    ''' <summary>
    ''' Rotate an array, that is, move the first NUMBER elements to the end of the array.  The overall order remains unchanged.
    ''' </summary>
    ''' <param name="arr">An array to be rotated</param>
    ''' <param name="number">Number of elements to move to the end of the array</param>
    Private Shared Sub Rotate(arr As Object(), Optional number As Integer = 1)
        If number = 0 Then
            ' No need to rotate
            Return
        ElseIf number < 0 Or number >= arr.Length Then
            ' A value equal to the length would be a full turn and is rejected, not treated as
            ' 0.
            Throw New ArgumentOutOfRangeException("number", number, "Invalid value for 'number': " & number)
        End If
        Dim l As Integer = arr.Length
        ' Keeps the first number elements, since the shifting loop overwrites them before they
        ' are moved to the end.
        Dim rotationReservedMemory As Object() = New Object(number - 1) {}
        Dim y As Integer = 0
        For x As Integer = 0 To arr.Length - 1
            If x < number Then
                rotationReservedMemory(x) = arr(x)
            End If
            ' Rotates in place. For example, {a,b,c,d} with number 1 becomes {b,c,d,a}.
            If (arr.Length - 1 - number) >= x Then
                arr(x) = arr(x + number)
            Else
                arr(x) = rotationReservedMemory(y)
                y = y + 1
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adds step to add dashes every 4 characters
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        ' Step 9: Add dashes every 4 characters
        Dim b As System.Text.StringBuilder = New System.Text.StringBuilder
        Dim c As Char

        For i As Integer = 0 To msn.Length - 1
            c = Chr(msn(i))
            ' A dash goes before indexes 4, 8 and 12, so 16 characters become
            ' XXXX-XXXX-XXXX-XXXX.
            If i > 0 AndAlso i Mod 4 = 0 Then
                b.Append("-")
            End If
            b.Append(c)
        Next i

        Return b.ToString()
    End Function


End Class
