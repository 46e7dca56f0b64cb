' Drives CECNEventSink2007 and CECNLog in this process. NewDatabase gives each test a fresh folder
' and fresh shared objects, and EventInfo plays the store's event info. Transactions lists the
' files the sink writes under ECNTransactions, one for each recorded item. The tests show that
' only the commit of a delivered item is recorded, that failures go to the trace rather than to
' the caller, and how flags are named.
Imports System.IO
Imports Interop.Exoledb
Imports Xunit

Public Class SinkTests

    <Fact>
    Sub RecordsOnlyTheCommitOfADeliveredItem()
        Dim strFolder As String = NewDatabase(Nothing)
        Dim oSink As New CECNEventSink2007

        ' Each set lacks one condition: the first two are delivered items outside the commit
        ' phase, and the third is committed but not delivered.
        For Each lFlags As Integer In {EVT_IS_DELIVERED Or EVT_SYNC_BEGIN, EVT_IS_DELIVERED Or EVT_SYNC_ABORTED, EVT_NEW_ITEM Or EVT_SYNC_COMMITTED}
            oSink.OnSyncSave(New EventInfo, "http://mail/skipped.eml", lFlags)
        Next
        Assert.Empty(Transactions(strFolder))

        oSink.OnSyncSave(New EventInfo, "http://mail/kept.eml", EVT_IS_DELIVERED Or EVT_SYNC_COMMITTED)
        Assert.Contains("m_strURL = http://mail/kept.eml", File.ReadAllText(Assert.Single(Transactions(strFolder))))
    End Sub

    <Fact>
    Sub TracesAnErrorInsideInsteadOfThrowingIt()
        Dim strFolder As String = NewDatabase(Nothing)
        File.WriteAllText(Path.Combine(strFolder, "ExchangeCompress.ini"), "EventSinkLog = 1" & vbCrLf & "LOGPATH = " & strFolder)
        ' A file where the transaction folder belongs, so the folder cannot be made.
        File.WriteAllText(Path.Combine(strFolder, "ECNTransactions"), "")

        ' The file written above blocks the transaction folder, so this save fails inside and must
        ' still return normally.
        Call New CECNEventSink2007().OnSyncSave(New EventInfo, "http://mail/lost.eml", EVT_IS_DELIVERED Or EVT_SYNC_COMMITTED)
        ' The log object stays, so the next item fails where its file is opened, with that error.
        Call New CECNEventSink2007().OnSyncSave(New EventInfo, "http://mail/next.eml", EVT_IS_DELIVERED Or EVT_SYNC_COMMITTED)

        Dim strTrace As String = File.ReadAllText(goDebug.m_strLogFilePath)
        ' The error block is framed by 35 asterisks on each side and gives the event name and URL
        ' after tab characters.
        Assert.Contains(New String("*"c, 35) & "E R R O R " & New String("*"c, 35), strTrace)
        Assert.Contains("--->Event Name  :" & vbTab & "ProcessCommitSave", strTrace)
        Assert.Contains("--->URL of Source Item:" & vbTab & "http://mail/lost.eml", strTrace)
        Assert.Contains("CECNLog - OpenFile Error = ", strTrace)
        Assert.DoesNotContain("Object reference", strTrace)
    End Sub

    <Fact>
    Sub TracesFromSeveralThreadsIntoTheOneFile()
        Dim strFolder As String = NewDatabase(Nothing)
        goDebug.strLogPath = strFolder
        goDebug.m_lLogLevel = 99

        ' These are 200 concurrent lPrint calls; every line must reach the one file whole, with
        ' none lost or merged.
        Threading.Tasks.Parallel.For(0, 200, Sub(i) goDebug.lPrint("line " & i))

        Assert.Equal(200, File.ReadAllLines(Path.Combine(strFolder, "ECNEventSink2007_Trace.log")).Count(Function(l) l.Contains(" line ")))
    End Sub

    <Fact>
    Sub NamesTheFlagsThatAreSetInAFixedOrder()
        Dim oSink As New CECNEventSink2007

        Assert.Equal(" Flags (0x0):", oSink.ReturnEXOLEDBFlags(0))
        ' 0x40000000 + 0x200 + 0x8 + 0x1 = 0x40000209; the names come in rising bit order whatever
        ' order they were Or'ed in, each set between spaces.
        Assert.Equal(" Flags (0x40000209): EVT_NEW_ITEM  EVT_IS_DELIVERED  EVT_COPY  EVT_INVALID_URL ",
                     oSink.ReturnEXOLEDBFlags(EVT_INVALID_URL Or EVT_COPY Or EVT_IS_DELIVERED Or EVT_NEW_ITEM))
    End Sub

End Class

Public Class CECNLogTests

    <Fact>
    Sub CountsTheFilesInTheTransactionFolderOnceOpened()
        Dim strFolder As String = NewDatabase(Nothing)
        Dim oLog As New CECNLog

        Assert.Equal(0, oLog.lngCount)
        ' Before OpenTable there is no transaction folder, so the count is 0 and an error text is
        ' kept.
        Assert.NotEqual("", oLog.m_strError)

        oLog.OpenTable()
        File.WriteAllText(Path.Combine(strFolder, "ECNTransactions", "ECN_1.log"), "")
        File.WriteAllText(Path.Combine(strFolder, "ECNTransactions", "other.txt"), "")
        Assert.Equal(2, oLog.lngCount)
    End Sub

    <Fact>
    Sub TakesTheFolderUpToTheLastBackslash()
        NewDatabase(Nothing)
        Dim oLog As New CECNLog
        Dim oConfig As New CConfig

        ' Both classes cut a path the same way: up to and including the last backslash, the whole
        ' string when there is none, and empty for empty.
        For Each oGetFilePath As Func(Of String, String) In {Function(s As String) oLog.GetFilePath(s), Function(s As String) oConfig.GetFilePath(s)}
            Assert.Equal("C:\Data\", oGetFilePath("C:\Data\ecn.mdb"))
            Assert.Equal("ecn.mdb", oGetFilePath("ecn.mdb"))
            Assert.Equal("", oGetFilePath(""))
        Next
    End Sub

End Class
