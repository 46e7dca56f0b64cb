''' <summary>
''' Trace logger that appends timestamped lines to "&lt;title&gt;_Trace.log" in the log folder,
''' opening and closing the file for every message.
''' </summary>
Public Class CDebug

    Public m_strAppTitle As String
    Public m_strLogFilePath As String
    ''' <summary>
    ''' A message is written only when this is at least its level; 0 (the default) suppresses
    ''' everything, and 99 lets through both level 1 errors and level 20 trace lines.
    ''' </summary>
    Public m_lLogLevel As Integer

    Private m_lLastErr As Integer

    Private m_bFirstTime As Boolean
    Private m_strLogPath As String
    Private m_strLogFile As String

    Private m_oFso As Interop.scrrun.FileSystemObject
    Private m_oLogFile As Interop.scrrun.TextStream

    ''' <summary>
    ''' Rebuilds the full log file path, so m_strAppTitle must already be set.
    ''' </summary>
    Public WriteOnly Property strLogPath() As String
        Set(ByVal Value As String)
            m_strLogPath = Value
            m_strLogFilePath = AddBs(m_strLogPath) & m_strAppTitle & "_Trace.log"
        End Set
    End Property

    Public WriteOnly Property strLogFile() As String
        Set(ByVal Value As String)
            m_strLogFile = Value
            m_strLogFilePath = AddBs(m_strLogPath) & m_strLogFile
        End Set
    End Property

    ''' <summary>
    ''' Opens for appending and creates the file if it does not exist; a failure raises an error
    ''' that WriteLog handles.
    ''' </summary>
    Private Function OpenFile() As Integer
        m_oLogFile = m_oFso.OpenTextFile(m_strLogFilePath, Interop.scrrun.IOMode.ForAppending, True, Interop.scrrun.Tristate.TristateFalse)
    End Function

    Private Function CloseFile() As Integer
        On Error Resume Next
        m_oLogFile.Close()
        m_oLogFile = Nothing
    End Function

    Private Sub Class_Initialize_Renamed()
        m_oFso = New Interop.scrrun.FileSystemObject
        m_strLogPath = m_oFso.GetSpecialFolder(Interop.scrrun.SpecialFolderConst.TemporaryFolder).Path
        m_bFirstTime = True

        m_strAppTitle = My.Application.Info.Title

        m_strLogFilePath = AddBs(m_strLogPath) & m_strAppTitle & "_Trace.log"
        m_lLogLevel = 0
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Ensures a trailing backslash; an empty input gives an empty result, so the file path becomes
    ''' just the file name.
    ''' </summary>
    Private Function AddBs(ByRef pstrIn As String) As String
        Dim tempString As String

        AddBs = ""

        tempString = pstrIn
        If Len(tempString) = 0 Then Exit Function
        If Right(tempString, 1) <> "\" Then
            tempString = tempString + "\"
        End If

        AddBs = tempString
    End Function

    Private Sub OpenPathTemp()
        'Move Log File To Temporary Directory
        m_strLogPath = m_oFso.GetSpecialFolder(Interop.scrrun.SpecialFolderConst.TemporaryFolder).Path
        m_strLogFilePath = m_strLogPath & "\" & m_strAppTitle & "_Trace.log"
        OpenFile()
    End Sub

    ''' <summary>
    ''' An empty argument keeps the current folder, and the temp folder is used only if none is set;
    ''' the level is always replaced, so calling with no level turns logging off.
    ''' </summary>
    Public Sub Init(Optional ByRef strLogPath As String = "", Optional ByRef lLogLevel As Integer = 0)

        If strLogPath <> "" Then
            m_strLogPath = strLogPath
        End If

        If m_strLogPath = "" Then
            'No Log Path Given, Default To Temporary Directory
            m_strLogPath = m_oFso.GetSpecialFolder(Interop.scrrun.SpecialFolderConst.TemporaryFolder).Path
        End If

        'Restart
        m_strLogFilePath = AddBs(m_strLogPath) & m_strAppTitle & "_Trace.log"

        m_lLogLevel = lLogLevel

    End Sub

    ''' <summary>
    ''' Logging never raises to callers: an error number is kept in m_lLastErr and Resume Next
    ''' continues with the next statement.
    ''' </summary>
    Private Sub WriteLog(ByRef strMessage As String)
        m_lLastErr = 0
        On Error GoTo L0
        m_lLastErr = OpenFile()
        If m_lLastErr Then
            OpenPathTemp()
        End If
        m_oLogFile.WriteLine(Now & " " & strMessage)
        CloseFile()

        On Error GoTo 0
        Exit Sub
    L0:
        m_lLastErr = Err.Number
        Err.Clear()
        Resume Next
    End Sub

    ''' <summary>
    ''' The one-time note about a failed open is checked only on the first message that passes the
    ''' level test.
    ''' </summary>
    Public Sub lPrint(ByRef strMessage As String, Optional ByRef lLevelIn As Integer = 20)

        If m_lLogLevel >= lLevelIn Then
            ' One message at a time: the finalizer thread writes here too, and a file still open
            ' for another message would move the trace to the temporary folder.
            SyncLock Me
                WriteLog(strMessage)
                If m_bFirstTime Then
                    If m_lLastErr Then
                        WriteLog("Error Opening Trace Log File: " & m_lLastErr)
                        WriteLog("Temporary Directory Used Instead - Check Report Path Access")
                    End If
                    m_bFirstTime = False
                End If
            End SyncLock
        End If

    End Sub

    Private Sub Class_Terminate_Renamed()
        On Error Resume Next

    End Sub

    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub
End Class
