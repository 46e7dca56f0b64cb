Option Strict Off
Option Explicit On

Imports Interop.scrrun

''' <summary>
''' Writes each engineering change notice transaction to its own new text file in an ECNTransactions
''' folder beside the database path, and reports how many files that folder holds. The constructor
''' makes sure the shared goDebug and goEnv globals exist, derives the folder path and resets the
''' record fields. Callers fill m_dtmTimestamp, m_lngCommand and m_strURL, then call Add, which
''' opens a fresh file, writes each field and an end-of-record line, and closes the file. lngCount
''' reads m_rsECNLog, so OpenTable must run first; otherwise the error path records the failure and
''' returns 0.
''' </summary>
Public Class CECNLog
    Private m_rsECNLog As Folder
    Private m_rsECNLogFile As TextStream
    Private m_oFso As FileSystemObject
    Private m_strFileName As String
    Private m_strFolderName As String
    Public m_lngCurrent As Integer
    Public m_lngError As Integer
    Public m_strError As String
    Public m_lngKeyCnt As Integer
    Public m_dtmTimestamp As Date
    Public m_lngCommand As Integer
    Public m_strURL As String
    Public ReadOnly Property lngCount() As Integer
        Get
            goDebug.lPrint("CECNLog - lngCount", 20)
            On Error GoTo ErrorHandler
            ' Counts every file in the folder, whatever its name or extension.
            lngCount = m_rsECNLog.Files.Count
ExitProc:
            Exit Property
ErrorHandler:
            m_lngError = Err.Number
            m_strError = Err.Description
            goDebug.lPrint("CECNLog - lngCount Error:" & Str(m_lngError) & " " & m_strError, 20)
            lngCount = 0
        End Get
    End Property
    Private Sub Class_Initialize_Renamed()
        m_oFso = New FileSystemObject
        ' create a global objects
        If (goEnv Is Nothing) Then
            goDebug = New CDebug
            goEnv = New CEnv
            goEnv.Init()
            goDebug.strLogPath = goEnv.m_strLogPath
            If (goEnv.m_bEventSinkLog = True) Then
                goDebug.m_lLogLevel = 99
            End If
        Else
            If (goDebug Is Nothing) Then
                goDebug = New CDebug
            End If
        End If

        goDebug.lPrint("CECNLog - Class_Initialize", 20)
        ' For example, a database path of C:\Data\ecn.mdb gives C:\Data\ECNTransactions.
        m_strFolderName = GetFilePath(goEnv.m_strDBasePath) & "ECNTransactions"
        m_strFileName = ""
        Init()
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        goDebug.lPrint("CECNLog - Class_Terminate", 20)
        If (m_rsECNLogFile Is Nothing = False) Then
            m_rsECNLogFile.Close()
            m_rsECNLogFile = Nothing
        End If

        If (m_rsECNLog Is Nothing = False) Then
            m_rsECNLog = Nothing
        End If
        m_oFso = Nothing
    End Sub
    Public Sub OpenTable()
        goDebug.lPrint("CECNLog - OpenTable", 20)
        If (m_rsECNLog Is Nothing = False) Then
            m_rsECNLog = Nothing
        End If
        ' The folder is created on first use, and the Folder object is then bound afresh.
        If (m_oFso.FolderExists(m_strFolderName) = False) Then
            m_oFso.CreateFolder(m_strFolderName)
        End If
        m_rsECNLog = m_oFso.GetFolder(m_strFolderName)
    End Sub
    Public Sub OpenFile(Optional ByRef iMode As IOMode = IOMode.ForReading)
        Dim iCount As Long
        Dim lngError As Integer
        Dim strError As String

        goDebug.lPrint("CECNLog - OpenFile", 20)
        If (m_rsECNLogFile Is Nothing = False) Then
            On Error Resume Next
            m_rsECNLogFile.Close()
            On Error GoTo 0

        End If

        ' The name is rebuilt from the clock on every pass, down to ten-thousandths of a second,
        ' so a retry after a failed open may get a different name. The loop stops at the first
        ' open that succeeds, with at most 1000 attempts; the last attempt's error is raised.
        For iCount = 1 To 1000
            m_strFileName = m_strFolderName & "\ECN_" & Trim(Format(Now(), "yyyyMMddHHmmss_ffff")) & ".log"
            On Error Resume Next
            ' The last argument lets the file be created when it does not exist. A name that is
            ' already taken counts as a failed open, so that each record gets a file of its own.
            If m_oFso.FileExists(m_strFileName) Then
                Err.Raise(58, , "File already exists")
            Else
                m_rsECNLogFile = m_oFso.OpenTextFile(m_strFileName, iMode, True)
            End If
            If (Err.Number = 0) Then
                goDebug.lPrint("CECNLog - OpenFile Opened = " & m_strFileName, 20)
                Exit For
            End If
            ' Kept before On Error GoTo 0, which clears Err.
            lngError = Err.Number
            strError = Err.Description
            On Error GoTo 0
            Err.Clear()
        Next

        If (iCount > 1000) Then
            goDebug.lPrint("CECNLog - OpenFile Error = " & Str(lngError) & " " & strError, 20)
            Err.Raise(lngError, , strError)
        End If
    End Sub
    Public Sub CloseFile()
        goDebug.lPrint("CECNLog - CloseFile", 20)
        If (m_rsECNLogFile Is Nothing = False) Then
            On Error Resume Next
            m_rsECNLogFile.Close()
            If (Err.Number = 0) Then
                goDebug.lPrint("CECNLog - CloseFile Closed = " & m_strFileName, 20)
            End If
            On Error GoTo 0
        End If
        ' The stream is dropped even if Close failed, so the next OpenFile starts without a stale
        ' reference.
        m_rsECNLogFile = Nothing

    End Sub
    Public Sub Add()

        goDebug.lPrint("CECNLog - Add", 20)

        ' Each Add produces its own file. SaveValue writes to the open stream, so it only works
        ' between OpenFile and CloseFile.
        OpenFile(IOMode.ForAppending)

        SaveValue("m_dtmTimeStamp", m_dtmTimestamp)
        SaveValue("m_lngCommand", m_lngCommand)
        SaveValue("m_strURL", m_strURL)

        ' Ends the record with the line "[EOR] = ****".
        SaveValue("[EOR]", "****")

        CloseFile()


    End Sub
    Public Sub SaveValue(ByRef strCode As String, ByRef strValue As String)

        Dim strTemp As String

        goDebug.lPrint("CECNLog - SaveValue", 20)
        ' For example, SaveValue("m_lngCommand", 3) writes the line "m_lngCommand = 3".
        strTemp = strCode + " = " + strValue
        m_rsECNLogFile.WriteLine(strTemp)
    End Sub
    Public Sub Init()

        goDebug.lPrint("CECNLog - Init", 20)
        m_lngKeyCnt = 0
        ' Resets the timestamp to the OLE Automation zero date rather than to Date.MinValue.
        m_dtmTimestamp = Date.FromOADate(0)
        m_lngCommand = 0
        m_strURL = ""
        m_lngError = 0
        m_strError = ""

    End Sub
    Public Sub ErrorClear()
        m_lngError = 0
        m_strError = ""
    End Sub
    Public Function GetFilePath(ByRef NameIn As String) As String

        Dim sTemp As String
        Dim i As Short
        Dim iStart As Short


        goDebug.lPrint("CECNLog - GetFilePath", 20)
        iStart = 0


        ' Scans backwards for the last backslash. "C:\Data\ecn.mdb" yields "C:\Data\", with the
        ' trailing slash kept. Input without any backslash, including an empty string, is returned
        ' unchanged.
        For i = Len(NameIn) To 1 Step -1
            sTemp = Mid(NameIn, i, 1)

            If sTemp = "\" Then
                iStart = i
                Exit For
            End If

        Next
        ' no slashes??
        If iStart = 0 Then
            GetFilePath = NameIn
        Else
            GetFilePath = Left(NameIn, iStart)
        End If


    End Function
End Class
