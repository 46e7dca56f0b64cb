Imports System.IO
Imports Xunit

' MPSHelper's objects are shared, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Fixture

    ''' <summary>A new folder holding Mailbox.csv, with three rows.</summary>
    Function NewFolder() As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "prilavik-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strFolder)
        File.WriteAllText(Path.Combine(strFolder, "Mailbox.csv"), "Name,Database" & vbLf & "Ann Lee,DB1" & vbLf & "Bob,DB2" & vbLf & "Cy,DB3" & vbLf)
        Return strFolder
    End Function

    ''' <summary>
    ''' Starts prilaVik.exe in strFolder, whose Mailbox.csv answers the commands, with the registry
    ''' value DBase naming strFolder\dBase.mdb. The variable temp names strFolder when bTemp is
    ''' set, and the program then starts in another folder; else temp is unset. Mono splits the
    ''' arguments as a shell does, so a backslash stands between single quotes.
    ''' </summary>
    Function StartHelper(ByVal strFolder As String, ByVal strArguments As String, Optional ByVal bTemp As Boolean = False) As Process
        Dim strKey As String = Path.Combine(strFolder, "registry", "LocalMachine", "software", "wow6432node", "elnevio", "exchangecompress", "1.0")
        Directory.CreateDirectory(strKey)
        File.WriteAllText(Path.Combine(strKey, "values.xml"), "<values><value name=""DBase"" type=""string"">" & strFolder & "\dBase.mdb</value></values>")

        Dim oStart As New ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "prilaVik.exe") & " " & strArguments)
        oStart.WorkingDirectory = If(bTemp, Path.GetTempPath(), strFolder)
        oStart.UseShellExecute = False
        oStart.EnvironmentVariables.Remove("temp")
        If bTemp Then oStart.EnvironmentVariables("temp") = strFolder
        oStart.EnvironmentVariables("MONO_IOMAP") = "all"
        oStart.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(strFolder, "registry")
        oStart.EnvironmentVariables("PS_SNAPIN_DATA") = strFolder
        oStart.EnvironmentVariables("PIPE_DIR") = strFolder
        Return Process.Start(oStart)
    End Function

    Sub AssertEnds(ByVal oHelper As Process)
        Assert.True(oHelper.WaitForExit(60000))
        Assert.Equal(0, oHelper.ExitCode)
        oHelper.Dispose()
    End Sub

End Module
