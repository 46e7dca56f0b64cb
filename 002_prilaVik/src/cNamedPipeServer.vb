''' <summary>
''' Serves requests over a Windows named pipe through a fixed byte buffer. Open creates a duplex,
''' message-mode pipe and gives its handle to a FileReader.CFileReader. Read waits for a client to
''' connect and fills m_chrBuffer. Write sends m_iRequestCount bytes back, flushes and disconnects.
''' Calls therefore go Open, then Read and Write pairs, then Close. strBuffer converts between the
''' byte buffer and a string at one character per byte, and m_bEOF is set once a read returns no
''' bytes.
''' </summary>
Public Class CNamedPipeServer

    Const cstrPipeName As String = "\\.\pipe\otsipshelp"
    Const ciBufferSize As Short = 4096
    Private m_hPipe As Integer
    Private m_strBuffer As String
    Private m_objFileReader As FileReader.CFileReader

    Public m_strPipeName As String
    ''' <summary>
    ''' The upper bound ciBufferSize gives 4097 bytes, but the code only uses indices up to
    ''' ciBufferSize - 1.
    ''' </summary>
    Public m_chrBuffer(ciBufferSize) As Byte
    Public m_iRequestCount As Integer
    Public m_iCount As Integer
    Public m_bEOF As Boolean
    Public m_bOpen As Boolean = False

    Public Sub New()

        m_strPipeName = cstrPipeName

    End Sub

    Sub Open()

        goDebug.lPrint("CNamedPipeServer - Open", 20)

        Dim intOpenPipeMode As Integer
        Dim intPipeMode As Integer

        m_objFileReader = New FileReader.CFileReader()

        intOpenPipeMode = PIPE_ACCESS_DUPLEX Or FILE_FLAG_WRITE_THROUGH
        intPipeMode = PIPE_READMODE_MESSAGE Or PIPE_TYPE_MESSAGE
        ' Allows up to 10 instances, with 4096-byte in and out buffers and a 10000 ms default
        ' timeout; passing Nothing as security attributes takes the default security.
        m_hPipe = CreateNamedPipe(m_strPipeName, intOpenPipeMode, intPipeMode, 10, ciBufferSize, ciBufferSize, 10000, Nothing)
        m_objFileReader.m_Handle = m_hPipe
        m_bOpen = True
        m_bEOF = False

    End Sub

    Sub InitBuffer()

        Dim lCount As Integer

        For lCount = 0 To ciBufferSize - 1
            m_chrBuffer(lCount) = 0
        Next lCount

    End Sub

    ''' <summary>
    ''' Get builds the string from the first m_iCount bytes. Set clears the buffer, copies at most
    ''' 4096 characters, and leaves their count in m_iRequestCount, which sizes the next Write;
    ''' setting "OK" stores bytes 79 and 75 with a count of 2.
    ''' </summary>
    Property strBuffer() As String

        Get

            Dim lCount As Integer

            m_strBuffer = ""

            For lCount = 0 To m_iCount - 1
                m_strBuffer = m_strBuffer & Chr(m_chrBuffer(lCount))
            Next

            Return m_strBuffer

        End Get
        Set(ByVal sValue As String)

            Dim lCount As Integer

            InitBuffer()

            m_strBuffer = sValue

            m_iRequestCount = Len(m_strBuffer)

            If m_iRequestCount > ciBufferSize Then
                m_iRequestCount = ciBufferSize
            End If

            For lCount = 0 To m_iRequestCount - 1
                m_chrBuffer(lCount) = Asc(Mid$(m_strBuffer, lCount + 1, 1))
            Next

        End Set

    End Property

    Sub Read()

        goDebug.lPrint("CNamedPipeServer - Read", 20)

        Dim iReturnCode As Integer

        InitBuffer()

        ' connect the pipe
        iReturnCode = ConnectNamedPipe(m_hPipe, 0)

        ' A request count of zero means read up to the full buffer.
        If m_iRequestCount = 0 Then
            m_iRequestCount = ciBufferSize
        End If

        m_iCount = m_iRequestCount

        If m_iRequestCount > ciBufferSize Then
            m_iRequestCount = ciBufferSize
        End If

        ' The returned byte count replaces m_iCount, so the strBuffer getter only sees what was
        ' actually read.
        m_iCount = m_objFileReader.Read(m_chrBuffer, m_iRequestCount)

        If m_iCount = 0 Then
            m_bEOF = True
        End If

    End Sub

    Sub Write()

        goDebug.lPrint("CNamedPipeServer - Write", 20)

        Dim iReturnCode As Integer

        ' Sends m_iRequestCount bytes, so strBuffer should be set first; otherwise the length left
        ' by Read, up to 4096, is used.
        m_iCount = m_objFileReader.Write(m_chrBuffer, m_iRequestCount)

        ' FlushBuffer
        iReturnCode = FlushFileBuffers(m_hPipe)

        ' disconnect the pipe
        iReturnCode = DisconnectNamedPipe(m_hPipe)

    End Sub

    Sub Close()

        goDebug.lPrint("CNamedPipeServer - Write", 20)

        m_objFileReader = Nothing
        ' Releases the pipe handle created in Open; the object must be opened again before reuse.
        CloseHandle(m_hPipe)

    End Sub

End Class
