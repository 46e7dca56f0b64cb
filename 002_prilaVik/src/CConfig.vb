Option Strict Off
Option Explicit On

Imports System.IO

''' <summary>
''' Holds one configuration entry (code, value, description) and fills it from an INI file in the
''' same folder as the database path, which is copied from goEnv at construction. GetValue loads the
''' whole INI text once through LoadValuesINI and OpenINI, caches it in m_strIniValues, then has
''' GetConfigValueINI scan that cached text for the requested code. On any failure the default is
''' kept, and both code and description are set to the requested code. Each step is traced through
''' goDebug at level 20.
''' </summary>
Public Class CConfig
    Private m_lngID As Integer
    Private m_strValue As String
    Private m_strCode As String
    Private m_strDescr As String
    Private m_oINI As StreamReader
    Private m_strIniValues As String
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
    ''' Clears only the entry fields; the cached INI text survives, so later lookups do not reread
    ''' the file.
    ''' </summary>
    Public Sub Init()
        m_lngID = 0
        m_strValue = ""
        m_strCode = ""
        m_strDescr = ""
    End Sub


    Public Sub GetValue(ByRef pstrCode As String, Optional ByRef pstrDefault As String = "")
        goDebug.lPrint("CConfig - GetValue", 20)

        On Error GoTo CConfigGetValueError
        ' The file is read only while the cache is empty, so an empty or unreadable INI is read
        ' again on every call.
        If Len(m_strIniValues) = 0 Then
            LoadValuesINI()
        End If

        m_strValue = GetConfigValueINI(pstrCode, pstrDefault)
        m_strCode = pstrCode
        m_strDescr = pstrCode
        Exit Sub
' Stores the default and continues after the failing statement, which still reaches Exit Sub.
CConfigGetValueError:
        m_strValue = pstrDefault
        m_strCode = pstrCode
        m_strDescr = pstrCode
        Resume Next
    End Sub
    Public Sub LoadValuesINI()

        goDebug.lPrint("CConfig - LoadValuesINI", 20)
        ' Errors from OpenINI or the read are swallowed, leaving m_strIniValues empty so lookups
        ' return their defaults.
        On Error Resume Next
        OpenINI()
        ' Cleared first so a failed read leaves empty text rather than earlier contents.
        m_strIniValues = ""
        m_strIniValues = m_oINI.ReadToEnd
        m_oINI.Close()

    End Sub


    Private Sub Class_Initialize_Renamed()
        goDebug.lPrint("CConfig - Class_Initialize", 20)

        ' Copied once, so later changes to goEnv.m_strDBasePath do not affect this instance.
        m_strDBasePath = goEnv.m_strDBasePath
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
    End Sub
    Private Function GetConfigValueINI(ByRef strCodeIn As String, ByRef strDefault As String) As String
        Dim strConfiguration As String
        Dim iConfigStart, iConfigLast As Short
        Dim iConfigLen As Short
        Dim strSearch As String
        goDebug.lPrint("CConfig - GetConfigValueINI", 20)

        strConfiguration = strDefault
        ' Matches the first line that starts with the code followed by exactly " = ", e.g. text
        ' "LogLevel = 40" + CR gives start 12, CR at 14, length 2, value "40".
        strSearch = strCodeIn & " = "
        iConfigStart = InStr(vbLf & m_strIniValues, vbLf & strSearch)
        If iConfigStart <> 0 Then
            iConfigStart = iConfigStart + Len(strSearch)
            iConfigLast = InStr(iConfigStart, m_strIniValues, vbCr)
            If iConfigLast <> 0 Then
                iConfigLen = iConfigLast - iConfigStart
            Else
                ' A final line with no carriage return runs to the end of the text.
                iConfigLen = Len(m_strIniValues) - iConfigStart + 1
            End If
        Else
            iConfigLast = 0
            iConfigLen = 0
        End If
        If iConfigStart <> 0 And iConfigLen <> 0 Then
            strConfiguration = Trim(Mid(m_strIniValues, iConfigStart, iConfigLen))
            ' A blank value falls back to the default.
            If strConfiguration = "" Then
                strConfiguration = strDefault
            End If
        End If
        GetConfigValueINI = strConfiguration
        goDebug.lPrint("CConfig - GetConfigValueINI - " & strSearch & strConfiguration, 20)
        Exit Function
    End Function


    Public Sub OpenINI()
        Dim strINIPathName As String
        Dim lngError As Integer
        Dim strError As String
        goDebug.lPrint("CConfig - OpenINI", 20)

        strINIPathName = m_strDBasePath
        ' The INI name is fixed; only the folder part of the database path is used.
        strINIPathName = GetFilePath(strINIPathName) & "ExchangeCompress.ini"
        On Error Resume Next
        m_oINI = New StreamReader(strINIPathName)
        ' Kept before On Error GoTo 0, which clears Err.
        lngError = Err.Number
        strError = Err.Description

        On Error GoTo 0
        If lngError Then
            goDebug.lPrint("CConfig - OpenINI Error = " & Str(lngError) & " " & strError, 20)
            Err.Raise(lngError, , strError)
        End If
    End Sub

    ''' <summary>
    ''' Scans backwards for the last backslash and returns everything up to and including it, e.g.
    ''' "C:\Data\app.mdb" gives "C:\Data\"; with no backslash the whole name is returned unchanged.
    ''' </summary>
    Public Function GetFilePath(ByRef NameIn As String) As String
        Dim Start As Short, i As Object
        Dim ch As String
        goDebug.lPrint("CConfig - GetFilePath: " & NameIn, 20)

        Start = 0
        For i = CShort(Len(NameIn)) To 1 Step -1
            ch = Mid(NameIn, i, 1)
            If ch = "\" Then
                Start = i
                Exit For
            End If
        Next
        If Start = 0 Then
            GetFilePath = NameIn
        Else
            GetFilePath = Left(NameIn, Start)
        End If
        goDebug.lPrint("CConfig - GetFilePath = " & GetFilePath, 20)
    End Function

End Class
