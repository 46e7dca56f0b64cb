' Starts prilaVik.exe through Fixture's StartHelper and talks to it as its caller does. One way is
' a command file that it answers in a result file; the other is the named pipe, which under Mono
' is a sequenced-packet Unix socket called otsipshelp in the PIPE_DIR folder. Each test ends the
' helper with "[EOF]" or with a connection that sends nothing, and AssertEnds then expects exit
' code 0.
Imports System.IO
Imports System.Net.Sockets
Imports Mono.Unix
Imports Xunit

''' <summary>prilaVik run as a program, as its caller starts it.</summary>
Public Class ProgramTests

    ''' <summary>Writes the command as the caller does, then waits for the answer.</summary>
    Private Shared Function AskByFile(ByVal strCommandFile As String, ByVal strResultFile As String, ByVal strCommand As String) As String
        ' Writing to a side name and then renaming it means the helper never finds a half-written
        ' command.
        File.WriteAllText(strCommandFile & ".new", strCommand & vbCrLf)
        File.Move(strCommandFile & ".new", strCommandFile)
        Dim oWatch As Stopwatch = Stopwatch.StartNew()
        ' The helper deletes the command file once it has answered; the wait is capped at 30
        ' seconds.
        Do While File.Exists(strCommandFile)
            Assert.True(oWatch.ElapsedMilliseconds < 30000, "no answer to " & strCommand)
            Threading.Thread.Sleep(50)
        Loop
        AskByFile = File.ReadAllText(strResultFile).TrimEnd()
        ' Deleted so that the next answer is not confused with this one.
        File.Delete(strResultFile)
    End Function

    Private Shared Function AskByPipe(ByVal strFolder As String, ByVal strCommand As String) As String
        Dim aAnswer(4095) As Byte
        ' Sequenced packets keep message bounds, so one Receive holds one whole answer of up to
        ' 4096 bytes; each connection carries one request.
        Using oClient As New Socket(AddressFamily.Unix, SocketType.Seqpacket, ProtocolType.Unspecified)
            oClient.Connect(New UnixEndPoint(Path.Combine(strFolder, "otsipshelp")))
            oClient.Send(Text.Encoding.ASCII.GetBytes(strCommand))
            Return Text.Encoding.ASCII.GetString(aAnswer, 0, oClient.Receive(aAnswer))
        End Using
    End Function

    Private Shared Sub WaitForPipe(ByVal strFolder As String)
        Dim oWatch As Stopwatch = Stopwatch.StartNew()
        Do Until File.Exists(Path.Combine(strFolder, "otsipshelp")) OrElse oWatch.ElapsedMilliseconds > 30000
            Threading.Thread.Sleep(50)
        Loop
        Threading.Thread.Sleep(200) ' the socket is made a moment before it listens
    End Sub

    <Fact>
    Sub AnswersThroughTheFilesNamedOnTheCommandLineInTheTempFolder()
        Dim strFolder As String = NewFolder()
        Dim strCommandFile As String = Path.Combine(strFolder, "my commands.txt")
        Dim strResultFile As String = Path.Combine(strFolder, "r.txt")
        ' The file name holds a space, so it is quoted, and the switches differ in case; with
        ' bTemp the names resolve in the temp folder, not in the working folder.
        Dim oHelper As Process = StartHelper(strFolder, "/cmd ""my commands.txt"" /RSLT r.txt", bTemp:=True)

        Assert.Equal("[OK]3", AskByFile(strCommandFile, strResultFile, "[EXECMD] Get-Mailbox"))
        Assert.Equal("[OK]End of File", AskByFile(strCommandFile, strResultFile, "[EOF]"))
        AssertEnds(oHelper)
    End Sub

    <Fact>
    Sub UsesTheDefaultFileNamesInTheCurrentFolderWithoutTemp()
        Dim strFolder As String = NewFolder()
        ' Without arguments the helper uses otsipshelpCMD and otsipshelpRSLT in its working
        ' folder.
        Dim oHelper As Process = StartHelper(strFolder, "")

        Assert.Equal("[OK]End of File", AskByFile(Path.Combine(strFolder, "otsipshelpCMD"), Path.Combine(strFolder, "otsipshelpRSLT"), "[EOF]"))
        AssertEnds(oHelper)
    End Sub

    <Fact>
    Sub TracesTheRunWhenTheIniAsksForIt()
        Dim strFolder As String = NewFolder()
        File.WriteAllText(Path.Combine(strFolder, "dBase.mdb"), "")
        ' The INI is read only when dBase.mdb exists, so both are written; the trace goes to
        ' prilaVik_Trace.log in LOGPATH.
        File.WriteAllText(Path.Combine(strFolder, "ExchangeCompress.ini"), "EventSinkLog = 1" & vbCrLf & "LOGPATH = " & strFolder & vbCrLf)
        Dim oHelper As Process = StartHelper(strFolder, "/CMD c.txt /RSLT r.txt")

        AskByFile(Path.Combine(strFolder, "c.txt"), Path.Combine(strFolder, "r.txt"), "[EOF]")
        AssertEnds(oHelper)

        Dim strTrace As String = File.ReadAllText(Path.Combine(strFolder, "prilaVik_Trace.log"))
        Assert.Contains(" MPSHelper - ProcessTxtFile" & vbLf, strTrace)
        Assert.Contains(" CTxtFileServer - Read - m_strBuffer = [EOF]" & vbLf, strTrace)
    End Sub

    <Fact>
    Sub AnswersOneRequestAConnectionThroughTheNamedPipe()
        Dim strFolder As String = NewFolder()
        Dim oHelper As Process = StartHelper(strFolder, "/PIPE '\\.\pipe\otsipshelp'")
        WaitForPipe(strFolder)

        Assert.Equal("[OK]3", AskByPipe(strFolder, "[EXECMD] Get-Mailbox"))
        Assert.Equal("[OK]GotRow", AskByPipe(strFolder, "[GETROW] 2"))
        ' The row chosen on the previous connection still holds, so the state outlives each
        ' connection.
        Assert.Equal("[OK]Cy", AskByPipe(strFolder, "[GETVAL] Name"))
        ' An answer longer than the pipe's buffer is cut to it.
        Dim strName As String = "Get-" & New String("x"c, 4000)
        Dim strAnswer As String = AskByPipe(strFolder, "[EXECMD] " & strName)
        Assert.StartsWith("[ERROR]The term '" & strName & "' is not", strAnswer)
        ' The error text runs past 4096 bytes and comes back cut to exactly that length.
        Assert.Equal(4096, strAnswer.Length)
        Assert.Equal("[OK]End of File", AskByPipe(strFolder, "[EOF]"))
        AssertEnds(oHelper)
    End Sub

    <Fact>
    Sub EndsWhenAPipeClientSendsNothing()
        Dim strFolder As String = NewFolder()
        Dim oHelper As Process = StartHelper(strFolder, "/PIPE '\\.\pipe\otsipshelp'")
        WaitForPipe(strFolder)

        ' Connecting and closing without sending anything makes the helper's read return 0, which
        ' ends it.
        Using oClient As New Socket(AddressFamily.Unix, SocketType.Seqpacket, ProtocolType.Unspecified)
            oClient.Connect(New UnixEndPoint(Path.Combine(strFolder, "otsipshelp")))
        End Using
        AssertEnds(oHelper)
    End Sub

End Class
