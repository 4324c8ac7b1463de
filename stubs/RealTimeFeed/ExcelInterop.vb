' Stands in for the RTD interfaces of the Excel primary interop assembly (Microsoft.Office.Interop.Excel),
' with the members RealTimeToDB's rdServer calls, in the PIA's signatures.
Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' The real-time data server that rdServer creates by its ProgID.
    ''' </summary>
    Public Interface IRtdServer
        Function ServerStart(ByVal CallbackObject As IRTDUpdateEvent) As Integer
        Function ConnectData(ByVal TopicID As Integer, ByRef Strings As Array, ByRef GetNewValues As Boolean) As Object
        Function RefreshData(ByRef TopicCount As Integer) As Array
        Sub DisconnectData(ByVal TopicID As Integer)
        Function Heartbeat() As Integer
        Sub ServerTerminate()
    End Interface

    ''' <summary>
    ''' The callback an RTD server tells about new values.
    ''' </summary>
    Public Interface IRTDUpdateEvent
        Sub UpdateNotify()
        Property HeartbeatInterval As Integer
        Sub Disconnect()
    End Interface

End Namespace
