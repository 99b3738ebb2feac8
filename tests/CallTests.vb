Imports System.Threading
Imports XmlApiCommon
Imports Xunit

Public Class CallTests
    <Fact>
    Public Sub IncomingCallIsOfferedThenAnswered()
        ' Each test opens its own Session and disposes it at End Using, so every test starts from
        ' a fresh one.
        Using s As New Session
            ' The event Ring returns must be the offer itself: state Offering, not outbound, with
            ' the ringing number as caller id.
            Dim offered As CallEventArgs = s.Ring("555")
            Assert.Equal(CallStates.Offering, offered.m_state)
            Assert.False(offered.m_outbound)
            Assert.Equal("555", offered.m_clid)
            s.Api.AnswerCall(offered.m_handle)
            Assert.Equal(offered.m_handle, s.NextRequest(Of AnswerCall).callToBeAnswered.callID)
            ' Answering is expected to surface as one call event whose state is Connected.
            Assert.Equal(CallStates.Connected, s.NextCall().m_state)
        End Using
    End Sub

    <Fact>
    Public Sub MakeCallDialsFromTheMonitoredDevice()
        Using s As New Session
            ' MakeCall is sent only once the log shows device 200 monitored, since MakeCall takes
            ' only the destination and the request's callingDevice must still be 200; after 5000
            ' ms the wait gives up and the test fails.
            Assert.True(SpinWait.SpinUntil(Function() s.Logged("monitorObject.deviceObject = 200"), 5000))
            s.Api.MakeCall("300")
            Dim request As MakeCall = s.NextRequest(Of MakeCall)
            Assert.Equal("200", request.callingDevice)
            Assert.Equal("300", request.calledDirectoryNumber)
            ' An outgoing call is expected to raise two events on one handle: Dialtone first, then
            ' Ringback with m_outbound set.
            Dim dialing As CallEventArgs = s.NextCall()
            Assert.Equal(CallStates.Dialtone, dialing.m_state)
            Dim ringing As CallEventArgs = s.NextCall()
            Assert.Equal(CallStates.Ringback, ringing.m_state)
            Assert.True(ringing.m_outbound)
            Assert.Equal(dialing.m_handle, ringing.m_handle)
        End Using
    End Sub

    <Fact>
    Public Sub DropCallClearsATrackedCallAndIdlesAnUntrackedOneLocally()
        Using s As New Session
            ' Call 99 was never offered, yet DropCall must still raise an Idle event for it,
            ' carrying the handle as given.
            s.Api.DropCall("99")
            Dim idle As CallEventArgs = s.NextCall()
            Assert.Equal("99", idle.m_handle)
            Assert.Equal(CallStates.Idle, idle.m_state)

            Dim callId As String = s.Ring("555").m_handle
            s.Api.DropCall(callId)
            ' The first ClearConnection the server receives is the tracked call's.
            Assert.Equal(callId, s.NextRequest(Of ClearConnection).connectionToBeCleared.callID)
            ' Clearing a tracked call is expected to raise two events in order: Disconnected, then
            ' Idle.
            Assert.Equal(CallStates.Disconnected, s.NextCall().m_state)
            Assert.Equal(CallStates.Idle, s.NextCall().m_state)
        End Using
    End Sub

    <Fact>
    Public Sub HoldThenRetrieve()
        Using s As New Session
            Dim callId As String = s.Ring("555").m_handle
            ' The call is held without being answered first; only the resulting states are
            ' checked, OnHold and then Connected after the retrieve.
            s.Api.HoldCall(callId)
            Assert.Equal(CallStates.OnHold, s.NextCall().m_state)
            s.Api.RetrieveCall(callId)
            Assert.Equal(CallStates.Connected, s.NextCall().m_state)
        End Using
    End Sub

    <Fact>
    Public Sub EachTransferSendsItsReasonAndIdlesTheCall()
        Using s As New Session
            ' Each key is the reason that the method beside it must put in an otherwise identical
            ' SingleStepTransferCall: singleStepTransfer, consultation and voiceMail.
            Dim transfers As New Dictionary(Of CAUSE, Action(Of String, String)) From {
                {CAUSE.singleStepTransfer, AddressOf s.Api.TransferCall},
                {CAUSE.consultation, AddressOf s.Api.SupervisedTransferCall},
                {CAUSE.voiceMail, AddressOf s.Api.TransferCallToVoicemail}}
            For Each transfer As KeyValuePair(Of CAUSE, Action(Of String, String)) In transfers
                ' Each pass rings a fresh call, since a transferred call is expected to end Idle
                ' and is not reused.
                Dim callId As String = s.Ring("555").m_handle
                transfer.Value.Invoke(callId, "500")
                Dim request As SingleStepTransferCall = s.NextRequest(Of SingleStepTransferCall)
                Assert.Equal(transfer.Key, request.reason)
                Assert.Equal("500", request.transferredTo)
                Dim idle As CallEventArgs = s.NextCall()
                Assert.Equal(callId, idle.m_handle)
                Assert.Equal(CallStates.Idle, idle.m_state)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ConferenceJoinsTheDevice()
        Using s As New Session
            Dim callId As String = s.Ring("555").m_handle
            ' Only the request's deviceToJoin and the Conferenced state are checked; no response
            ' to the request is asserted.
            s.Api.ConferenceCall(callId, "400")
            Assert.Equal("400", s.NextRequest(Of SingleStepConferenceCall).deviceToJoin)
            Assert.Equal(CallStates.Conferenced, s.NextCall().m_state)
        End Using
    End Sub

    <Fact>
    Public Sub DialDigitsSendsTheCallAndDigits()
        Using s As New Session
            Dim callId As String = s.Ring("555").m_handle
            ' The digits, including the # sign, must reach the request unchanged together with the
            ' call's handle; no call event is read.
            s.Api.DialDigits(callId, "123#")
            Dim request As DialDigits = s.NextRequest(Of DialDigits)
            Assert.Equal(callId, request.callID)
            Assert.Equal("123#", request.digits)
        End Using
    End Sub
End Class
