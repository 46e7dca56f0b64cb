Imports System.EnterpriseServices
Imports System.Runtime.InteropServices

''' <summary>
''' COM+ component that handles synchronous save events from the Exchange store; each save first
''' sets up the shared goDebug and goEnv objects, and only the commit phase writes a log row.
''' </summary>
Public Class CECNEventSink2007
    Inherits System.EnterpriseServices.ServicedComponent
    Implements Interop.Exoledb.IExStoreSyncEvents
    Const LOGFILE As String = "C:\\ECNEventSink2007.txt"


    ''' <summary>
    ''' Exceptions are caught and logged here, so they are not returned to the store.
    ''' </summary>
    Public Sub OnSyncSave(ByVal pEventInfo As Interop.Exoledb.IExStoreEventInfo, ByVal bstrURLItem As String, ByVal lFlags As Integer) Implements Interop.Exoledb.IExStoreSyncEvents.OnSyncSave
        Dim oPropertyBagEx As Interop.Exoledb.IExStoreDispEventInfo
        Dim oEventRecord As Interop.msado28.Record

        Try

            Call InitEnv()

            oPropertyBagEx = pEventInfo
            oEventRecord = oPropertyBagEx.EventRecord

            ' A flag test is true only when every bit of the constant is set in lFlags.
            If (EVT_SYNC_BEGIN = (lFlags And EVT_SYNC_BEGIN)) Then

            ElseIf (EVT_SYNC_COMMITTED = (lFlags And EVT_SYNC_COMMITTED)) Then
                Call ProcessCommitSave(pEventInfo, bstrURLItem, lFlags)
            ElseIf (EVT_SYNC_ABORTED = (lFlags And EVT_SYNC_ABORTED)) Then

            End If

            If ((EVT_IS_DELIVERED = (lFlags And EVT_IS_DELIVERED)) OrElse _
                (EVT_MOVE = (lFlags And EVT_MOVE)) OrElse _
                (EVT_COPY = (lFlags And EVT_COPY))) Then

            End If
        Catch excpt As Exception
            goDebug.lPrint("Exception message: " & excpt.Message)
        End Try




        If oEventRecord IsNot Nothing Then oEventRecord.Close()

    End Sub

    Public Sub OnSyncDelete(ByVal pEventInfo As Interop.Exoledb.IExStoreEventInfo, ByVal bstrURLItem As String, ByVal lFlags As Integer) Implements Interop.Exoledb.IExStoreSyncEvents.OnSyncDelete

    End Sub

    ''' <summary>
    ''' For delivered items, writes one log row with command 0, the current time and the item URL,
    ''' using the shared goECNLog. The table is created and opened only on first use, and any error
    ''' is reported through ErrorLog instead of being raised.
    ''' </summary>
    Public Sub ProcessCommitSave(ByVal pEventInfo As Interop.Exoledb.IExStoreEventInfo, ByVal bstrURLItem As String, ByVal lFlags As Integer)
        Dim oPropertyBagEx As Interop.Exoledb.IExStoreDispEventInfo
        Dim oEventRecord As Interop.msado28.Record

        On Error GoTo ProcessCommitSave_Error

        ' Written at the default level 20, so it appears only when the log level is raised, for
        ' example to 99 by the event-sink setting.
        EventLog("ProcessCommitSave", bstrURLItem, lFlags, "Commit Phase") 'DEBUG ONLY

        oPropertyBagEx = pEventInfo
        oEventRecord = oPropertyBagEx.EventRecord

        If ((EVT_IS_DELIVERED = (lFlags And EVT_IS_DELIVERED))) Then
            If goECNLog Is Nothing Then
                goECNLog = New CECNLog
                goECNLog.OpenTable()
            End If
            ' goECNLog is shared by every event, so each call sets every field it writes before
            ' Add.
            goECNLog.Init()
            goECNLog.m_lngCommand = 0
            goECNLog.m_dtmTimestamp = Now
            goECNLog.m_strURL = bstrURLItem
            goECNLog.Add()

        End If

ProcessCommitSave_Exit:
        Exit Sub

ProcessCommitSave_Error:
        ErrorLog("ProcessCommitSave", Err.Number & vbTab & Err.Description, bstrURLItem, lFlags)
    End Sub

    ' Utility Function
    Public Sub EventLog(ByRef EventName As String, ByVal bstrURLItem As String, Optional ByVal lFlags As Integer = 0, Optional ByRef bstrComment As String = "")

        ' Creates the shared objects if missing; unlike InitEnv, it raises the log level only when
        ' goEnv is newly created here.
        If goDebug Is Nothing Then
            goDebug = New CDebug
        End If

        If goEnv Is Nothing Then
            goEnv = New CEnv
            goEnv.Init()

            goDebug.strLogPath = goEnv.m_strLogPath

            If (goEnv.m_bEventSinkLog = True) Then
                goDebug.m_lLogLevel = 99
            End If

        End If
        goDebug.lPrint("Event: " & EventName & " URL: " & bstrURLItem)
        goDebug.lPrint("--->URL  : " & bstrURLItem)
        goDebug.lPrint("--->Flags: " & ReturnEXOLEDBFlags(lFlags))

    End Sub

    ' Utility Function
    ' for debug purpose
    Public Sub ErrorLog(ByRef EventName As String, ByRef errString As String, ByVal bstrURLItem As String _
        , Optional ByVal lFlags As Integer = 0)

        ' Level 1 makes error lines visible at any log level of 1 or above; goDebug must already
        ' exist.
        goDebug.lPrint(New String("*"c, 35) & "E R R O R " & New String("*"c, 35), 1)
        goDebug.lPrint("--->Event Name  :" & vbTab & EventName, 1)
        goDebug.lPrint("--->URL of Source Item:" & vbTab & bstrURLItem, 1)
        goDebug.lPrint("--->Flags = " & ReturnEXOLEDBFlags(lFlags), 1)
        goDebug.lPrint("--->Error = " & errString, 1)

    End Sub

    ' Utility Function
    ' Return Flags
    Public Function ReturnEXOLEDBFlags(ByRef lFlags As Integer, Optional ByRef blnFreshy As Boolean = True) As String
        Dim strTmp As String

        ' The hex value comes first, then the name of each set flag in a fixed order; for example,
        ' 0 gives " Flags (0x0):" with no names.
        strTmp = " Flags (0x" & Hex(lFlags) & "):"

        Try
            If (lFlags And EVT_NEW_ITEM) > 0 Then
                strTmp = strTmp & " EVT_NEW_ITEM "
            End If

            If (lFlags And EVT_IS_COLLECTION) > 0 Then
                strTmp = strTmp & " EVT_IS_COLLECTION "
            End If

            If (lFlags And EVT_REPLICATED_ITEM) > 0 Then
                strTmp = strTmp & " EVT_REPLICATED_ITEM "
            End If

            If (lFlags And EVT_IS_DELIVERED) > 0 Then
                strTmp = strTmp & " EVT_IS_DELIVERED "
            End If

            If (lFlags And EVT_INITNEW) > 0 Then
                strTmp = strTmp & " EVT_INITNEW "
            End If

            If (lFlags And EVT_MOVE) > 0 Then
                strTmp = strTmp & " EVT_MOVE "
            End If

            If (lFlags And EVT_COPY) > 0 Then
                strTmp = strTmp & " EVT_COPY "
            End If

            If (lFlags And EVT_SYNC_BEGIN) > 0 Then
                strTmp = strTmp & " EVT_SYNC_BEGIN "
            End If

            If (lFlags And EVT_SYNC_COMMITTED) > 0 Then
                strTmp = strTmp & " EVT_SYNC_COMMITTED "
            End If

            If (lFlags And EVT_SYNC_ABORTED) > 0 Then
                strTmp = strTmp & " EVT_SYNC_ABORTED "
            End If

            If (lFlags And EVT_INVALID_SOURCE_URL) > 0 Then
                strTmp = strTmp & " EVT_INVALID_SOURCE_URL "
            End If

            If (lFlags And EVT_INVALID_URL) > 0 Then
                strTmp = strTmp & " EVT_INVALID_URL "
            End If

            Return strTmp

        Catch excpt As Exception
            Return "Exception message: " & excpt.Message
        End Try

    End Function

    ''' <summary>
    ''' goDebug is created before goEnv; the log path is copied only when goEnv is first created,
    ''' while the level is set to 99 on every call whenever event-sink logging is on.
    ''' </summary>
    Private Sub InitEnv()
        If goDebug Is Nothing Then
            goDebug = New CDebug
        End If

        If goEnv Is Nothing Then
            goEnv = New CEnv
            goEnv.Init()
            goDebug.strLogPath = goEnv.m_strLogPath

        End If

        If (goEnv.m_bEventSinkLog = True) Then
            goDebug.m_lLogLevel = 99
        End If

    End Sub


End Class
