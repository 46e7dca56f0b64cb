' Example start of the event sink: it does the mail store's part and no more. For each item URL on
' its command line it hands a real CECNEventSink2007 the save of a delivered new item, first the
' begin phase, then the commit phase, as the store does. Like the store, it loads the sink where
' there is no managed program of its own: in an application domain of its own.
Imports Interop.Exoledb

Module StoreExample

    ''' <summary>The event info that the store hands the sink with each event.</summary>
    Private Class CEventInfo
        Inherits MarshalByRefObject
        Implements IExStoreEventInfo, IExStoreDispEventInfo

        Private ReadOnly m_oRecord As New Interop.msado28.Record

        Public ReadOnly Property EventRecord() As Interop.msado28.Record Implements IExStoreDispEventInfo.EventRecord
            Get
                Return m_oRecord
            End Get
        End Property
    End Class

    Sub Main(ByVal args() As String)
        Dim oStore As AppDomain = AppDomain.CreateDomain("store")
        Dim oSink As IExStoreSyncEvents = oStore.CreateInstanceAndUnwrap("ECNEventSink2007", "ECNEventSink2007.CECNEventSink2007")
        Dim lFlags As Integer = EVT_NEW_ITEM Or EVT_IS_DELIVERED

        For Each strURL As String In args
            oSink.OnSyncSave(New CEventInfo, strURL, lFlags Or EVT_SYNC_BEGIN)
            oSink.OnSyncSave(New CEventInfo, strURL, lFlags Or EVT_SYNC_COMMITTED)
        Next
    End Sub

End Module
