' Runs MPSHelper's command handling in this process. Ask writes the command into
' g_objTxtFileServer.strBuffer, calls ProcessClientTextCommand and reads the answer from the same
' buffer; each answer starts with "[OK]" or "[ERROR]". The constructor points PS_SNAPIN_DATA at a
' new three-row Mailbox.csv and renews the shared objects, so no results carry over between tests.
Imports Xunit

''' <summary>The commands, through MPSHelper's own procedures as Main joins them.</summary>
Public Class CommandTests

    Public Sub New()
        Environment.SetEnvironmentVariable("PS_SNAPIN_DATA", NewFolder())
        goDebug = New CDebug
        g_objTxtFileServer = New CTxtFileServer
        g_objPS = New CPSCommand
    End Sub

    Private Shared Function Ask(ByVal strCommand As String) As String
        g_objTxtFileServer.strBuffer = strCommand
        ProcessClientTextCommand()
        Return g_objTxtFileServer.strBuffer
    End Function

    <Fact>
    Sub ExecmdRunsTheCommandAndCountsTheResults()
        Assert.Equal("[OK]3", Ask("[EXECMD] Get-Mailbox"))
        Assert.Equal("[OK]1", Ask("[EXECMD] Get-Mailbox -Name 'Ann Lee'"))
        Assert.StartsWith("[ERROR]The term 'Get-Nothing' is not recognized", Ask("[EXECMD] Get-Nothing"))
    End Sub

    <Fact>
    Sub GetrowAndGetvalReadTheResults()
        Ask("[EXECMD] Get-Mailbox")

        ' Rows count from 0, so row 1 of Ann Lee, Bob and Cy is Bob.
        Assert.Equal("[OK]GotRow", Ask("[GETROW] 1"))
        Assert.Equal("[OK]Bob", Ask("[GETVAL] Name"))
        Assert.StartsWith("[ERROR]", Ask("[GETVAL] NoSuch"))
        ' The failed GETVAL keeps the row already chosen, so DB2 is still read.
        Assert.Equal("[OK]DB2", Ask("[GETVAL] Database"))

        ' A failed command leaves nothing of the one before to read.
        Ask("[EXECMD] Get-Nothing")
        Assert.StartsWith("[ERROR]", Ask("[GETVAL] Name"))
        Assert.StartsWith("[ERROR]", Ask("[GETROW] 0"))

        Ask("[EXECMD] Get-Mailbox")
        ' Three rows are numbered 0 to 2, so 5 is out of range.
        Assert.StartsWith("[ERROR]", Ask("[GETROW] 5"))
    End Sub

    <Fact>
    Sub SplitsTheCommandFromItsParameterIgnoringCaseAndBlanks()
        Ask("[EXECMD] Get-Mailbox")

        Assert.Equal("[OK]GotRow", Ask("[getrow]   2  "))
        ' No space is needed after the bracket, and row 2, chosen by the previous command, is Cy
        ' in DB3.
        Assert.Equal("[OK]DB3", Ask("[GetVal]Database"))
    End Sub

    <Fact>
    Sub EofEndsAndAnythingElseIsInvalid()
        Assert.Equal("[ERROR]Invalid Server Command", Ask("[HELLO] there"))
        Assert.Equal("[ERROR]Invalid Server Command", Ask("EXECMD Get-Mailbox"))
        Assert.False(g_objTxtFileServer.m_bEOF)

        Assert.Equal("[OK]End of File", Ask("[eof]"))
        Assert.True(g_objTxtFileServer.m_bEOF)
    End Sub

    <Fact>
    Sub ReportsAnErrorBeforeThereAreResultsToRead()
        Assert.StartsWith("[ERROR]", Ask("[GETROW] 0"))

        g_objPS = New CPSCommand
        Assert.StartsWith("[ERROR]", Ask("[GETVAL] Name"))
    End Sub

End Class

Public Class ConversionTests

    <Fact>
    Sub BitShiftRightDropsTheBitsShiftedOut()
        ' 7 is binary 111; shifted right once it becomes 011, which is 3.
        Assert.Equal(3, BitShiftRight(7, 1))
    End Sub

End Class
