' Exchanges commands and replies through two text files, polling for them. Init must run first: it
' builds the command and result paths from the file names, falling back to the defaults when these
' are empty. The folder is the temp folder, or the current directory if none is set. Read waits
' for the command file to appear and for the result file to be gone, then reads one line into the
' buffer. Write puts the buffer into the result file and deletes the command file, so the next
' Read waits for a fresh command. A Read timeout sets m_bEOF.
Imports Scripting
Public Class CTxtFileServer

    Const cstrFileIn As String = "otsipshelpCMD"
    Const cstrFileOut As String = "otsipshelpRSLT"
    ''' <summary>
    ''' Counts 100 ms sleeps, so each wait in Read lasts about 6001 × 100 ms, roughly ten minutes.
    ''' </summary>
    Const ciTimeOut = 6000

    Public m_strFile As String
    Public m_strFileIn As String
    Public m_strFileOut As String
    Private m_strPath As String ' Temp Folder
    Private m_strPathIn As String ' Temp Folder\Filein
    Private m_strPathOut As String ' Temp Folder\FileOut
    Private m_oFileIn As IO.StreamReader
    Private m_oFileOut As IO.StreamWriter
    Private m_strBuffer As String
    Public m_bEOF As Boolean
    Public m_bOpen As Boolean = False

    Sub Open()

        goDebug.lPrint("CTxtFileServer - Open", 20)

        m_bOpen = True
        m_bEOF = False

    End Sub

    Sub InitBuffer()

        m_strBuffer = ""

    End Sub

    Sub Read()

        Dim oTextStream As Scripting.TextStream = Nothing
        Dim iCount As Integer
        Dim oFileSystemObject As Scripting.FileSystemObject

        oFileSystemObject = New Scripting.FileSystemObjectClass

        goDebug.lPrint("CTxtFileServer - Read " & m_strPathIn, 20)

        ' Finding the file resets iCount to 0 before leaving, so iCount only exceeds ciTimeOut
        ' when the loop runs out and ends at 6001.
        For iCount = 0 To ciTimeOut
            If IO.File.Exists(m_strPathIn) = True Then
                iCount = 0
                Exit For
            End If
            System.Threading.Thread.Sleep(100)
        Next

        If iCount > ciTimeOut Then
            goDebug.lPrint("CTxtFileServer - Read - TimeOut Error", 20)
            m_bEOF = True
            Exit Sub
        End If

        ' Waits until the client has taken away the previous reply, so a new reply never
        ' overwrites one that has not been read.
        For iCount = 0 To ciTimeOut
            If IO.File.Exists(m_strPathOut) = False Then
                iCount = 0
                Exit For
            End If
            System.Threading.Thread.Sleep(100)
        Next

        If iCount > ciTimeOut Then
            goDebug.lPrint("CTxtFileServer - Read - TimeOut Error", 20)
            m_bEOF = True
            Exit Sub
        End If

        ' Emptied first, so a failed read leaves no earlier answer to be taken as the command.
        InitBuffer()

        Try

            ' Opens for reading without creating the file, in ASCII mode; only the first line
            ' becomes the command.
            oTextStream = oFileSystemObject.OpenTextFile(m_strPathIn, Scripting.IOMode.ForReading, False, Scripting.Tristate.TristateFalse)
            m_strBuffer = oTextStream.ReadLine()

            goDebug.lPrint("CTxtFileServer - Read - m_strBuffer = " & m_strBuffer, 20)

            oTextStream.Close()
            oTextStream = Nothing

        Catch ex As Exception
            goDebug.lPrint("CTxtFileServer - Read Error = " & ex.Message, 20)
            ' Closed here too, so that Write can delete the command file.
            If oTextStream IsNot Nothing Then oTextStream.Close()
        End Try

        oFileSystemObject = Nothing

        m_oFileIn = Nothing

    End Sub

    Sub Write()

        Dim oTextStream As Scripting.TextStream
        Dim oFileSystemObject As Scripting.FileSystemObject

        oFileSystemObject = New Scripting.FileSystemObjectClass

        goDebug.lPrint("CTxtFileServer - Write", 20)

        Try

            ' The create flag makes the result file if it is missing, and writing mode replaces
            ' any earlier contents.
            oTextStream = oFileSystemObject.OpenTextFile(m_strPathOut, Scripting.IOMode.ForWriting, True, Scripting.Tristate.TristateFalse)
            oTextStream.WriteLine(m_strBuffer)

            goDebug.lPrint("CTxtFileServer - Read - m_strBuffer = " & m_strBuffer, 20)

            oTextStream.Close()
            oTextStream = Nothing

        Catch ex As Exception
            goDebug.lPrint("CTxtFileServer - Write Error = " & ex.Message, 20)
        End Try

        oFileSystemObject = Nothing

        m_oFileOut = Nothing

        ' if to smoothly close then next in is reading a file after has been deleted by the server
        If IO.File.Exists(m_strPathIn) Then
            IO.File.Delete(m_strPathIn)
        End If

    End Sub

    Sub Close()

        goDebug.lPrint("CTxtFileServer - Close", 20)

        m_oFileIn = Nothing
        m_oFileOut = Nothing
        m_bOpen = False

    End Sub

    Property strBuffer() As String

        Get
            Return m_strBuffer
        End Get
        Set(ByVal sValue As String)
            m_strBuffer = sValue
        End Set

    End Property

    ''' <summary>
    ''' Resets m_bOpen and fills in the defaults, so it must run before Read or Write use the two
    ''' paths.
    ''' </summary>
    Sub Init()

        m_bOpen = False

        If m_strFileIn = "" Then
            m_strFileIn = cstrFileIn
        End If

        If m_strFileOut = "" Then
            m_strFileOut = cstrFileOut
        End If

        If m_strPath = "" Then
            ' If "temp" is unset, AddBs gets Nothing and returns "", which triggers the
            ' current-directory fallback below.
            m_strPath = AddBs(System.Environment.GetEnvironmentVariable("temp"))
        End If


        If m_strPath = "" Then
            m_strPath = AddBs(System.Environment.CurrentDirectory)
        End If

        m_strPathIn = m_strPath & m_strFileIn
        m_strPathOut = m_strPath & m_strFileOut

    End Sub

    ''' <summary>
    ''' Returns the path with a trailing backslash, for example "C:\Tmp" becomes "C:\Tmp\"; an empty
    ''' or Nothing input returns "".
    ''' </summary>
    Private Function AddBs(ByRef pstrIn As String) As String

        Dim strOut As String
        Dim strTmp As String

        strOut = ""
        strTmp = pstrIn

        If Len(strTmp) Then
            If Right$(strTmp, 1) <> "\" Then
                strTmp = strTmp & "\"
            End If
            strOut = strTmp
        End If

        AddBs = strOut

    End Function

End Class
