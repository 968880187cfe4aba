' Holds a byte count as a Long and shows it in 1024-based units. Each unit property reads and
' writes that one field by chaining through the next smaller unit. The string constructor parses a
' number with an optional kb, mb, gb or tb suffix into the same field.
Namespace Utility

    Public Class ByteConverter
        Private mbytes As Long

        Public Sub New()
            Me.New(0)
        End Sub

        Public Sub New(bytes As Long)
            Me.Bytes = bytes
        End Sub
        ''' <summary>
        ''' The text is lower-cased and trimmed, then split on whitespace; the first item is the
        ''' amount and only the second item, if present, is the unit. Example: "1.5 MB" sets
        ''' Megabytes to 1.5, which gives 1572864 bytes. A bare "2048" goes through CLng, and any
        ''' other unit throws.
        ''' </summary>
        Public Sub New(expr As String)
            Dim strAmt As String = "", strUnit As String = ""
            expr = expr.ToLower().Trim()
            Dim arr() As String = expr.Split()
            strAmt = arr(0)
            If arr.Length > 1 Then strUnit = arr(1)
            Select Case strUnit
                Case ""
                    Me.Bytes = CLng(strAmt)
                Case "kb"
                    Me.Kilobytes = CDbl(strAmt)
                Case "mb"
                    Me.Megabytes = CDbl(strAmt)
                Case "gb"
                    Me.Gigabytes = CDbl(strAmt)
                Case "tb"
                    Me.Terabytes = CDbl(strAmt)
                Case Else
                    Throw New Exception("Invalid unit: " + strUnit)
            End Select
        End Sub
        Public Shared Function GetInstance(bytes As Long) As ByteConverter
            Return New ByteConverter(bytes)
        End Function

        Public Property Bytes As Long
            Get
                Return mbytes
            End Get
            Set(value As Long)
                mbytes = value
            End Set
        End Property
        Public Property Kilobytes As Double
            Get
                Return mbytes / 1024.0
            End Get
            Set(value As Double)
                ' The Double product is narrowed to Long, so fractions of a byte are rounded away;
                ' 1.5 kilobytes stores 1536.
                mbytes = value * 1024
            End Set
        End Property
        Public Property Megabytes As Double
            Get
                Return Kilobytes / 1024
            End Get
            Set(value As Double)
                Kilobytes = value * 1024
            End Set
        End Property
        Public Property Gigabytes As Double
            Get
                Return Megabytes / 1024
            End Get
            Set(value As Double)
                Megabytes = value * 1024
            End Set
        End Property
        Public Property Terabytes As Double
            Get
                Return Gigabytes / 1024
            End Get
            Set(value As Double)
                Gigabytes = value * 1024
            End Set
        End Property
    End Class
End Namespace
