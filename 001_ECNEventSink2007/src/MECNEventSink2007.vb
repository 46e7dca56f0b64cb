''' <summary>
''' The objects that the sink's classes share, set up on first use by CECNEventSink2007 and
''' CECNLog, and the helpers that CEnv calls.
''' </summary>
Module MECNEventSink2007

    Public goDebug As CDebug
    Public goEnv As CEnv
    Public goECNLog As CECNLog

    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002

    Function Long2Bool(ByRef lIn As Integer) As Boolean

        If lIn Then
            Long2Bool = True
        Else
            Long2Bool = False
        End If

    End Function

End Module
