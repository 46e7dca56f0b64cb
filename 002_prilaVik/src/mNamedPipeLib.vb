''' <summary>
''' Declares the kernel32 functions and flag constants used to create, connect, read, write, flush,
''' disconnect and close named pipes, with every handle passed as an Integer.
''' </summary>
Module MNamedPipeLib

    ''' <summary>
    ''' The "A" alias marshals the pipe name as an ANSI string.
    ''' </summary>
    Declare Function CreateNamedPipe Lib "kernel32" Alias "CreateNamedPipeA" (ByVal lpName As String, ByVal dwOpenMode As Integer, ByVal dwPipeMode As Integer, ByVal nMaxInstances As Integer, ByVal nOutBufferSize As Integer, ByVal nInBufferSize As Integer, ByVal nDefaultTimeOut As Integer, ByVal lpSecurityAttributes As System.IntPtr) As Integer
    Declare Function ConnectNamedPipe Lib "kernel32" (ByVal hNamedPipe As Integer, ByVal lpOverlapped As Integer) As Integer
    Declare Function DisconnectNamedPipe Lib "kernel32" (ByVal hNamedPipe As Integer) As Integer
    Declare Function WriteFile Lib "kernel32" (ByVal hFile As Integer, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer
    Declare Auto Function ReadFile Lib "kernel32" (ByVal hFile As Integer, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As Integer) As Integer
    Declare Function FlushFileBuffers Lib "kernel32" (ByVal hFile As Integer) As Integer
    Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    Public Const FILE_ATTRIBUTE_NORMAL As Short = &H80S
    Public Const FILE_FLAG_NO_BUFFERING As Integer = &H20000000
    ''' <summary>
    ''' The hex literal is the Integer -2147483648, which has the same bit pattern as the Win32 flag
    ''' and can be combined with Or.
    ''' </summary>
    Public Const FILE_FLAG_WRITE_THROUGH As Integer = &H80000000
    ''' <summary>
    ''' The value 3 sets both the inbound and the outbound access bits, so one handle serves reading
    ''' and writing.
    ''' </summary>
    Public Const PIPE_ACCESS_DUPLEX As Short = &H3S
    Public Const PIPE_READMODE_MESSAGE As Short = &H2S
    Public Const PIPE_READMODE_BYTE As Short = &H0S
    Public Const PIPE_TYPE_MESSAGE As Short = &H4S
    Public Const PIPE_TYPE_BYTE As Short = &H0S
    Public Const PIPE_WAIT As Short = &H0S
    ''' <summary>
    ''' -1 widens to the Integer -1, so it can be compared directly with the handle CreateNamedPipe
    ''' returns.
    ''' </summary>
    Public Const INVALID_HANDLE_VALUE As Short = -1

End Module
