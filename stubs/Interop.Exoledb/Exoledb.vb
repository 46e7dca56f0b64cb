' Plain stand-in for the mail store's event interop (the store is a host program that is not to be
' had here): the interfaces and the record that the event sink is handed, and the event flags.
Namespace Interop.Exoledb

    Public Interface IExStoreEventInfo
    End Interface

    Public Interface IExStoreDispEventInfo
        ReadOnly Property EventRecord() As Interop.msado28.Record
    End Interface

    Public Interface IExStoreSyncEvents
        Sub OnSyncSave(ByVal pEventInfo As IExStoreEventInfo, ByVal bstrURLItem As String, ByVal lFlags As Integer)
        Sub OnSyncDelete(ByVal pEventInfo As IExStoreEventInfo, ByVal bstrURLItem As String, ByVal lFlags As Integer)
    End Interface

    Public Module EVT_FLAGS
        Public Const EVT_NEW_ITEM As Integer = &H1
        Public Const EVT_IS_COLLECTION As Integer = &H2
        Public Const EVT_REPLICATED_ITEM As Integer = &H4
        Public Const EVT_IS_DELIVERED As Integer = &H8
        Public Const EVT_INITNEW As Integer = &H40
        Public Const EVT_MOVE As Integer = &H100
        Public Const EVT_COPY As Integer = &H200
        Public Const EVT_SYNC_BEGIN As Integer = &H1000000
        Public Const EVT_SYNC_COMMITTED As Integer = &H2000000
        Public Const EVT_SYNC_ABORTED As Integer = &H4000000
        Public Const EVT_INVALID_SOURCE_URL As Integer = &H20000000
        Public Const EVT_INVALID_URL As Integer = &H40000000
    End Module

End Namespace

Namespace Interop.msado28

    ''' <summary>The item's record, which the sink closes when it is done; like any COM object it
    ''' is used by reference.</summary>
    Public Class Record
        Inherits MarshalByRefObject

        Public Sub Close()
        End Sub
    End Class

End Namespace
