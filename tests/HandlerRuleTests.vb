Imports XmlApiCommon
Imports Xunit

' DSApi's handlers, fed events that the test sends through the call server stand-in.
Public Class HandlerRuleTests
    ''' <summary>
    ''' Builds a call from 555 to 200 with the chosen call id and cause. The trunk goes in
    ''' associatedCalledDevice, which is empty unless given.
    ''' </summary>
    Private Shared Function Delivered(ByVal callId As String, ByVal cause As CAUSE, Optional ByVal trunk As String = "") As DeliveredEvent
        Dim e As New DeliveredEvent
        e.connection.callID = callId
        e.callingDevice.deviceIdentifier = "555"
        e.calledDevice.deviceIdentifier = "200"
        e.associatedCalledDevice.deviceIdentifier = trunk
        e.cause = cause
        Return e
    End Function

    <Fact>
    Public Sub DeliveredDirectionFollowsTheCauseWhenTheCallIsFirstSeen()
        Using s As New Session
            ' The call id is the cause's name, for example "recall" for CAUSE.recall, so each pass
            ' offers a call not yet seen. newCall, recall and transfer must each give an inbound
            ' Offering.
            For Each c As CAUSE In {CAUSE.newCall, CAUSE.recall, CAUSE.transfer}
                s.Server.Send(Delivered(c.ToString, c))
                Dim offered As CallEventArgs = s.NextCall()
                Assert.Equal(CallStates.Offering, offered.m_state)
                Assert.False(offered.m_outbound)
            Next
            ' A first-seen call with cause normal is taken as one the device placed, so it is
            ' raised as an outbound Ringback.
            s.Server.Send(Delivered("out", CAUSE.normal))
            Dim ringing As CallEventArgs = s.NextCall()
            Assert.Equal(CallStates.Ringback, ringing.m_state)
            Assert.True(ringing.m_outbound)

            ' A tracked call keeps its direction whatever the later cause.
            s.Server.Send(Delivered("out", CAUSE.newCall))
            Assert.True(s.NextCall().m_outbound)
            ' The call id "newCall" was tracked as inbound in the loop, so cause normal here still
            ' gives Offering rather than Ringback.
            s.Server.Send(Delivered("newCall", CAUSE.normal))
            Assert.Equal(CallStates.Offering, s.NextCall().m_state)
        End Using
    End Sub

    <Fact>
    Public Sub TrunkIsParsedFromTheAssociatedDeviceOrTheNetworkInterface()
        Using s As New Session
            s.Server.Send(Delivered("1", CAUSE.newCall, "12"))
            Assert.Equal("12", s.NextCall().m_trunk)
            s.Server.Send(Delivered("1", CAUSE.newCall, "T12"))
            Assert.Equal("0", s.NextCall().m_trunk)

            ' NetworkReachedEvent takes its trunk from networkInterfaceUsed and its call from
            ' outboundConnection, and is raised as Proceeding.
            Dim reached As New NetworkReachedEvent
            reached.outboundConnection.callID = "2"
            reached.networkInterfaceUsed.deviceIdentifier = "12"
            s.Server.Send(reached)
            Dim proceeding As CallEventArgs = s.NextCall()
            Assert.Equal(CallStates.Proceeding, proceeding.m_state)
            Assert.Equal("12", proceeding.m_trunk)
        End Using
    End Sub

    <Fact>
    Public Sub FailedIsBusyAndClearingAnUntrackedCallRaisesNothing()
        Using s As New Session
            ' The cleared call was never tracked. Events are taken in the order they were raised,
            ' so if the first event taken belongs to call "3", the clear raised nothing.
            Dim cleared As New CallClearedEvent
            cleared.clearedCall.callID = "untracked"
            s.Server.Send(cleared)
            ' A FailedEvent on a call is expected to come out as Busy.
            Dim failed As New FailedEvent
            failed.failedConnection.callID = "3"
            s.Server.Send(failed)
            ' The first event raised is the failed call's.
            Dim busy As CallEventArgs = s.NextCall()
            Assert.Equal("3", busy.m_handle)
            Assert.Equal(CallStates.Busy, busy.m_state)
        End Using
    End Sub
End Class
