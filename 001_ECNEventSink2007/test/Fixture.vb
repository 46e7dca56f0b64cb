Imports System.IO
Imports Interop.Exoledb
Imports Xunit

' The sink's classes share goDebug, goEnv and goECNLog, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A fresh database folder for each test, which the registry value DBase names.</summary>
Module Fixture

    Public Const DBaseKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\ELNEVIO\ExchangeCompress\1.0"

    ''' <summary>
    ''' Makes a folder holding dBase.mdb (unless bDatabase is False) and, when strIni is given,
    ''' ExchangeCompress.ini; points DBase at it in this process's own registry folder and drops the
    ''' shared objects. Returns the folder.
    ''' </summary>
    Function NewDatabase(ByVal strIni As String, Optional ByVal bDatabase As Boolean = True) As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "ecn-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strFolder)
        If bDatabase Then File.WriteAllText(Path.Combine(strFolder, "dBase.mdb"), "")
        If strIni IsNot Nothing Then File.WriteAllText(Path.Combine(strFolder, "ExchangeCompress.ini"), strIni)

        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "ecn-test-registry-" & Process.GetCurrentProcess().Id))
        Microsoft.Win32.Registry.SetValue(DBaseKey, "DBase", strFolder & "\dBase.mdb")

        goDebug = New CDebug
        goEnv = Nothing
        goECNLog = Nothing
        Return strFolder
    End Function

    Function Transactions(ByVal strFolder As String) As String()
        Dim strTransactions As String = Path.Combine(strFolder, "ECNTransactions")
        Return If(Directory.Exists(strTransactions), Directory.GetFiles(strTransactions), New String() {})
    End Function

    ''' <summary>The event info that the store hands the sink.</summary>
    Class EventInfo
        Inherits MarshalByRefObject
        Implements IExStoreEventInfo, IExStoreDispEventInfo

        Public ReadOnly Property EventRecord() As Interop.msado28.Record Implements IExStoreDispEventInfo.EventRecord
            Get
                Return New Interop.msado28.Record
            End Get
        End Property
    End Class

End Module
