' Plays the CRM's part: creates DSApi, prints its call and connection events, starts it and then
' calls the command that each line typed on standard input names.
Imports CrmPlugin

Module Program
    ''' <summary>
    ''' WithEvents lets the two Handles clauses below bind to this one instance, which Main then
    ''' drives, so its events print while commands run.
    ''' </summary>
    Private WithEvents api As New DSApi

    Private Sub api_OnCallEvent(ByVal e As CallEventArgs) Handles api.OnCallEvent
        ' The line prints the status text, not the state value, and turns the outbound flag into a
        ' word, e.g. "call 7: ..., inbound, caller 555".
        Console.WriteLine("call {0}: {1}, {2}, caller {3}, called {4}, trunk {5}", e.m_handle, e.m_status,
                          If(e.m_outbound, "outbound", "inbound"), e.m_clid, e.m_calledId, e.m_trunk)
    End Sub

    Private Sub api_OnConnectionStateChanged(ByVal e As ConnectionStateArgs) Handles api.OnConnectionStateChanged
        Console.WriteLine("connection: connected {0}, monitor {1}", e.m_connected, e.m_monitorId)
    End Sub

    Sub Main()
        Console.WriteLine("Start: " & api.Start())
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            ' Empty entries are dropped, so "drop  7" gives {"drop", "7"}; an empty line gives no
            ' words, and the Select below then sees "" and prints the usage line.
            Dim w As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' A command with too few words, such as "transfer 7", reads past the end of w; the
            ' catch below reports it and the loop goes on to the next line.
            Try
                Select Case If(w.Length > 0, w(0), "")
                    Case "make" : api.MakeCall(w(1))
                    Case "answer" : api.AnswerCall(w(1))
                    Case "drop" : api.DropCall(w(1))
                    Case "hold" : api.HoldCall(w(1))
                    Case "retrieve" : api.RetrieveCall(w(1))
                    Case "transfer" : api.TransferCall(w(1), w(2))
                    Case "supervised" : api.SupervisedTransferCall(w(1), w(2))
                    Case "voicemail" : api.TransferCallToVoicemail(w(1), w(2))
                    Case "conference" : api.ConferenceCall(w(1), w(2))
                    Case "digits" : api.DialDigits(w(1), w(2))
                    Case "quit"
                        ' Shutdown runs before the loop is left; when standard input closes
                        ' instead, the loop ends at the While test.
                        api.Shutdown()
                        Exit While
                    Case Else
                        Console.WriteLine("commands: make <number>, answer|drop|hold|retrieve <id>, transfer|supervised|voicemail|conference <id> <to>, digits <id> <digits>, quit")
                End Select
            Catch ex As IndexOutOfRangeException
                Console.WriteLine("missing argument")
            End Try
            line = Console.ReadLine()
        End While
    End Sub
End Module
