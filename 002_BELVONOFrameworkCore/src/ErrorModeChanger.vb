''' <summary>
''' Sets the Windows error mode on construction and restores the previous mode on Dispose, so it is
''' meant to wrap a Using block.
''' </summary>
Public Structure ErrorModeChanger
    Implements IDisposable

    Private mOldMode As Integer
    Public Sub New(ByVal mode As ErrorModes)
        mOldMode = SetErrorMode(mode)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SetErrorMode(mOldMode)
    End Sub
    Private Declare Function SetErrorMode Lib "kernel32.dll" (ByVal intMode As Integer) As Integer
End Structure
