' Runs a helper that answers bracket-tagged requests ([EXECMD], [GETROW], [GETVAL], [EOF]), either
' over a named pipe or by reading a command file and writing a result file. Main builds the shared
' module objects in Init, reads the switches to pick the transport, runs one request/reply loop,
' then drops everything in Cleanup. In each loop pass, the server reads a request into its buffer.
' The dispatcher then parses and runs it against the single shared g_objPS and writes an [OK] or
' [ERROR] reply back into that same buffer for the server to send. Only [EXECMD] reinitialises
' g_objPS, so row and value requests act on whatever the last execute left.
Option Explicit On

Module MPSHelper

    Public g_objPipeServer As CNamedPipeServer
    Public g_objTxtFileServer As CTxtFileServer
    Public g_objPS As CPSCommand
    ''' <summary>
    ''' Selects the transport: True for named pipe, False for text files; the last /PIPE, /CMD or
    ''' /RSLT switch that has a value after it decides.
    ''' </summary>
    Public g_bNamedPipe As Boolean
    Public goDebug As CDebug
    Public goEnv As CEnv

    Sub Main()

        Init()

        ProcessCommandLine()

        If g_bNamedPipe = True Then
            ProcessNamedPipe()
        Else
            ProcessTxtFile()
        End If

        Cleanup()

    End Sub

    Sub Init()

        ' Text-file mode is the default until ProcessCommandLine sees /PIPE.
        g_bNamedPipe = False

        ' Debug and environment objects that already exist are kept as they are.
        If goDebug Is Nothing Then
            goDebug = New CDebug
        End If

        If goEnv Is Nothing Then
            goEnv = New CEnv
            goEnv.Init()
            goDebug.strLogPath = goEnv.m_strLogPath
            If goEnv.m_bEventSinkLog Then
                goDebug.m_lLogLevel = 99
            End If
        End If

        g_objPipeServer = New CNamedPipeServer
        g_objTxtFileServer = New CTxtFileServer
        g_objPS = New CPSCommand

    End Sub

    Sub ProcessCommandLine()

        Dim lIdx As Integer
        Dim lUBound As Integer
        Dim strCurrentArg As String
        Dim aCmd() As String

        Call goDebug.lPrint("MPSHelper - ProcessCommandLine", 20)

        ' GetCommandLine fills entries from index 1, so index 0 never holds a switch.
        aCmd = GetCommandLine()

        lUBound = UBound(aCmd)

        ' A switch takes its value from the next entry and is ignored when it is last; that value
        ' is also tested as a switch on the next pass. With /CMD in.txt /PIPE p, pipe mode wins
        ' because /PIPE comes last.
        For lIdx = 0 To lUBound

            strCurrentArg = UCase(aCmd(lIdx))

            Select Case strCurrentArg

                Case "/PIPE"
                    If lIdx + 1 <= lUBound Then
                        g_bNamedPipe = True
                        g_objPipeServer.m_strPipeName = aCmd(lIdx + 1)
                    End If

                Case "/CMD"
                    If lIdx + 1 <= lUBound Then
                        g_bNamedPipe = False
                        g_objTxtFileServer.m_strFileIn = aCmd(lIdx + 1)
                    End If

                Case "/RSLT"
                    If lIdx + 1 <= lUBound Then
                        g_bNamedPipe = False
                        g_objTxtFileServer.m_strFileOut = aCmd(lIdx + 1)
                    End If

            End Select

        Next

    End Sub

    Sub ProcessNamedPipe()

        Call goDebug.lPrint("MPSHelper - ProcessNamedPipe", 20)
        ' The pipe is opened and its buffer prepared before the first Read, and the request
        ' counter is cleared before every Read.
        g_objPipeServer.Open()
        g_objPipeServer.InitBuffer()
        g_objPipeServer.m_iRequestCount = 0

        g_objPipeServer.Read()
        ' An [EOF] request sets m_bEOF inside the dispatcher, yet its reply is still written
        ' before the loop ends and no further Read happens.
        Do While g_objPipeServer.m_bEOF = False

            ProcessClientCommand()
            g_objPipeServer.Write()
            If g_objPipeServer.m_bEOF = False Then
                g_objPipeServer.m_iRequestCount = 0
                g_objPipeServer.Read()
            End If

        Loop

    End Sub

    Sub ProcessTxtFile()

        Call goDebug.lPrint("MPSHelper - ProcessTxtFile", 20)
        g_objTxtFileServer.Init()
        g_objTxtFileServer.Open()
        g_objTxtFileServer.InitBuffer()

        g_objTxtFileServer.Read()
        Do While g_objTxtFileServer.m_bEOF = False

            ProcessClientTextCommand()

            g_objTxtFileServer.Write()

            If g_objTxtFileServer.m_bEOF = False Then
                g_objTxtFileServer.Read()
            End If

        Loop

    End Sub

    Sub ProcessClientCommand()

        Dim lIdx As Integer
        Dim lLen As Integer
        Dim strClientText As String
        Dim strParam As String
        Dim strResult As String

        strClientText = g_objPipeServer.strBuffer
        strParam = ""
        ' Uses the character count the pipe reported for this request, not the buffer length.
        lLen = g_objPipeServer.m_iCount

        ' Splits at the first ']': the command is everything up to and including it, upper-cased,
        ' and the parameter is the trimmed rest. For "[execmd] Get-Process", lIdx is 8, the
        ' command becomes "[EXECMD]" and the parameter "Get-Process". Without any ']' the whole
        ' text is compared unchanged and case-sensitively.
        lIdx = InStr(strClientText, "]")
        If lIdx Then
            ' A ']' in the last position leaves the parameter empty; passing lLen as Mid's length
            ' just stops at the end of the string.
            If lIdx < lLen Then
                strParam = Trim(Mid(strClientText, lIdx + 1, lLen))
            Else
                strParam = ""
            End If
            strClientText = UCase(Left(strClientText, lIdx))
        End If

        Select Case strClientText

            Case "[GETROW]"

                ' CInt needs numeric text: "3" passes 3, while empty or non-numeric text makes
                ' CInt throw.
                g_objPS.GetPSObject(CInt(strParam))
                If g_objPS.m_iError = 0 Then
                    g_objPipeServer.strBuffer = "[OK]GotRow"
                Else
                    g_objPipeServer.strBuffer = "[ERROR]" & g_objPS.m_strError
                End If

            Case "[GETVAL]"
                strResult = g_objPS.strPSObjectValue(strParam)
                If g_objPS.m_iError = 0 Then
                    g_objPipeServer.strBuffer = "[OK]" & strResult
                Else
                    g_objPipeServer.strBuffer = "[ERROR]" & g_objPS.m_strError
                End If

            Case "[EXECMD]"

                g_objPS.Init()
                g_objPS.ExecPSCommand(strParam)
                If g_objPS.m_iError = 0 Then
                    ' Str puts a space before non-negative numbers, so Trim turns " 3" into "3"
                    ' and the reply reads "[OK]3".
                    g_objPipeServer.strBuffer = "[OK]" & Trim(Str(g_objPS.m_iResultCount))
                Else
                    g_objPipeServer.strBuffer = "[ERROR]" & g_objPS.m_strError
                End If

            Case "[EOF]"
                g_objPipeServer.m_bEOF = True
                g_objPipeServer.strBuffer = "[OK]End of File"

            Case Else
                g_objPipeServer.strBuffer = "[ERROR]Invalid Server Command"

        End Select

    End Sub

    Sub ProcessClientTextCommand()

        Dim lIdx As Integer
        Dim lLen As Integer
        Dim strClientText As String
        Dim strParam As String
        Dim strResult As String

        strClientText = g_objTxtFileServer.strBuffer
        strParam = ""
        ' Length is the whole buffer here; apart from that, parsing and replies match
        ' ProcessClientCommand.
        lLen = Len(strClientText)

        lIdx = InStr(strClientText, "]")
        If lIdx Then
            If lIdx < lLen Then
                strParam = Trim(Mid(strClientText, lIdx + 1, lLen))
            Else
                strParam = ""
            End If
            strClientText = UCase(Left(strClientText, lIdx))
        End If

        Select Case strClientText

            Case "[GETROW]"

                g_objPS.GetPSObject(CInt(strParam))
                If g_objPS.m_iError = 0 Then
                    g_objTxtFileServer.strBuffer = "[OK]GotRow"
                Else
                    g_objTxtFileServer.strBuffer = "[ERROR]" & g_objPS.m_strError
                End If

            Case "[GETVAL]"
                strResult = g_objPS.strPSObjectValue(strParam)
                If g_objPS.m_iError = 0 Then
                    g_objTxtFileServer.strBuffer = "[OK]" & strResult
                Else
                    g_objTxtFileServer.strBuffer = "[ERROR]" & g_objPS.m_strError
                End If

            Case "[EXECMD]"

                g_objPS.Init()
                g_objPS.ExecPSCommand(strParam)
                If g_objPS.m_iError = 0 Then
                    g_objTxtFileServer.strBuffer = "[OK]" & Trim(Str(g_objPS.m_iResultCount))
                Else
                    g_objTxtFileServer.strBuffer = "[ERROR]" & g_objPS.m_strError
                End If

            Case "[EOF]"
                g_objTxtFileServer.m_bEOF = True
                g_objTxtFileServer.strBuffer = "[OK]End of File"

            Case Else
                g_objTxtFileServer.strBuffer = "[ERROR]Invalid Server Command"

        End Select

    End Sub

    Sub Cleanup()

        ' Only the references are cleared; no Close call is made here.
        g_objPipeServer = Nothing
        g_objTxtFileServer = Nothing
        g_objPS = Nothing
        goDebug = Nothing
        goEnv = Nothing

    End Sub

    ''' <summary>
    ''' Splits Command() into arguments at spaces and tabs, with double quotes grouping text and
    ''' being dropped themselves. Arguments are stored from index 1, so the upper bound equals the
    ''' argument count. At most MaxArgs arguments are kept (10 when 0 is passed), and the scan stops
    ''' at the first one beyond that.
    ''' </summary>
    Function GetCommandLine(Optional ByVal MaxArgs As Integer = 0) As String()

        Dim aArgs(10) As String

        If MaxArgs = 0 Then
            MaxArgs = 10
        End If

        ReDim aArgs(MaxArgs)

        Dim bInQuote As Boolean
        Dim strChar, strCmdLine, lCmdLnLen
        Dim lIdx, bInArg
        Dim lNumArgs As Object = 0

        bInArg = False

        strCmdLine = Command()
        lCmdLnLen = Len(strCmdLine)

        For lIdx = 1 To lCmdLnLen

            strChar = Mid(strCmdLine, lIdx, 1)

            ' An opening quote always starts a new argument, even in the middle of unquoted text,
            ' so ab"cd" gives "ab" and "cd". A closing quote leaves bInArg set, so text right
            ' after it joins the same argument.
            If strChar = """" Then
                If bInQuote Then
                    bInQuote = False
                Else
                    bInQuote = True
                    If lNumArgs = MaxArgs Then
                        Exit For
                    End If
                    lNumArgs = lNumArgs + 1
                    bInArg = True
                End If
            ElseIf (strChar <> " " And strChar <> vbTab) Or bInQuote Then
                If Not bInArg Then
                    If lNumArgs = MaxArgs Then
                        Exit For
                    End If
                    lNumArgs = lNumArgs + 1
                    bInArg = True
                End If
                aArgs(lNumArgs) = aArgs(lNumArgs) & strChar
            Else
                bInArg = False
            End If

        Next

        ' Shrinks the array to the used entries: for /PIPE "my pipe", lNumArgs is 2, giving an
        ' unset entry 0, "/PIPE" and "my pipe". An empty command line leaves just the unset entry
        ' 0.
        ReDim Preserve aArgs(lNumArgs)

        GetCommandLine = aArgs

    End Function

End Module
