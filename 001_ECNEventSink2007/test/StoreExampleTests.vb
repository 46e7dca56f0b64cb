' Runs the sink outside this process, through StoreExample.exe under mono, which calls OnSyncSave
' for each URL, first in the begin phase and then in the commit phase. RunExample gives the child
' its own file-based registry in which DBase names the test folder, so this process's registry is
' left alone. The tests read back the transaction files and look for the trace.
Imports System.IO
Imports Xunit

''' <summary>The sink as the store starts it: through the example in stubs/, run as a program.</summary>
Public Class StoreExampleTests

    ''' <summary>Runs StoreExample.exe on the URLs, with the registry value DBase naming strFolder.</summary>
    Private Shared Sub RunExample(ByVal strFolder As String, ByVal ParamArray aURLs() As String)
        Dim strRegistry As String = Path.Combine(strFolder, "registry")
        ' Mono keeps each registry key as a folder, named in lower case, with its values in
        ' values.xml.
        Dim strKey As String = Path.Combine(strRegistry, "LocalMachine", "software", "wow6432node", "elnevio", "exchangecompress", "1.0")
        Directory.CreateDirectory(strKey)
        File.WriteAllText(Path.Combine(strKey, "values.xml"), "<values><value name=""DBase"" type=""string"">" & strFolder & "\dBase.mdb</value></values>")

        Dim oStart As New ProcessStartInfo("mono", "StoreExample.exe " & String.Join(" ", aURLs))
        oStart.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
        oStart.UseShellExecute = False
        ' Lets Mono resolve the backslash paths that the sink builds.
        oStart.EnvironmentVariables("MONO_IOMAP") = "all"
        oStart.EnvironmentVariables("MONO_REGISTRY_PATH") = strRegistry
        ' The temporary folder moves into strFolder, so the search at the end covers it too.
        oStart.EnvironmentVariables("TMPDIR") = strFolder
        Using oExample As Process = Process.Start(oStart)
            Assert.True(oExample.WaitForExit(60000))
            Assert.Equal(0, oExample.ExitCode)
        End Using
    End Sub

    <Fact>
    Sub RecordsEachDeliveredItemInAFileOfItsOwn()
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "ecn-example-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strFolder)
        File.WriteAllText(Path.Combine(strFolder, "dBase.mdb"), "")

        RunExample(strFolder, "http://mail/a/1.eml", "http://mail/b/2.eml")

        Dim aTexts() As String = Transactions(strFolder).Select(Function(f) File.ReadAllText(f)).ToArray()
        Assert.Equal(2, aTexts.Length)
        For Each strURL As String In {"http://mail/a/1.eml", "http://mail/b/2.eml"}
            ' Both phases ran for each URL, yet each URL has exactly one file.
            Dim strText As String = Assert.Single(aTexts, Function(t) t.Contains("m_strURL = " & strURL & Environment.NewLine))
            ' The file holds four lines in this order, each ended by a line feed, with the command
            ' 0 and the record closed by four asterisks.
            Assert.Matches("^m_dtmTimeStamp = .+\nm_lngCommand = 0\nm_strURL = .+\n\[EOR\] = \*{4}\n$", strText)
        Next
        ' No INI, so no trace anywhere, the temporary folder included.
        Assert.Empty(Directory.GetFiles(strFolder, "*_Trace.log", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Sub TracesTheEventsWhenTheIniAsksForIt()
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "ecn-example-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(strFolder, "trace"))
        File.WriteAllText(Path.Combine(strFolder, "dBase.mdb"), "")
        ' LOGPATH uses a backslash, which MONO_IOMAP resolves into the trace folder made above.
        File.WriteAllText(Path.Combine(strFolder, "ExchangeCompress.ini"), "EventSinkLog = 1" & vbCrLf & "LOGPATH = " & strFolder & "\trace" & vbCrLf)

        RunExample(strFolder, "http://mail/a/1.eml")

        Dim strTrace As String = File.ReadAllText(Path.Combine(strFolder, "trace", "ECNEventSink2007_Trace.log"))
        Assert.Contains(" Event: ProcessCommitSave URL: http://mail/a/1.eml", strTrace)
        Assert.Contains(" --->URL  : http://mail/a/1.eml", strTrace)
        ' 0x2000000 + 0x8 + 0x1 = 0x2000009, the commit of a delivered new item.
        Assert.Contains(" --->Flags:  Flags (0x2000009): EVT_NEW_ITEM  EVT_IS_DELIVERED  EVT_SYNC_COMMITTED ", strTrace)
        Assert.Single(Transactions(strFolder))
    End Sub

End Class
