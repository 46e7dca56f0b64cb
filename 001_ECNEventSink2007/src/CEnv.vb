Imports System.Enterpriseservices
Imports Interop.Exoledb


Imports System.Runtime.InteropServices
Imports Interop.Scrrun
''' <summary>
''' Holds the tool's settings as public fields and checks the settings database. Init sets
''' m_strDBasePath from the registry, or the application folder, before GetValues or GetValuesEx
''' copy it into a fresh CConfig. GetValuesEx loads the full set. GetValues loads only the logging
''' subset. lPrint writes the current field values to goDebug. IsDatabaseOK re-runs the file system
''' check on every read.
''' </summary>
Public Class CEnv
    ''' <summary>
    ''' Appended to the registry path when that path does not already name an .mdb file.
    ''' </summary>
    Const cmstrDBaseName As String = "dBase.mdb"
    ''' <summary>
    ''' Joined after csHTMLPath by the HelpFilePath setter. For example, "C:\Help" becomes
    ''' "C:\Help\ExchangeCompress.chm::/whatthis.txt".
    ''' </summary>
    Const csHTMLSubPath As String = "::/whatthis.txt"
    Const csHTMLPath As String = "\ExchangeCompress.chm"
    Const cstrConfigRootPath As String = "ROOTPATH"
    ''' <summary>
    ''' Key names handed to CConfig.GetValue. Only LOGPATH and LOGINTERVAL are read in this class.
    ''' </summary>
    Const cstrConfigLogInterval As String = "LOGINTERVAL"
    Const cstrConfigLogPath As String = "LOGPATH"
    Const cstrConfigTimeEnd As String = "TIMEEND"
    Const cstrConfigTimeStart As String = "TIMESTART"

    Public m_strConnectionString As String
    Public m_strDBasePath As String
    Public m_strHelpWhatsThisPath As String
    Public m_strHelpFilePath As String

    ''' <summary>
    ''' Captured once in the constructor, so it keeps the object's creation time unless a caller
    ''' overwrites it.
    ''' </summary>
    Public m_dtCurrentDate As Date

    'Command Line Flags
    Public m_bProcessCommandLine As Boolean
    ''' <summary>
    ''' These command line fields are never set in this class. Callers fill them, and lPrint only
    ''' logs them.
    ''' </summary>
    Public m_bProcessSearch As Boolean
    Public m_bProcessStore As Boolean
    Public m_bProcessAll As Boolean
    Public m_strSearchPath As String
    Public m_strProcessPath As String

 
    Public m_bZipAttach As Boolean
    Public m_bCompactStore As Boolean
    Public m_bProcessSchedule As Boolean

    Public m_bProcessFixHREF As Boolean
    ''' <summary>
    ''' Starts as FAPDoNotFix in the constructor.
    ''' </summary>
    Public m_lProcessFixHREF As enuFixAttachPath

    Public m_bECNEnabled As Boolean

    Public m_strLogPath As String
    ''' <summary>
    ''' After loading, this is either empty or begins with ";". m_strExcludeMailboxes follows the
    ''' same rule.
    ''' </summary>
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
    ''' <summary>
    ''' Read as a number and narrowed with CShort. For example, a stored "2" gives ALTShortCut.
    ''' </summary>
    Public m_lAttachLinkType As enuAttachLinkType
    Public m_bAttachSSL As Boolean
    ''' <summary>
    ''' GetValuesEx does not load this flag, yet it decides whether the delete rule fields are read.
    ''' Whatever value a caller set beforehand applies.
    ''' </summary>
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
    ''' <summary>
    ''' Held in bytes, not kilobytes. The same holds for m_dblStoreRuleSize and m_dblDeleteRuleSize.
    ''' </summary>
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


    '
    '     By Value rather than Reference, hence use of different names
    '     for return values to ensure correct procedure called.
    '

    ' Retrieve a key by straight node path
    '
    Private Declare Function RegOpenKeyEx Lib "advapi32" Alias "RegOpenKeyExA" _
        (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions _
        As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer

    '
    ' Read the value from the key that was generated by RegOpenKeyEx
    '
    Private Declare Function RegQueryValueEx Lib "advapi32" Alias _
           "RegQueryValueExA" (ByVal hKey As Integer, _
           ByVal lpValueName As String, ByVal lpReserved As Integer, _
           ByRef lpType As Integer, ByVal lpData As String, _
           ByRef lpcbData As Integer) As Integer

    ''' <summary>
    ''' These three declarations share one alias and differ only in how lpData is marshalled:
    ''' String, Integer or Double. The compiler picks one by the argument type. GetKeyValue below
    ''' reads through My.Computer.Registry instead.
    ''' </summary>
    Private Declare Function RegQueryValueEx1 Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As String, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegQueryValueEx1 Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegQueryValueEx1 Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Double, ByRef lpcbData As Integer) As Integer

    '
    ' Close the key opened by RegOpenKeyEx
    '
    Private Declare Function RegCloseKey Lib "advapi32" (ByVal hKey As Integer) As Integer

    ''' <summary>
    ''' The numeric values match the AttachLinkType setting stored in the database.
    ''' </summary>
    Enum enuAttachLinkType
        ALTHTMLLink = 0
        ALTHTMLText = 1
        ALTShortCut = 2
        ALTFileLink = 3
        ALTTextLink = 4
    End Enum

    Enum enuFixAttachPath
        FAPDoNotFix = 0
        FAPFixHTML = 1
        FAPReplacePathString = 2
    End Enum

    Public ReadOnly Property ConnectionString() As String
        Get
            ConnectionString = m_strConnectionString

        End Get
    End Property

    ''' <summary>
    ''' Each Get calls fncIsDatabaseOK again. Reading this property can therefore create folders and
    ''' read the registry every time.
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
    ''' The setter is the only place m_strHelpWhatsThisPath changes, so the two paths stay in step.
    ''' </summary>
    Public Property HelpFilePath() As String
        Get
            HelpFilePath = m_strHelpFilePath
        End Get
        Set(ByVal strEdit As String)
            m_strHelpFilePath = strEdit
            m_strHelpWhatsThisPath = strEdit & csHTMLPath & csHTMLSubPath
        End Set
    End Property

    Public ReadOnly Property HelpWhatsThisPath() As String
        Get
            HelpWhatsThisPath = m_strHelpWhatsThisPath
        End Get
    End Property

    ''' <summary>
    ''' Sets the fix-HREF defaults, the version text and the creation time. It runs once from New.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        '
        m_bProcessFixHREF = False
        m_lProcessFixHREF = enuFixAttachPath.FAPDoNotFix
        '
        m_strVersion = My.Application.Info.Version.Major.ToString + "." + My.Application.Info.Version.Minor.ToString + "." + My.Application.Info.Version.Revision.ToString
        '
        m_dtCurrentDate = Now
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Finds the database path (the registry value DBase, else dBase.mdb in the application folder;
    ''' dBase.mdb in the folder that DBase names, where it names no file) and builds the connection
    ''' string. Only when the database is there are the help paths, the ECN flag and the logging
    ''' settings read; any error ends Init without reaching the caller.
    ''' </summary>
    Public Sub Init()
        On Error GoTo ErrorHandler
        Dim strPath As String, strKeyValue As String = ""
        goDebug.lPrint("CEnv - Init", 20)
        strPath = AddBs(My.Application.Info.DirectoryPath) & cmstrDBaseName

        GetKeyValue(HKEY_LOCAL_MACHINE, "SOFTWARE\Wow6432Node\ELNEVIO\ExchangeCompress\1.0", "DBase", strKeyValue, strPath)
        If Len(Trim(strKeyValue)) > 0 Then strPath = strKeyValue
        If InStr(LCase(strPath), ".mdb") = 0 Then strPath = AddBs(strPath) & cmstrDBaseName
        m_strDBasePath = strPath
        goDebug.lPrint("CEnv - m_strDBasePath - " & m_strDBasePath, 20)

        m_strConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strPath & ";Persist Security Info=False"
        If IsDatabaseOK(True) = False Then
            Err.Raise(vbObjectError + 513, , "Database Not Found")
        End If

        m_strHelpFilePath = My.Application.Info.DirectoryPath & csHTMLPath
        m_strHelpWhatsThisPath = m_strHelpFilePath & csHTMLSubPath

        GetKeyValue(HKEY_LOCAL_MACHINE, "SOFTWARE\Wow6432Node\ELNEVIO\ExchangeCompress\1.0", "ECNEnable", strKeyValue, False)
        m_bECNEnabled = CBool(strKeyValue)

        GetValues()

        Exit Sub
ErrorHandler:
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Each GetValue call leaves its result in oConfig.ConfigValue, and the next line reads it. A
    ''' GetValue call and its assignment must stay adjacent, or a field would take another key's
    ''' value. Numeric text converts on assignment: "0" gives False and "1" gives True. The method
    ''' has no error handler, so a value that cannot be converted raises to the caller.
    ''' </summary>
    Public Sub GetValuesEx()

        '//Retrieve the configuration data values from the database
        '//and add them, as properties to the class
        Dim oConfig As CConfig

        oConfig = New CConfig
        oConfig.m_strDBasePath = m_strDBasePath

        '//Set the default values where applicable
        oConfig.GetValue(cstrConfigLogPath, "")
        m_strLogPath = oConfig.ConfigValue


        oConfig.GetValue(cstrConfigLogInterval, "1")
        m_lLogInterval = oConfig.ConfigValue

        '//Global Mailbox Filter
        oConfig.GetValue("MailboxFilter", "")
        m_strMailboxFilter = Trim(oConfig.ConfigValue)
        ' The text is trimmed first, then a ";" is added in front if missing. "sales;hr" becomes
        ' ";sales;hr", ";sales" is unchanged, and empty stays empty. Left on an empty string
        ' returns "", so the non-short-circuit And is harmless here.
        If Len(m_strMailboxFilter) > 0 And Left(m_strMailboxFilter, 1) <> ";" Then
            m_strMailboxFilter = ";" & m_strMailboxFilter
        End If
        '//Global Mailbox Exclusions
        oConfig.GetValue("ExcludeMailboxes", "")
        m_strExcludeMailboxes = Trim(oConfig.ConfigValue)
        If Len(m_strExcludeMailboxes) > 0 And Left(m_strExcludeMailboxes, 1) <> ";" Then
            m_strExcludeMailboxes = ";" & m_strExcludeMailboxes
        End If

        '//Report File Format
        oConfig.GetValue("ReportFormatTxt", "0")
        m_bReportFormatTxt = oConfig.ConfigValue

        oConfig.GetValue("ReportFormatCSV", "0")
        m_bReportFormatCSV = oConfig.ConfigValue

        oConfig.GetValue("ReportFormatHTML", "0")
        m_bReportFormatHTML = oConfig.ConfigValue

        oConfig.GetValue("SentInterval", "3")
        m_lSentInterval = oConfig.ConfigValue


        oConfig.GetValue("ClearDel", "1")
        m_bClearDel = oConfig.ConfigValue

        oConfig.GetValue("ClearSentAttach", "0")
        m_bClearSentAttach = oConfig.ConfigValue

        oConfig.GetValue("EventSinkLog", "0")
        ' Converted through Long2Bool, unlike the other flags, which rely on implicit conversion.
        m_bEventSinkLog = Long2Bool(oConfig.ConfigValue)

        '' Attachments
        oConfig.GetValue("ZipAttach", "1")
        m_bZipAttach = oConfig.ConfigValue

        oConfig.GetValue("StoreAttach", "0")
        m_bStoreAttach = oConfig.ConfigValue

        '//Global Attachment Options
        oConfig.GetValue("ZipAllAttachments", "1")
        m_bZipAllAttachments = oConfig.ConfigValue

        oConfig.GetValue("StoreAllAttachments", "1")
        m_bStoreAllAttachments = oConfig.ConfigValue

        oConfig.GetValue("DeleteAllAttachments", "1")
        m_bDeleteAllAttachments = oConfig.ConfigValue


        oConfig.GetValue("AttachNoDups", "0")
        m_bAttachNoDups = oConfig.ConfigValue

        oConfig.GetValue("AttachPath", "")
        m_strAttachPath = oConfig.ConfigValue

        oConfig.GetValue("AttachVDir", "")
        m_strAttachVDir = oConfig.ConfigValue

        oConfig.GetValue("UseHomePath", "0")
        m_bUseHomePath = oConfig.ConfigValue

        oConfig.GetValue("AttachLinkType", "0")
        m_lAttachLinkType = CShort(oConfig.ConfigValue)

        oConfig.GetValue("AttachSSL", "0")
        m_bAttachSSL = oConfig.ConfigValue

        oConfig.GetValue("CompactStore", "0")
        m_bCompactStore = oConfig.ConfigValue


        oConfig.GetValue("SentAmount", "1")
        m_lSentAmount = oConfig.ConfigValue

        oConfig.GetValue("TaskLogin", "")
        m_strTaskLogin = oConfig.ConfigValue

        oConfig.GetValue("TaskPassword", "")
        m_strTaskPassword = oConfig.ConfigValue

        ' Rule values load only when zipping is on and not applied to all attachments. Otherwise
        ' the fields keep their earlier values, which are 0 on a new object. The store and delete
        ' blocks follow the same pattern.
        If m_bZipAttach And Not m_bZipAllAttachments Then
            oConfig.GetValue("ZipRule.Date", "0")
            m_lZipRuleDays = oConfig.ConfigValue

            oConfig.GetValue("ZipRule.DateNew", "0")
            m_lZipRuleDaysNew = oConfig.ConfigValue

            oConfig.GetValue("ZipRule.Size", "0")
            ' For example, a stored "500" gives 512000 bytes.
            m_dblZipRuleSize = CDbl(oConfig.ConfigValue) * 1024 '//value comes in KBs, so multiply by 1024 to get value in bytes
        End If
        If m_bStoreAttach And Not m_bStoreAllAttachments Then
            oConfig.GetValue("StoreRule.Date", "0")
            m_lStoreRuleDays = oConfig.ConfigValue

            oConfig.GetValue("StoreRule.DateNew", "0")
            m_lStoreRuleDaysNew = oConfig.ConfigValue

            oConfig.GetValue("StoreRule.Size", "0")
            m_dblStoreRuleSize = CDbl(oConfig.ConfigValue) * 1024 '//value comes in KBs, so multiply by 1024 to get value in bytes
        End If
        ' This gate depends on m_bDeleteAttach as set by a caller, since this method never reads
        ' it from the database.
        If m_bDeleteAttach And Not m_bDeleteAllAttachments Then
            oConfig.GetValue("DeleteRule.Date", "0")
            m_lDeleteRuleDays = oConfig.ConfigValue

            oConfig.GetValue("DeleteRule.DateNew", "0")
            m_lDeleteRuleDaysNew = oConfig.ConfigValue

            oConfig.GetValue("DeleteRule.Size", "0")
            m_dblDeleteRuleSize = CDbl(oConfig.ConfigValue) * 1024 '//value comes in KBs, so multiply by 1024 to get value in bytes

        End If

        ' Drops the reference once all values have been copied into fields.
        oConfig = Nothing

    End Sub

    ''' <summary>
    ''' Loads only the log path, the log interval and the event sink log flag. All other fields keep
    ''' their current values.
    ''' </summary>
    Public Sub GetValues()

        '//Retrieve the configuration data values from the database
        '//and add them, as properties to the class
        Dim oConfig As CConfig

        oConfig = New CConfig
        oConfig.m_strDBasePath = m_strDBasePath

        '//Set the default values where applicable
        oConfig.GetValue(cstrConfigLogPath, "")
        m_strLogPath = oConfig.ConfigValue


        oConfig.GetValue(cstrConfigLogInterval, "1")
        m_lLogInterval = oConfig.ConfigValue

        oConfig.GetValue("EventSinkLog", "0")
        m_bEventSinkLog = Long2Bool(oConfig.ConfigValue)


        oConfig = Nothing

    End Sub

    ''' <summary>
    ''' Writes every entry at level 20. Any error jumps to ProcExit, which skips the remaining lines
    ''' and raises nothing to the caller.
    ''' </summary>
    Public Sub lPrint()
        On Error GoTo Errorhandler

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

        'Attachment parameters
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
        ' A fixed run of asterisks replaces the password, so neither its text nor its length
        ' reaches the log.
        goDebug.lPrint("CEnv.m_strTaskPassword = " & If(Len(m_strTaskPassword) > 0, "********", ""), 20)

        goDebug.lPrint("CEnv.m_strMailboxFilter = " & m_strMailboxFilter, 20)
        goDebug.lPrint("CEnv.m_strExcludeMailboxes = " & m_strExcludeMailboxes, 20)

ProcExit:
        Exit Sub
Errorhandler:
        GoTo ProcExit

    End Sub

    ''' <summary>
    ''' Finds the database path in the registry and falls back to the application folder. It creates
    ''' any missing folders on that path, then returns False if the file is absent or read-only and
    ''' True otherwise. Failures to create a folder are ignored, so a path that cannot be created
    ''' ends in the FileExists check returning False.
    ''' </summary>
    Private Function fncIsDatabaseOK(Optional ByRef bCreateDb As Boolean = False) As Boolean

        'Check to see if the dbase.mdb database exists
        Dim bReadOnly As Boolean
        Dim iPos As Integer
        Dim iLastPos As Integer

        Dim oFso As New Interop.Scrrun.FileSystemObject
        Dim oFile As Interop.Scrrun.File

        Dim strSearch As String
        Dim strDir As String
        Dim strComp As String
        Dim strFileName As String
        Dim strPath As String  '//Directory for dBase location


        goDebug.lPrint("CEnv - fncIsDatabaseOK", 20)

        strFileName = ""

        ' Lowercased and given a trailing backslash. It becomes the value of strFileName when the
        ' registry value is missing.
        strDir = AddBs(My.Application.Info.DirectoryPath)
        strDir = LCase(strDir)

        fncIsDatabaseOK = True
        bReadOnly = False


        goDebug.lPrint("CEnv - MMapiExt.GetKeyValue", 20)
        '//Path for dBase.mdb file from the Registry, or the application directory
        GetKeyValue(HKEY_LOCAL_MACHINE, "SOFTWARE\Wow6432Node\ELNEVIO\ExchangeCompress\1.0", "DBase", strFileName, strDir)
        ' A blank value counts as none, as in Init.
        If Len(Trim(strFileName)) = 0 Then strFileName = strDir
        ' The search for ".mdb" runs on a lowercase copy so that it ignores case. Both branches
        ' then go back to the original text.
        strComp = LCase(strFileName)

        '//Check to see if the path has the db name appended to it
        iPos = InStr(strComp, ".mdb")

        ' Here the value names the file, and strPath is everything before the last backslash. For
        ' example, "D:\Data\dBase.mdb" gives strPath "D:\Data".
        If iPos > 0 Then
            strComp = strFileName
            iPos = InStrRev(strComp, "\")
            strPath = Left(strComp, iPos - 1)

        Else
            strComp = strFileName
            ' Checks the last character, so "D:\Data" and "D:\Data\" both give strPath "D:\Data\"
            ' and strComp "D:\Data\dBase.mdb".
            If Mid(strComp, Len(strComp)) = "\" Then
                strPath = strComp
            Else
                strPath = strComp & "\"
            End If

            strComp = strPath & cmstrDBaseName
        End If

        goDebug.lPrint("CEnv - fncIsDatabaseOK - If Not oFso.FolderExists(strPath)", 20)
        If Not oFso.FolderExists(strPath) Then
            goDebug.lPrint("CEnv - fncIsDatabaseOK - Not oFso.FolderExists(strPath)", 20)

            ' Creates each ancestor folder in turn. For "D:\A\B\" it tries "D:\", then "D:\A\",
            ' then "D:\A\B\", and finally strPath itself. Taking prefixes of strComp is equivalent
            ' because strComp always begins with strPath.
            iLastPos = 1
            Do
                iPos = InStr(iLastPos, strPath, "\")

                If iPos > 0 Then
                    strSearch = Left(strComp, iPos)

                    ' An existing folder or a drive root raises an error. The error is suppressed
                    ' so that the loop goes on to the deeper levels.
                    On Error Resume Next
                    oFso.CreateFolder(strSearch)
                    On Error GoTo 0

                    iLastPos = iPos + 1
                Else
                    On Error Resume Next
                    oFso.CreateFolder(strPath)
                    On Error GoTo 0

                    Exit Do
                End If
            Loop

        End If

        ' Folder creation never makes the file itself, so a fresh path still returns False here.
        If Not oFso.FileExists(strComp) Then
            goDebug.lPrint("CEnv - fncIsDatabaseOK - Not oFso.FileExists(strDBPath)", 20)
            fncIsDatabaseOK = False

        Else
            oFile = oFso.GetFile(strComp)
            ' A read-only file counts as unusable, because the settings must be writable.
            If (CInt(oFile.Attributes) And Microsoft.VisualBasic.FileAttribute.ReadOnly) <> 0 Then
                fncIsDatabaseOK = False
                bReadOnly = True
            End If
        End If

        ' Errors from here on are ignored so that releasing the COM objects cannot fail the check.
        On Error Resume Next
        oFile = Nothing
        oFso = Nothing

    End Function

    ''' <summary>
    ''' An empty input stays empty rather than becoming "\". The argument is ByRef but is never
    ''' changed.
    ''' </summary>
    Private Function AddBs(ByRef pstrIn As String) As String
        Dim strTemp As String
        strTemp = pstrIn
        If Len(strTemp) = 0 Then
            AddBs = strTemp
            Exit Function
        End If

        If Right(strTemp, 1) <> "\" Then
            strTemp = strTemp & "\"
        End If

        AddBs = strTemp

    End Function

    ''' <summary>
    ''' The caller supplies the root as text with its trailing backslash, for example
    ''' "HKEY_CURRENT_USER\" followed by the key name. Registry.GetValue returns Nothing both for a
    ''' missing key and for a missing value, since Nothing is the default passed. Either case
    ''' returns False and puts vDefault in KeyVal.
    ''' </summary>
    Public Function GetKeyValue(ByVal strKeyRoot As String, ByVal KeyName As String, ByVal SubKeyRef As String, ByRef KeyVal As Object, Optional ByVal vDefault As Object = Nothing) As Boolean

        'KeyVal parameter is an object because it can generally be a String or a 32 bit binary integer. For values that are greater than 32 bits you need to call the function with a String.
        Dim vValue As Object
        Dim SubKeyValue As String

        'Concatenate the root key and the key name.
        SubKeyValue = strKeyRoot & KeyName

        'Read the registry entry.
        'If SubKeyRef is an empty string or nothing then the default value was requested.
        vValue = My.Computer.Registry.GetValue(SubKeyValue, SubKeyRef, Nothing)

        If vValue Is Nothing Then
            KeyVal = vDefault
            GetKeyValue = False

        Else
            KeyVal = vValue
            GetKeyValue = True

        End If

    End Function

    ''' <summary>
    ''' Maps the numeric root to its text name, then reads the value the same way as the string
    ''' overload. A String variable passed as KeyVal receives the result converted back from Object
    ''' when the call returns.
    ''' </summary>
    Public Function GetKeyValue(ByVal KeyRoot As Integer, ByVal KeyName As String, ByVal SubKeyRef As String, ByRef KeyVal As Object, Optional ByVal vDefault As Object = Nothing) As Boolean
        'KeyVal parameter is an object because it can generally be a String or a 32 bit binary integer. For values that are greater than 32 bits you need to call the function with a String.

        Dim vValue As Object
        Dim RootKeyStr As String
        Dim SubKeyValue As String

        'Return the root string. Entries other than HKEY_LOCAL_MACHINE are read from HKEY_CURRENT_USER.
        If KeyRoot = HKEY_LOCAL_MACHINE Then
            RootKeyStr = "HKEY_LOCAL_MACHINE\"
        Else
            RootKeyStr = "HKEY_CURRENT_USER\"
        End If

        'Concatenate the root key and the key name.
        SubKeyValue = RootKeyStr & KeyName

        'Read the registry entry.
        'If SubKeyRef is an empty string or nothing then the default value was requested.
        vValue = My.Computer.Registry.GetValue(SubKeyValue, SubKeyRef, Nothing)

        If vValue Is Nothing Then
            KeyVal = vDefault
            GetKeyValue = False

        Else
            KeyVal = vValue
            GetKeyValue = True

        End If

    End Function

End Class
