Imports System.IO

''' <summary>
''' Settings reader that loads the whole INI text once into memory and answers lookups by plain text
''' search; after GetValue the result is read back through ConfigValue, ConfigCode and ConfigDescr.
''' </summary>
Public Class CConfig

    Private m_lngID As Integer
    Private m_strValue As String
    Private m_strCode As String
    Private m_strDescr As String

    Private m_oINI As StreamReader
    ''' <summary>
    ''' Full INI file text; while it is empty GetValue tries to load the file again, so a missing or
    ''' empty file is re-read on every lookup.
    ''' </summary>
    Private m_strIniValues As String

    ''' <summary>
    ''' Copied from goEnv when the object is created; only its folder part is used, to find the INI
    ''' file.
    ''' </summary>
    Public m_strDBasePath As String

    Public Property ConfigValue() As String
        Get
            ConfigValue = m_strValue
        End Get
        Set(ByVal Value As String)
            m_strValue = Value
        End Set
    End Property

    Public Property ConfigCode() As String
        Get
            ConfigCode = m_strCode
        End Get
        Set(ByVal Value As String)
            m_strCode = Value
        End Set
    End Property

    Public Property ConfigDescr() As String
        Get
            ConfigDescr = m_strDescr
        End Get

        Set(ByVal Value As String)
            m_strDescr = Value
        End Set
    End Property

    ''' <summary>
    ''' Always leaves a value in ConfigValue: the INI value when found and non-blank, otherwise
    ''' pstrDefault, including when loading or searching raises an error.
    ''' </summary>
    Public Sub GetValue(ByRef pstrCode As String, Optional ByRef pstrDefault As String = "")

        goDebug.lPrint("CConfig - GetValue")

        On Error GoTo L1

        If Len(m_strIniValues) = 0 Then
            LoadValuesINI()
        End If

        m_strValue = GetConfigValueINI(pstrCode, pstrDefault)

        m_strCode = pstrCode
        m_strDescr = pstrCode

    L0:
        Exit Sub
    ' Any error, including a Short overflow inside GetConfigValueINI on a long file, ends here and
    ' returns the default.
    L1:
        m_strValue = pstrDefault
        m_strCode = pstrCode
        m_strDescr = pstrCode

        Resume L0

    End Sub


    ''' <summary>
    ''' Errors are swallowed, and m_strIniValues is cleared before the read, so a file that fails to
    ''' open or read leaves it empty.
    ''' </summary>
    Public Sub LoadValuesINI()

        goDebug.lPrint("CConfig - LoadValuesINI")

        On Error Resume Next

        OpenINI()

        m_strIniValues = ""

        m_strIniValues = m_oINI.ReadToEnd

        m_oINI.Close()

    End Sub

    Public Sub Init()
        m_lngID = 0
        m_strValue = ""
        m_strCode = ""
        m_strDescr = ""
    End Sub

    Private Sub Class_Initialize_Renamed()
        goDebug.lPrint("CConfig - Class_Initialize", 20)

        m_strDBasePath = goEnv.m_strDBasePath
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        goDebug.lPrint("CConfig - Class_Terminate", 20)
    End Sub

    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' Finds the first line that starts with "code = ", with exactly one space on each side,
    ''' matched case-sensitively, and takes the text up to the next carriage return. For example,
    ''' with "LogLevel = 5" followed by CR LF and the code "LogLevel", Pos becomes 1 + 11 = 12, CR
    ''' is at 13, Len2 = 1, and the result is "5".
    ''' </summary>
    Private Function GetConfigValueINI(ByRef strCodeIn As String, ByRef strDefault As String) As String

        goDebug.lPrint("CConfig - GetConfigValueINI")
        ' Short positions limit the searchable text to 32767 characters; beyond that an overflow
        ' error is raised to the caller.
        Dim Pos, Pos2, Len2 As Short
        Dim strSearchText, strAns As String

        strAns = strDefault
        strSearchText = strCodeIn & " = "

        ' Find Start
        Pos = InStr(vbLf & m_strIniValues, vbLf & strSearchText)
        If Pos Then
            Pos = Pos + Len(strSearchText)
            ' Stopping at CR leaves the LF of a CR LF pair out of the value; Trim then removes
            ' surrounding spaces.
            Pos2 = InStr(Pos, m_strIniValues, vbCr)
            If Pos2 Then
                Len2 = Pos2 - Pos
            Else
                ' The last line needs no line break: the value runs to the end of the text.
                Len2 = Len(m_strIniValues) - Pos + 1
            End If
        Else
            Pos2 = 0
            Len2 = 0
        End If


        If Pos <> 0 And Len2 <> 0 Then
            strAns = Mid(m_strIniValues, Pos, Len2)
            strAns = Trim(strAns)
            If strAns = "" Then
                strAns = strDefault
            End If

        End If

        GetConfigValueINI = strAns

        goDebug.lPrint("CConfig - GetConfigValueINI - " & strSearchText & strAns)

    End Function

    ''' <summary>
    ''' The file name is fixed, and the file sits in the same folder as m_strDBasePath; an open
    ''' failure is logged and raised again to the caller.
    ''' </summary>
    Sub OpenINI()

        goDebug.lPrint("CConfig - OpenINI", 20)

        Dim strPath As String
        Dim lngError As Integer
        Dim strError As String
        strPath = m_strDBasePath
        strPath = Me.GetFilePath(strPath) & "ExchangeCompress.ini"

        On Error Resume Next

        m_oINI = New StreamReader(strPath)
        ' Kept before On Error GoTo 0, which clears Err.
        lngError = Err.Number
        strError = Err.Description

        On Error GoTo 0

        If lngError <> 0 Then
            goDebug.lPrint("CConfig - OpenINI Error = " & Str(lngError) & " " & strError)
            Err.Raise(lngError, , strError)
        End If

    End Sub


    ''' <summary>
    ''' Scans backwards for the last backslash and returns everything up to and including it, for
    ''' example "C:\Data\db.mdb" gives "C:\Data\"; with no backslash the input is returned
    ''' unchanged.
    ''' </summary>
    Function GetFilePath(ByRef NameIn As String) As String

        goDebug.lPrint("CConfig - GetFilePath: " & NameIn)

        Dim Position As Short, LenString As Short

        Dim DataTemp As String, ans As String
        Dim I As Object

        Position = 0
        LenString = Len(NameIn)
        For I = LenString To 1 Step -1
            DataTemp = Mid(NameIn, I, 1)
            If DataTemp = "\" Then
                Position = I
                Exit For
            End If
        Next I

        If Position = 0 Then
            ans = NameIn
        Else
            ans = Left(NameIn, Position)
        End If

        goDebug.lPrint("CConfig - GetFilePath = " & ans)

        GetFilePath = ans

    End Function


End Class
