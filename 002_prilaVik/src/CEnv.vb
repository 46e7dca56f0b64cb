Option Explicit On

Imports Scripting
Imports Microsoft.Win32

''' <summary>
''' Holds the program's settings in public fields that callers read directly. The intended order is
''' New, then Init, then optionally GetValuesEx and lPrint. Init finds the database path in the
''' registry, builds the Jet connection string, checks the database and loads the logging settings.
''' GetValuesEx needs m_strDBasePath, so it only reads from the right database after Init has run.
''' No field is guarded against concurrent use, so one instance should be filled before others read
''' it.
''' </summary>
Public Class CEnv
    Private Const cmstrDBaseName As String = "dBase.mdb"
    Private Const csHTMLSubPath As String = "::/whatthis.txt"
    Private Const csHTMLPath As String = "\ExchangeCompress.chm"

    Public m_strConnectionString As String
    Public m_strDBasePath As String
    Public m_strHelpWhatsThisPath As String
    Public m_strHelpFilePath As String

    Public m_dtCurrentDate As Date

    Public m_bProcessCommandLine As Boolean
    Public m_bProcessSearch As Boolean
    Public m_bProcessStore As Boolean
    Public m_bProcessAll As Boolean

    Public m_strSearchPath As String
    Public m_strProcessPath As String

    Public Enum enuFixAttachPath
        FAPDoNotFix
        FAPFixHTML
        FAPReplacePathString
    End Enum

    Public Enum enuAttachLinkType
        ALTHTMLLink
        ALTHTMLText
        ALTShortCut
        ALTFileLink
        ALTTextLink
    End Enum

    Public m_bZipAttach As Boolean
    Private Const cstrConfigRootPath As String = "ROOTPATH"
    Private Const cstrConfigLogInterval As String = "LOGINTERVAL"
    Private Const cstrConfigLogPath As String = "LOGPATH"
    Private Const cstrConfigTimeEnd As String = "TIMEEND"
    Private Const cstrConfigTimeStart As String = "TIMESTART"
    Public m_bCompactStore As Boolean
    Public m_bProcessSchedule As Boolean
    Public m_bProcessFixHREF As Boolean
    Public m_lProcessFixHREF As enuFixAttachPath
    Public m_bECNEnabled As Boolean

    Public m_strLogPath As String
    Public m_strMailboxFilter As String
    Public m_strExcludeMailboxes As String
    Public m_lLogInterval As Integer
    Public m_lSentInterval As Integer
    Public m_bClearDel As Boolean
    Public m_bClearSentAttach As Boolean
    Public m_bEventSinkLog As Boolean
    Public m_bStoreAttach As Boolean
    Public m_bAttachNoDups As Boolean
    Public m_strAttachPath As String
    Public m_strAttachVDir As String
    Public m_bUseHomePath As Boolean
    Public m_lAttachLinkType As enuAttachLinkType
    Public m_bAttachSSL As Boolean

    Public m_bDeleteAttach As Boolean

    Public m_bZipAllAttachments As Boolean
    Public m_bStoreAllAttachments As Boolean
    Public m_bDeleteAllAttachments As Boolean

    Public m_lSentAmount As Integer
    Public m_bReportFormatTxt As Boolean
    Public m_bReportFormatCSV As Boolean
    Public m_bReportFormatHTML As Boolean

    Public m_lZipRuleDays As Integer
    Public m_lZipRuleDaysNew As Integer
    Public m_dblZipRuleSize As Double
    Public m_lStoreRuleDays As Integer
    Public m_lStoreRuleDaysNew As Integer
    Public m_dblStoreRuleSize As Double
    Public m_lDeleteRuleDays As Integer
    Public m_lDeleteRuleDaysNew As Integer
    Public m_dblDeleteRuleSize As Double

    Public m_strTaskLogin As String
    Public m_strTaskPassword As String

    Public m_strVersion As String

    ''' <summary>
    ''' Stays empty until Init has built the Jet provider string from the resolved database path.
    ''' </summary>
    Public ReadOnly Property ConnectionString() As String
        Get
            ConnectionString = m_strConnectionString
        End Get
    End Property

    ''' <summary>
    ''' Runs the full check, including creating any missing folders, every time it is read; the
    ''' value is not cached.
    ''' </summary>
    Public ReadOnly Property IsDatabaseOK(Optional ByVal bCreateDb As Boolean = False) As Boolean
        Get
            IsDatabaseOK = fncIsDatabaseOK(bCreateDb)
        End Get
    End Property

    Public ReadOnly Property DBasePath() As String
        Get
            DBasePath = m_strDBasePath
        End Get
    End Property

    ''' <summary>
    ''' Setting this also rebuilds the what's-this path from the folder given. A folder of "C:\App"
    ''' gives "C:\App\ExchangeCompress.chm::/whatthis.txt". Init fills both fields directly and does
    ''' not go through this setter.
    ''' </summary>
    Public Property HelpFilePath() As String
        Get
            HelpFilePath = m_strHelpFilePath
        End Get
        Set(ByVal Value As String)
            m_strHelpFilePath = Value
            m_strHelpWhatsThisPath = Value & csHTMLPath & csHTMLSubPath
        End Set
    End Property

    Public ReadOnly Property HelpWhatsThisPath() As String
        Get
            HelpWhatsThisPath = m_strHelpWhatsThisPath
        End Get
    End Property

    Private Declare Function RegOpenKeyEx Lib "advapi32" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    Private Declare Function RegQueryValueEx Lib "advapi32" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer
    ''' <summary>
    ''' The three RegQueryValueEx1 declarations are overloads of the same ANSI entry point. They
    ''' differ only in how lpData is marshalled: as an ANSI BSTR string, a 32-bit integer or a
    ''' double.
    ''' </summary>
    Private Declare Function RegQueryValueEx1 Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.AnsiBStr)> ByRef lpData As String, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegQueryValueEx1 Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegQueryValueEx1 Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Double, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegCloseKey Lib "advapi32" (ByVal hKey As Integer) As Integer

    Private Sub Class_Initialize_Renamed()
        m_bProcessFixHREF = False
        m_lProcessFixHREF = enuFixAttachPath.FAPDoNotFix
        m_strVersion = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
        m_dtCurrentDate = Now
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Sets default process flags, then resolves the database location. The default is DBase file
    ''' name appended to the executable folder. A non-blank registry DBase value replaces it; one
    ''' that names only a folder gets the file name that the database check looks for there.
    ''' </summary>
    Public Sub Init()
        On Error GoTo ErrorHandler
        Dim strPath As String, strKeyValue As String = ""
        goDebug.lPrint("CEnv - Init", 20)
        strPath = Me.AddBs(My.Application.Info.DirectoryPath)
        strPath = strPath & cmstrDBaseName
        m_bProcessCommandLine = False
        m_bProcessSearch = False
        m_bProcessStore = True
        m_bProcessAll = False
        m_bZipAttach = True
        m_bCompactStore = True
        m_bProcessSchedule = False
        ' The default value comes back through strKeyValue when the registry value is missing, so
        ' the Len check below keeps strPath in that case. The String variable is passed to the
        ' Object parameter and copied back after the call.
        Call Me.GetKeyValue("HKEY_LOCAL_MACHINE\", "SOFTWARE\Wow6432Node\ELNEVIO\ExchangeCompress\1.0", "DBase", strKeyValue, strPath)
        If Len(Trim(strKeyValue)) > 0 Then strPath = strKeyValue
        If InStr(LCase$(strPath), ".mdb") = 0 Then strPath = Me.AddBs(strPath) & "DBase.mdb"

        m_strDBasePath = strPath

        goDebug.lPrint("CEnv - m_strDBasePath - " & m_strDBasePath, 20)

        m_strConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strPath & ";Persist Security Info=False"
        ' If the check fails, Err.Raise jumps straight to ErrorHandler. The help paths, the ECN
        ' flag and GetValues are then skipped, and Init still returns normally. Callers can only
        ' detect this through the unset fields.
        If Me.IsDatabaseOK(True) = False Then
            Err.Raise(vbObjectError + 513, , "Database Not Found")
        End If

        m_strHelpFilePath = My.Application.Info.DirectoryPath & csHTMLPath
        m_strHelpWhatsThisPath = m_strHelpFilePath & csHTMLSubPath

        ' The default here is False, so a missing ECNEnable value gives CBool(False) and leaves
        ' ECN disabled. A stored value that CBool cannot convert raises an error, which lands in
        ' ErrorHandler and skips GetValues.
        Call Me.GetKeyValue("HKEY_LOCAL_MACHINE\", "SOFTWARE\Wow6432Node\ELNEVIO\ExchangeCompress\1.0", "ECNEnable", strKeyValue, False)
        m_bECNEnabled = CBool(strKeyValue)

        GetValues()

        Exit Sub
' Resets error handling and ends the Sub, so no error from Init reaches the caller.
ErrorHandler:
        On Error GoTo 0
    End Sub


    ''' <summary>
    ''' Reads every setting through one CConfig bound to the resolved database path. After each
    ''' GetValue call, the value is taken from ConfigValue. There is no error handler, so a stored
    ''' value that CInt, CBool, CShort or CDbl cannot convert throws out of this method. Fields
    ''' already assigned keep their new values.
    ''' </summary>
    Public Sub GetValuesEx()
        Dim oConfig As New CConfig

        oConfig.m_strDBasePath = m_strDBasePath

        Call oConfig.GetValue(CEnv.cstrConfigLogPath, "")
        m_strLogPath = oConfig.ConfigValue

        Call oConfig.GetValue(CEnv.cstrConfigLogInterval, "1")
        m_lLogInterval = CInt(oConfig.ConfigValue)

        Call oConfig.GetValue("MailboxFilter", "")
        m_strMailboxFilter = Trim$(oConfig.ConfigValue)
        ' Ensures a non-empty list starts with a semicolon, so every entry has a separator before
        ' it. For example "alice;bob" becomes ";alice;bob". An empty or all-blank value stays
        ' empty.
        If (Len(m_strMailboxFilter) > 0 And Left$(m_strMailboxFilter, 1) <> ";") Then
            m_strMailboxFilter = ";" & m_strMailboxFilter
        End If

        Call oConfig.GetValue("ExcludeMailboxes", "")
        m_strExcludeMailboxes = Trim$(oConfig.ConfigValue)
        If (Len(m_strExcludeMailboxes) > 0 And Left$(m_strExcludeMailboxes, 1) <> ";") Then
            m_strExcludeMailboxes = ";" & m_strExcludeMailboxes
        End If

        Call oConfig.GetValue("ReportFormatTxt", "0")
        ' CBool accepts the stored text "0" or "1" as well as "True" or "False", and any non-zero
        ' number is True.
        m_bReportFormatTxt = CBool(oConfig.ConfigValue)

        Call oConfig.GetValue("ReportFormatCSV", "0")
        m_bReportFormatCSV = CBool(oConfig.ConfigValue)

        Call oConfig.GetValue("ReportFormatHTML", "0")
        m_bReportFormatHTML = CBool(oConfig.ConfigValue)

        Call oConfig.GetValue("SentInterval", "3")
        m_lSentInterval = CInt(oConfig.ConfigValue)

        Call oConfig.GetValue("ClearDel", "1")
        m_bClearDel = CBool(oConfig.ConfigValue)

        Call oConfig.GetValue("ClearSentAttach", "0")
        m_bClearSentAttach = CBool(oConfig.ConfigValue)

        Call oConfig.GetValue("EventSinkLog", "0")
        m_bEventSinkLog = Long2Bool(CInt(oConfig.ConfigValue))

        Call oConfig.GetValue("ZipAttach", "1")
        m_bZipAttach = CBool(oConfig.ConfigValue)

        Call oConfig.GetValue("StoreAttach", "0")
        m_bStoreAttach = CBool(oConfig.ConfigValue)

        Call oConfig.GetValue("ZipAllAttachments", "1")
        m_bZipAllAttachments = CBool(oConfig.ConfigValue)

        Call oConfig.GetValue("StoreAllAttachments", "1")
        m_bStoreAllAttachments = CBool(oConfig.ConfigValue)

        Call oConfig.GetValue("DeleteAllAttachments", "1")
        m_bDeleteAllAttachments = CBool(oConfig.ConfigValue)

        Call oConfig.GetValue("AttachNoDups", "0")
        m_bAttachNoDups = CBool(oConfig.ConfigValue)

        Call oConfig.GetValue("AttachPath", "")
        m_strAttachPath = oConfig.ConfigValue

        Call oConfig.GetValue("AttachVDir", "")
        m_strAttachVDir = oConfig.ConfigValue

        Call oConfig.GetValue("UseHomePath", "0")
        m_bUseHomePath = CBool(oConfig.ConfigValue)

        Call oConfig.GetValue("AttachLinkType", "0")
        ' The stored number maps by position onto enuAttachLinkType: 0 is ALTHTMLLink and 4 is
        ' ALTTextLink. It is converted with CShort first, so text that is not a whole number
        ' throws.
        m_lAttachLinkType = CShort(oConfig.ConfigValue)

        Call oConfig.GetValue("AttachSSL", "0")
        m_bAttachSSL = CBool(oConfig.ConfigValue)

        Call oConfig.GetValue("CompactStore", "0")
        m_bCompactStore = CBool(oConfig.ConfigValue)

        Call oConfig.GetValue("SentAmount", "1")
        m_lSentAmount = CInt(oConfig.ConfigValue)

        Call oConfig.GetValue("TaskLogin", "")
        m_strTaskLogin = oConfig.ConfigValue

        Call oConfig.GetValue("TaskPassword", "")
        m_strTaskPassword = oConfig.ConfigValue

        'Begin Rule Group By
        If m_bZipAttach = True And m_bZipAllAttachments = False Then
            Call oConfig.GetValue("ZipRule.Date", "0")
            m_lZipRuleDays = CInt(oConfig.ConfigValue)

            Call oConfig.GetValue("ZipRule.DateNew", "0")
            m_lZipRuleDaysNew = CInt(oConfig.ConfigValue)

            Call oConfig.GetValue("ZipRule.Size", "0")
            m_dblZipRuleSize = CDbl(oConfig.ConfigValue) * 1024
        End If

        If m_bStoreAttach = True And m_bStoreAllAttachments = False Then
            Call oConfig.GetValue("StoreRule.Date", "0")
            m_lStoreRuleDays = CInt(oConfig.ConfigValue)

            Call oConfig.GetValue("StoreRule.DateNew", "0")
            m_lStoreRuleDaysNew = CInt(oConfig.ConfigValue)

            Call oConfig.GetValue("StoreRule.Size", "0")
            m_dblStoreRuleSize = CDbl(oConfig.ConfigValue) * 1024
        End If

        ' m_bDeleteAttach is not loaded from configuration here. This group therefore runs only if
        ' a caller set that field to True before calling.
        If m_bDeleteAttach = True And m_bDeleteAllAttachments = False Then
            Call oConfig.GetValue("DeleteRule.Date", "0")
            m_lDeleteRuleDays = CInt(oConfig.ConfigValue)

            Call oConfig.GetValue("DeleteRule.DateNew", "0")
            m_lDeleteRuleDaysNew = CInt(oConfig.ConfigValue)

            Call oConfig.GetValue("DeleteRule.Size", "0")
            m_dblDeleteRuleSize = CDbl(oConfig.ConfigValue) * 1024
        End If
        'End Rule Group By

        oConfig = Nothing
    End Sub

    ''' <summary>
    ''' Reduced form of GetValuesEx that loads only the log path, log interval and event-sink flag.
    ''' Init calls it, so logging can be set up before the full settings are read.
    ''' </summary>
    Public Sub GetValues()
        Dim oConfig As New CConfig

        oConfig.m_strDBasePath = m_strDBasePath

        oConfig.GetValue(CEnv.cstrConfigLogPath, "")
        m_strLogPath = oConfig.ConfigValue

        oConfig.GetValue(CEnv.cstrConfigLogInterval, "1")
        m_lLogInterval = CInt(oConfig.ConfigValue)

        oConfig.GetValue("EventSinkLog", "0")
        m_bEventSinkLog = Long2Bool(CInt(oConfig.ConfigValue))

        oConfig = Nothing
    End Sub

    ''' <summary>
    ''' Writes the current field values to the debug log at level 20. The task password is shown as
    ''' eight asterisks when set, and as empty when not. ErrorHandler drops any failure silently, so
    ''' a logging error never stops the caller.
    ''' </summary>
    Public Sub lPrint()
        On Error GoTo ErrorHandler
        goDebug.lPrint("=====================================================", 20)
        goDebug.lPrint("Configuration Values", 20)
        goDebug.lPrint("=====================================================", 20)
        goDebug.lPrint("CEnv.m_strVersion = " & m_strVersion, 20)
        goDebug.lPrint("CEnv.m_strConnectionString = " & m_strConnectionString, 20)
        goDebug.lPrint("CEnv.m_strDBasePath = " & m_strDBasePath, 20)
        goDebug.lPrint("CEnv.m_strHelpWhatsThisPath = " & m_strHelpWhatsThisPath, 20)
        goDebug.lPrint("CEnv.m_strHelpFilePath = " & m_strHelpFilePath, 20)

        goDebug.lPrint("CEnv.m_bProcessCommandLine = " & m_bProcessCommandLine, 20)
        goDebug.lPrint("CEnv.m_bProcessSearch = " & m_bProcessSearch, 20)
        goDebug.lPrint("CEnv.m_bProcessStore = " & m_bProcessStore, 20)
        goDebug.lPrint("CEnv.m_bProcessAll = " & m_bProcessAll, 20)

        goDebug.lPrint("CEnv.m_strSearchPath = " & m_strSearchPath, 20)
        goDebug.lPrint("CEnv.m_strProcessPath = " & m_strProcessPath, 20)

        goDebug.lPrint("CEnv.m_bZipAttach = " & m_bZipAttach, 20)
        goDebug.lPrint("CEnv.m_bCompactStore = " & m_bCompactStore, 20)
        goDebug.lPrint("CEnv.m_bProcessSchedule = " & m_bProcessSchedule, 20)

        goDebug.lPrint("CEnv.m_strLogPath = " & m_strLogPath, 20)
        goDebug.lPrint("CEnv.m_lLogInterval = " & m_lLogInterval, 20)
        goDebug.lPrint("CEnv.m_lSentInterval = " & m_lSentInterval, 20)
        goDebug.lPrint("CEnv.m_bClearDel = " & m_bClearDel, 20)
        goDebug.lPrint("CEnv.m_bClearSentAttach = " & m_bClearSentAttach, 20)
        goDebug.lPrint("CEnv.m_bEventSinkLog = " & m_bEventSinkLog, 20)

        goDebug.lPrint("CEnv.m_bStoreAttach = " & m_bStoreAttach, 20)
        goDebug.lPrint("CEnv.m_bAttachNoDups = " & m_bAttachNoDups, 20)
        goDebug.lPrint("CEnv.m_strAttachPath = " & m_strAttachPath, 20)
        goDebug.lPrint("CEnv.m_strAttachVDir = " & m_strAttachVDir, 20)
        goDebug.lPrint("CEnv.m_lAttachLinkType = " & m_lAttachLinkType, 20)
        goDebug.lPrint("CEnv.m_bAttachSSL = " & m_bAttachSSL, 20)

        goDebug.lPrint("CEnv.m_bZipAllAttachments = " & m_bZipAllAttachments, 20)
        goDebug.lPrint("CEnv.m_bStoreAllAttachments = " & m_bStoreAllAttachments, 20)

        goDebug.lPrint("CEnv.m_lSentAmount = " & m_lSentAmount, 20)
        goDebug.lPrint("CEnv.m_bReportFormatTxt = " & m_bReportFormatTxt, 20)
        goDebug.lPrint("CEnv.m_bReportFormatCSV = " & m_bReportFormatCSV, 20)
        goDebug.lPrint("CEnv.m_bReportFormatHTML = " & m_bReportFormatHTML, 20)

        goDebug.lPrint("CEnv.m_lZipRuleDays = " & m_lZipRuleDays, 20)
        goDebug.lPrint("CEnv.m_lZipRuleDaysNew = " & m_lZipRuleDaysNew, 20)
        goDebug.lPrint("CEnv.m_dblZipRuleSize = " & m_dblZipRuleSize, 20)
        goDebug.lPrint("CEnv.m_lStoreRuleDays = " & m_lStoreRuleDays, 20)
        goDebug.lPrint("CEnv.m_lStoreRuleDaysNew = " & m_lStoreRuleDaysNew, 20)
        goDebug.lPrint("CEnv.m_dblStoreRuleSize = " & m_dblStoreRuleSize, 20)
        goDebug.lPrint("CEnv.m_strTaskLogin = " & m_strTaskLogin, 20)
        goDebug.lPrint("CEnv.m_strTaskPassword = " & If(Len(m_strTaskPassword) > 0, "********", ""), 20)

        goDebug.lPrint("CEnv.m_strMailboxFilter = " & m_strMailboxFilter, 20)
        goDebug.lPrint("CEnv.m_strExcludeMailboxes = " & m_strExcludeMailboxes, 20)

        Exit Sub
ErrorHandler:
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Works out the database folder and file from the registry DBase value and creates the folder
    ''' chain if it is missing. It returns True only when the file exists and its read-only
    ''' attribute is clear. The bCreateDb argument is not read, and the folders are created on every
    ''' call.
    ''' </summary>
    Private Function fncIsDatabaseOK(Optional ByRef bCreateDb As Boolean = False) As Boolean
        Dim oFso As New Scripting.FileSystemObject
        Dim lPosStart As Integer
        Dim lPosEnd As Integer
        Dim strDBFilePath As String
        Dim strDBPath As String
        Dim strDBPathPart As String
        Dim strCreateFolder As String
        Dim strPath As String
        Dim bReturn As Boolean
        Dim bReadOnly As Boolean
        Dim oFile As Scripting.File

        goDebug.lPrint("CEnv - fncIsDatabaseOK", 20)
        strDBPath = ""
        ' This lower-cased executable folder, ending in a backslash, is the default when the
        ' registry has no DBase value. In that case the path-only branch below yields that folder
        ' plus "DBase.mdb".
        strCreateFolder = LCase$(My.Application.Info.DirectoryPath)
        If Right$(strCreateFolder, 1) <> "\" Then strCreateFolder = strCreateFolder & "\"
        bReturn = True
        bReadOnly = False
        goDebug.lPrint("CEnv - MMapiExt.GetKeyValue", 20)
        Call Me.GetKeyValue(&H80000002, "SOFTWARE\Wow6432Node\ELNEVIO\ExchangeCompress\1.0", "DBase", strDBPath, strCreateFolder)
        ' A blank value counts as none, as in Init.
        If Len(Trim(strDBPath)) = 0 Then strDBPath = strCreateFolder

        strDBFilePath = LCase$(strDBPath)
        ' The ".mdb" test is made on a lower-cased copy, so "C:\Data\Store.MDB" counts as a file
        ' path. The folder is then taken from the original text, up to but not including the last
        ' backslash, which gives "C:\Data".
        lPosStart = InStr(strDBFilePath, ".mdb")
        If lPosStart > 0 Then
            'Contains Filename and Path
            strDBFilePath = strDBPath
            lPosStart = InStrRev(strDBFilePath, "\")
            strPath = Left(strDBFilePath, lPosStart - 1)
        Else
            'Only Path
            strDBFilePath = strDBPath
            ' Adds a trailing backslash only when one is missing, then appends the default file
            ' name. "D:\Db" and "D:\Db\" both become "D:\Db\DBase.mdb".
            If Mid(strDBFilePath, Len(strDBFilePath)) = "\" Then
                strPath = strDBFilePath
            Else
                strPath = strDBFilePath & "\"
            End If
            strDBFilePath = strPath & "DBase.mdb"
        End If
        goDebug.lPrint("CEnv - fncIsDatabaseOK - If Not oFso.FolderExists(strPath)", 20)
        If Not oFso.FolderExists(strPath) Then
            goDebug.lPrint("CEnv - fncIsDatabaseOK - Not oFso.FolderExists(strPath)", 20)
            'create folders
            lPosEnd = 1
            ' Creates each folder prefix in turn, ignoring errors for prefixes that already exist
            ' or cannot be made. For "C:\Data", the backslash at position 3 gives "C:\", then no
            ' further backslash is found, so "C:\Data" is created and the loop ends. The prefix is
            ' cut from the full file path. This works because that path starts with strPath in
            ' both branches above.
            While True
                lPosStart = InStr(lPosEnd, strPath, "\", vbBinaryCompare)
                If lPosStart > 0 Then
                    strDBPathPart = Left(strDBFilePath, lPosStart)
                    On Error Resume Next
                    oFso.CreateFolder(strDBPathPart)
                    On Error GoTo 0
                    lPosEnd = lPosStart + 1
                Else
                    On Error Resume Next
                    oFso.CreateFolder(strPath)
                    On Error GoTo 0
                    Exit While
                End If
            End While

        End If

        ' A missing file only makes the result False. No database file is created here.
        If Not oFso.FileExists(strDBFilePath) Then
            goDebug.lPrint("CEnv - fncIsDatabaseOK - Not oFso.FileExists(strDBPath)", 20)
            bReturn = False
        Else
            oFile = oFso.GetFile(strDBFilePath)

            ' Bit 1 of the Scripting file attributes is the read-only flag. A read-only database
            ' fails the check, because the program needs to write to it. bReadOnly is set but not
            ' returned.
            If (oFile.Attributes And Microsoft.VisualBasic.FileAttribute.ReadOnly) <> 0 Then
                bReturn = False
                bReadOnly = True
            End If
        End If

        fncIsDatabaseOK = bReturn

        ' Releases the FSO objects and ignores any error while doing so. oFile is still Nothing
        ' when the file was not found.
        On Error Resume Next
        oFile = Nothing
        oFso = Nothing
    End Function

    ''' <summary>
    ''' Returns the input with a trailing backslash added when it is missing. "C:\App" becomes
    ''' "C:\App\". An empty string is returned unchanged rather than becoming a lone backslash.
    ''' </summary>
    Private Function AddBs(ByRef pstrIn As String) As String
        Dim strResult As String

        AddBs = pstrIn
        strResult = pstrIn
        If Len(strResult) = 0 Then AddBs = strResult : Exit Function
        If Right$(strResult, 1) <> "\" Then strResult = strResult & "\"
        AddBs = strResult
    End Function


    ''' <summary>
    ''' Only &amp;H80000002 is treated as the local-machine root; any other number reads from the
    ''' current-user hive. The result is True when the value exists. When it does not, KeyVal
    ''' receives vDefault, which is Nothing if no default was given, and the result is False.
    ''' </summary>
    Public Function GetKeyValue(ByVal KeyRoot As Integer, ByVal KeyName As String, _
                                  ByVal SubKeyRef As String, ByRef KeyVal As Object, Optional ByVal vDefault As Object = Nothing) As Boolean
        Dim rValue As Object
        Dim key As String
        Dim strKeyRoot As String
        If (KeyRoot = &H80000002) Then
            strKeyRoot = "HKEY_LOCAL_MACHINE\"
        Else
            strKeyRoot = "HKEY_CURRENT_USER\"
        End If

        key = strKeyRoot & KeyName

        ' Registry.GetValue returns Nothing both when the key is missing and when the value name
        ' is absent. Both cases therefore fall through to the default.
        rValue = My.Computer.Registry.GetValue(key, SubKeyRef, Nothing)

        If rValue Is Nothing Then
            KeyVal = vDefault
            GetKeyValue = False
        Else
            KeyVal = rValue
            GetKeyValue = True
        End If

    End Function

    ''' <summary>
    ''' Same lookup, with the root given as text ending in a backslash, such as
    ''' "HKEY_LOCAL_MACHINE\". A root name that Registry.GetValue does not recognise makes it throw
    ''' instead of returning the default.
    ''' </summary>
    Public Function GetKeyValue(ByVal strKeyRoot As String, ByVal KeyName As String, _
                              ByVal SubKeyRef As String, ByRef KeyVal As Object, Optional ByVal vDefault As Object = Nothing) As Boolean
        Dim rValue As Object
        Dim key As String

        key = strKeyRoot & KeyName

        rValue = My.Computer.Registry.GetValue(key, SubKeyRef, Nothing)

        If rValue Is Nothing Then
            KeyVal = vDefault
            GetKeyValue = False
        Else
            KeyVal = rValue
            GetKeyValue = True
        End If
    End Function

End Class
