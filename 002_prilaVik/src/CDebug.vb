Imports Scripting
''' <summary>
''' Appends time-stamped trace lines to "&lt;title&gt;_Trace.log" through the Scripting
''' FileSystemObject, in a folder that defaults to the temporary folder. lPrint compares each
''' message level with m_lLogLevel, which is 0 until Init sets it, so the default level of 20 writes
''' nothing. WriteLog opens the file for appending, writes one line and closes it on every call.
''' m_strLogFilePath is rebuilt whenever the folder changes. After the first written message, two
''' extra lines report any error that write recorded.
''' </summary>
Public Class CDebug
    Public m_strAppTitle As String
    Public m_strLogFilePath As String
    Public m_lLogLevel As Integer
    Private m_lLastErr As Integer
    Private m_bFirstTime As Boolean
    Private m_strLogPath As String
    Private m_strLogFile As String
    Private m_oFso As FileSystemObject
    Private m_oLogFile As TextStream

    Public WriteOnly Property strLogPath() As String
        Set(ByVal Value As String)
            m_strLogPath = Value
            m_strLogFilePath = AddBs(m_strLogPath) & m_strAppTitle & "_Trace.log"
        End Set
    End Property


    Public WriteOnly Property strLogFile() As String
        Set(ByVal Value As String)
            m_strLogFile = Value
            ' The file of that name in the current folder.
            m_strLogFilePath = AddBs(m_strLogPath) & m_strLogFile
        End Set
    End Property

    Private Function OpenFile() As Integer

        ' Appends, creating the file if missing, as ASCII text.
        m_oLogFile = m_oFso.OpenTextFile(m_strLogFilePath, IOMode.ForAppending, True, Tristate.TristateFalse)
    End Function

    Private Function CloseFile() As Integer
        ' Errors are ignored, so calling this with no open file does not raise.
        On Error Resume Next
        m_oLogFile.Close()
        m_oLogFile = Nothing
    End Function
    Private Sub Class_Initialize_Renamed()
        m_oFso = New FileSystemObject
        m_strLogPath = m_oFso.GetSpecialFolder(SpecialFolderConst.TemporaryFolder).Path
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
    ''' "C:\Logs" becomes "C:\Logs\"; empty input returns empty, leaving a bare file name.
    ''' </summary>
    Private Function AddBs(ByRef pstrIn As String) As String
        Const strSlash As String = "\"
        Dim strTemp As String
        AddBs = ""
        strTemp = pstrIn
        If Len(strTemp) Then
            If Right(strTemp, 1) <> strSlash Then
                strTemp = strTemp & strSlash
            End If
            AddBs = strTemp
        End If
    End Function

    Private Sub OpenPathTemp()

        m_strLogPath = m_oFso.GetSpecialFolder(SpecialFolderConst.TemporaryFolder).Path
        m_strLogFilePath = m_strLogPath & "\" & m_strAppTitle & "_Trace.log"
        OpenFile()
    End Sub

    Public Sub Init(Optional ByRef strLogPath As String = "", Optional ByRef lLogLevel As Integer = 0)
        If strLogPath <> "" Then
            m_strLogPath = strLogPath
        End If
        ' An empty argument keeps the previous folder, falling back to the temporary folder only
        ' if none is set.
        If m_strLogPath = "" Then
            m_strLogPath = m_oFso.GetSpecialFolder(SpecialFolderConst.TemporaryFolder).Path
        End If
        m_strLogFilePath = AddBs(m_strLogPath) & m_strAppTitle & "_Trace.log"
        ' Messages are written when this is at least their level, e.g. 20 writes level-20
        ' messages.
        m_lLogLevel = lLogLevel

    End Sub
    Private Sub WriteLog(ByRef strMessage As String)
        m_lLastErr = 0
        ' Records Err.Number in m_lLastErr and resumes, so CloseFile still runs after a failed
        ' write.
        On Error GoTo WriteLogError
        m_lLastErr = OpenFile()
        If m_lLastErr <> 0 Then
            OpenPathTemp()
        End If
        m_oLogFile.WriteLine(Now & " " & strMessage)
        CloseFile()
        On Error GoTo 0
        Exit Sub
WriteLogError:
        m_lLastErr = Err.Number
        Err.Clear()
        Resume Next
    End Sub
    Public Sub lPrint(ByRef strMessage As String, Optional ByRef lLevelIn As Integer = 20)
        If m_lLogLevel >= lLevelIn Then
            WriteLog(strMessage)
            ' Checked only once, after the first written message.
            If m_bFirstTime Then
                If m_lLastErr <> 0 Then
                    WriteLog("Error Opening Trace Log File: " & m_lLastErr)
                    WriteLog("Temporary Directory Used Instead - Check Report Path Access")
                End If
                m_bFirstTime = False

            End If
        End If
    End Sub

    Private Sub Class_Terminate_Renamed()
        On Error Resume Next
    End Sub

End Class
