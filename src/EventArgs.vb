Option Strict Off
Option Explicit On
' Arguments of DSApi.OnCallEvent, filled by RaiseCallEvent.
Public Class CallEventArgs
    ''' <summary>
    ''' Holds the server's call id: the tests pass it back to AnswerCall and DropCall and find it
    ''' again as the request's callID.
    ''' </summary>
    Public m_handle As String
    Public m_clid As String
    Public m_calledId As String
    Public m_outbound As Boolean
    Public m_state As CallStates
    Public m_trunk As String
    Public m_status As String
    Public m_time As String
End Class

' Arguments of DSApi.OnConnectionStateChanged.
Public Class ConnectionStateArgs
    Public m_connected As Boolean
    Public m_monitorId As String
End Class
