#Region " Enums "
#Region " Enum ErrorModes "
''' <summary>
''' The process's error mode.
''' </summary>
''' <remarks>When an application runs, it inherits the error mode from its parent process.
''' By default, the child process does not display a dialog box if it cannot find a DLL file or some other system-detected error.
''' And then, it will send a critical error message to the system error handler if it can't find a DLL file or some other system-detected error.
''' If you want to change the current SetErrorMode you can and that change will be inherited by child processes,
''' but you can't change the error mode of another running process.</remarks>
<Flags()> _
Public Enum ErrorModes As Integer
    ''' <summary>
    ''' These are bit flags to be combined with Or. Default_ is zero, so test for it by
    ''' equality: HasFlag(Default_) is True for every value.
    ''' </summary>
    Default_ = &H0
    FailCriticalErrors = &H1
    NoGpFaultErrorBox = &H2
    NoAlignmentFaultExcept = &H4
    'SEM_NOOPENFILEERRORBOX Microsoft Windows 2000 or later:  If a file cannot be opened, do not display the Open File dialog box. Instead, the error is returned to the calling process.
    NoOpenFileErrorBox = &H8000
End Enum
#End Region
#End Region
