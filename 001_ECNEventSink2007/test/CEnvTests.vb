' Checks how CEnv finds the database through the registry value DBase and reads
' ExchangeCompress.ini beside it, and how CConfig reads codes from that INI. Each test calls
' NewDatabase first, which writes the folder and the registry value and drops the shared objects.
' Only then does it make a CEnv and call Init, before GetValuesEx or CConfig is used.
Imports System.IO
Imports Xunit

Public Class CEnvTests

    ''' <summary>
    ''' GetKeyValue takes the hive apart from this key: as the HKEY_LOCAL_MACHINE constant in one
    ''' call, and as the text "HKEY_LOCAL_MACHINE\" in the other.
    ''' </summary>
    Const cstrKeyName As String = "SOFTWARE\Wow6432Node\ELNEVIO\ExchangeCompress\1.0"

    <Fact>
    Sub InitFindsTheDatabaseAndReadsTheIniBesideIt()
        Dim strFolder As String = NewDatabase("LOGPATH = /var/log/ecn" & vbCrLf & "LOGINTERVAL = 5" & vbCrLf & "EventSinkLog = 1" & vbCrLf)
        goEnv = New CEnv

        goEnv.Init()

        Assert.Equal(strFolder & "\dBase.mdb", goEnv.DBasePath)
        Assert.Contains(";Data Source=" & strFolder & "\dBase.mdb;", goEnv.ConnectionString)
        Assert.True(goEnv.IsDatabaseOK)
        Assert.Equal("/var/log/ecn", goEnv.m_strLogPath)
        Assert.Equal(5, goEnv.m_lLogInterval)
        Assert.True(goEnv.m_bEventSinkLog)
        Assert.EndsWith("\ExchangeCompress.chm::/whatthis.txt", goEnv.HelpWhatsThisPath)

        ' Level 99 lets lPrint write, and the new path sends the trace into the test folder; each
        ' setting prints as " CEnv.name = value" followed by a bare line feed.
        goDebug.m_lLogLevel = 99
        goDebug.strLogPath = strFolder
        goEnv.lPrint()
        Dim strTrace As String = File.ReadAllText(goDebug.m_strLogFilePath)
        Assert.Contains(" CEnv.m_strDBasePath = " & strFolder & "\dBase.mdb" & vbLf, strTrace)
        Assert.Contains(" CEnv.m_lLogInterval = 5" & vbLf, strTrace)
    End Sub

    <Fact>
    Sub InitLeavesTheIniUnreadWhenTheDatabaseIsMissing()
        ' dBase.mdb is missing, so the path is still set but LOGPATH goes unread.
        Dim strFolder As String = NewDatabase("LOGPATH = /var/log/ecn", bDatabase:=False)
        goEnv = New CEnv

        goEnv.Init()

        Assert.False(goEnv.IsDatabaseOK)
        Assert.Equal(strFolder & "\dBase.mdb", goEnv.m_strDBasePath)
        Assert.True(String.IsNullOrEmpty(goEnv.m_strLogPath))
    End Sub

    <Fact>
    Sub TheDatabaseCheckTakesABlankDBaseAsNone()
        NewDatabase(Nothing)
        ' A blank DBase counts as no database, even though dBase.mdb exists in the folder.
        Microsoft.Win32.Registry.SetValue(DBaseKey, "DBase", "")

        ' The program's folder holds no database.
        Assert.False(New CEnv().IsDatabaseOK)
    End Sub

    <Fact>
    Sub GetKeyValueGivesTheDefaultForAMissingValue()
        Dim strFolder As String = NewDatabase(Nothing)
        Dim oEnv As New CEnv
        Dim vValue As Object = Nothing

        Assert.True(oEnv.GetKeyValue(HKEY_LOCAL_MACHINE, cstrKeyName, "DBase", vValue, "none"))
        Assert.Equal(strFolder & "\dBase.mdb", vValue)
        Assert.False(oEnv.GetKeyValue("HKEY_LOCAL_MACHINE\", cstrKeyName, "NoSuchValue", vValue, "none"))
        Assert.Equal("none", vValue)
    End Sub

    <Fact>
    Sub GetValuesExPrefixesTheMailboxListsAndReadsOnlyTheRulesInForce()
        NewDatabase("MailboxFilter = sales;hr" & vbCrLf & "ExcludeMailboxes = ;boss" & vbCrLf &
                    "ZipAllAttachments = 0" & vbCrLf & "ZipRule.Date = 7" & vbCrLf & "ZipRule.Size = 500" & vbCrLf &
                    "StoreRule.Size = 9" & vbCrLf & "DeleteAllAttachments = 0" & vbCrLf & "DeleteRule.Size = 2")
        goEnv = New CEnv
        goEnv.Init()
        ' Set between Init and GetValuesEx to bring the delete rule into force; the store rule's
        ' size stays 0.
        goEnv.m_bDeleteAttach = True

        goEnv.GetValuesEx()

        ' A leading ";" is added to MailboxFilter, but ";boss" already starts with one and is not
        ' doubled.
        Assert.Equal(";sales;hr", goEnv.m_strMailboxFilter)
        Assert.Equal(";boss", goEnv.m_strExcludeMailboxes)
        Assert.Equal(7, goEnv.m_lZipRuleDays)
        ' Sizes are read in kilobytes: 500 × 1024 = 512000, and 2 × 1024 = 2048.
        Assert.Equal(512000.0, goEnv.m_dblZipRuleSize)
        Assert.Equal(0.0, goEnv.m_dblStoreRuleSize)
        Assert.Equal(2048.0, goEnv.m_dblDeleteRuleSize)
    End Sub

End Class

Public Class CConfigTests

    <Fact>
    Sub GetValueGivesTheDefaultForAnAbsentOrBlankCodeAndReadsTheLastLine()
        NewDatabase("Blank = " & vbCrLf & "Spaces =    " & vbCrLf & "Set = 3 " & vbCrLf & "Last = end")
        goEnv = New CEnv
        goEnv.Init()
        Dim oConfig As New CConfig

        ' Blank and all-space values give the default, the space after 3 is dropped, and the last
        ' line, which has no line ending, is still read.
        For Each aCase As String() In {({"Absent", "d"}), ({"Blank", "d"}), ({"Spaces", "d"}), ({"Set", "3"}), ({"Last", "end"})}
            oConfig.GetValue(aCase(0), "d")
            Assert.Equal(aCase(1), oConfig.ConfigValue)
        Next
    End Sub

End Class
