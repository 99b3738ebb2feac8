' Stand-in for the call server that DSApi talks to; it commands no phone system. It listens on
' 127.0.0.1, reads the XmlApiCommon requests of one client at a time, answers each with the
' messages a phone system sends for it, built from the request and the calls it holds, and offers
' an incoming call when told to ring.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization
Imports XmlApiCommon

Public Class Server
    Private Const Ns As String = "http://www.ecma.ch/standards/ecma-323/csta/ed2"

    ' A call the server holds: the calling and the called number.
    Private Class ServerCall
        Friend Caller As String
        Friend Called As String
    End Class

    Private ReadOnly m_listener As TcpListener
    Private ReadOnly m_device As String
    Private ReadOnly m_calls As New Dictionary(Of String, ServerCall)
    Private ReadOnly m_sendLock As New Object
    Private m_stream As NetworkStream
    Private m_lastId As Integer
    Private m_crossRef As String = String.Empty

    ''' <summary>Raised with each request read, before it is answered.</summary>
    Public Event RequestReceived(ByVal request As Object)

    Public Sub New(ByVal port As Integer, ByVal device As String)
        m_listener = New TcpListener(IPAddress.Loopback, port)
        m_device = device
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(m_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>The OpenAPI.ini that DSApi.Start reads, in the folder it builds.</summary>
    Public Shared Function IniFile() As String
        Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Return Path.Combine(folder, "NEC-i", "PC Phone", "OpenAPI.ini")
    End Function

    ''' <summary>Listens, then writes the port into OpenAPI.ini. It writes no licence value.</summary>
    Public Sub Start()
        m_listener.Start()
        Directory.CreateDirectory(Path.GetDirectoryName(IniFile))
        File.WriteAllText(IniFile, "[Settings]" & vbCrLf & "Port=" & Port & vbCrLf)
        Console.WriteLine("listening on 127.0.0.1:{0} for device {1}; wrote {2}", Port, m_device, IniFile)
        Dim t As New Thread(AddressOf AcceptLoop)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub [Stop]()
        m_listener.Stop()
        If m_stream IsNot Nothing Then m_stream.Close()
    End Sub

    ''' <summary>Offers an incoming call from number to the device.</summary>
    Public Sub Ring(ByVal number As String)
        SyncLock m_calls
            Dim callId As String = NewCall(number, m_device)
            Dim e As New DeliveredEvent
            e.connection = Connection(callId)
            e.alertingDevice.deviceIdentifier = m_device
            e.callingDevice.deviceIdentifier = number
            e.calledDevice.deviceIdentifier = m_device
            e.cause = CAUSE.newCall
            SendEvent(e)
        End SyncLock
    End Sub

    ''' <summary>A message as the server writes it: its XML declaration and one root element.</summary>
    Public Shared Function Serialize(ByVal message As Object) As Byte()
        Dim mem As New MemoryStream
        Dim writer As New NonXsiTextWriter(mem, New UTF8Encoding(False))
        writer.Formatting = Formatting.Indented
        Dim serializer As New XmlSerializer(message.GetType, Ns)
        serializer.Serialize(writer, message)
        Return mem.ToArray
    End Function

    Public Sub Send(ByVal message As Object)
        Console.WriteLine("-> " & message.GetType.Name)
        Dim bytes As Byte() = Serialize(message)
        SyncLock m_sendLock
            If m_stream IsNot Nothing Then m_stream.Write(bytes, 0, bytes.Length)
        End SyncLock
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim client As TcpClient = m_listener.AcceptTcpClient()
                m_stream = client.GetStream()
                Dim t As New Thread(AddressOf ReadLoop)
                t.IsBackground = True
                t.Start(m_stream)
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub ReadLoop(ByVal stream As Object)
        Dim reader As New StreamReader(CType(stream, Stream), New UTF8Encoding(False))
        Dim text As New StringBuilder
        Dim chunk(4095) As Char
        Try
            Dim n As Integer = reader.Read(chunk, 0, chunk.Length)
            While n > 0
                text.Append(chunk, 0, n)
                Dim message As String = CutMessage(text)
                While message IsNot Nothing
                    Handle(message)
                    message = CutMessage(text)
                End While
                n = reader.Read(chunk, 0, chunk.Length)
            End While
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        End Try
        Console.WriteLine("client disconnected")
    End Sub

    ''' <summary>
    ''' Takes the first whole message, declaration and root element, off the front of text, or
    ''' returns Nothing while it is incomplete.
    ''' </summary>
    Private Shared Function CutMessage(ByVal text As StringBuilder) As String
        Dim s As String = text.ToString
        Dim start As Integer = s.IndexOf("<?")
        Dim declEnd As Integer = If(start < 0, -1, s.IndexOf("?>", start))
        Dim rootStart As Integer = If(declEnd < 0, -1, s.IndexOf("<", declEnd))
        Dim tagEnd As Integer = If(rootStart < 0, -1, s.IndexOf(">", rootStart))
        If tagEnd < 0 Then Return Nothing
        Dim msgEnd As Integer = tagEnd + 1
        If s(tagEnd - 1) <> "/"c Then
            Dim nameEnd As Integer = s.IndexOfAny(New Char() {" "c, ">"c}, rootStart)
            Dim closing As String = "</" & s.Substring(rootStart + 1, nameEnd - rootStart - 1) & ">"
            Dim closeAt As Integer = s.IndexOf(closing, tagEnd)
            If closeAt < 0 Then Return Nothing
            msgEnd = closeAt + closing.Length
        End If
        text.Remove(0, msgEnd)
        Return s.Substring(start, msgEnd - start)
    End Function

    Private Sub Handle(ByVal xml As String)
        Dim reader As XmlReader = XmlReader.Create(New StringReader(xml))
        reader.MoveToContent()
        Dim type As Type = GetType(MakeCall).Assembly.GetType("XmlApiCommon." & reader.LocalName)
        If type Is Nothing Then
            Console.WriteLine("<- unknown request " & reader.LocalName)
            Return
        End If
        Dim request As Object = New XmlSerializer(type, Ns).Deserialize(reader)
        Console.WriteLine("<- " & type.Name)
        RaiseEvent RequestReceived(request)
        SyncLock m_calls
            Answer(request)
        End SyncLock
    End Sub

    ''' <summary>
    ''' A request type with no branch here, such as MonitorStop, DeflectCall or PlayMessage, gets no
    ''' reply at all from this stub, whereas a CSTA server confirms a request with a response or an
    ''' error.
    ''' </summary>
    Private Sub Answer(ByVal request As Object)
        If TypeOf request Is MonitorStart Then
            m_crossRef = NewId()
            Dim response As New MonitorStartResponse
            response.monitorCrossRefID = m_crossRef
            Send(response)
            Dim status As New MonitorStatus
            ' The request's monitorObject is ignored: the status always names the served device,
            ' whereas a CSTA server monitors the device that the request names.
            status.monitorObject.deviceObject = m_device
            Send(status)
        ElseIf TypeOf request Is MakeCall Then
            Dim r As MakeCall = CType(request, MakeCall)
            ' r.callingDevice is ignored and the call always starts at the served device, whereas
            ' a CSTA MakeCall originates from the device the request names.
            Dim callId As String = NewCall(m_device, r.calledDirectoryNumber)
            Dim response As New MakeCallResponse
            response.callingDevice = Connection(callId)
            Send(response)
            Dim originated As New OriginatedEvent
            originated.originatedConnection = Connection(callId)
            originated.callingDevice.deviceIdentifier = m_device
            originated.calledDevice.deviceIdentifier = r.calledDirectoryNumber
            SendEvent(originated)
            Dim delivered As New DeliveredEvent
            delivered.connection = Connection(callId)
            delivered.alertingDevice.deviceIdentifier = r.calledDirectoryNumber
            delivered.callingDevice.deviceIdentifier = m_device
            delivered.calledDevice.deviceIdentifier = r.calledDirectoryNumber
            SendEvent(delivered)
        ElseIf TypeOf request Is AnswerCall Then
            Dim callId As String = CType(request, AnswerCall).callToBeAnswered.callID
            If Not Holds(callId, "AnswerCall") Then Return
            Send(New AnswerCallResponse)
            Dim e As New EstablishedEvent
            e.establishedConnection = Connection(callId)
            e.answeringDevice.deviceIdentifier = m_device
            e.callingDevice.deviceIdentifier = m_calls(callId).Caller
            e.calledDevice.deviceIdentifier = m_calls(callId).Called
            SendEvent(e)
        ElseIf TypeOf request Is ClearConnection Then
            Dim callId As String = CType(request, ClearConnection).connectionToBeCleared.callID
            If Not Holds(callId, "ClearConnection") Then Return
            m_calls.Remove(callId)
            Send(New ClearConnectionResponse)
            Dim dropped As New ConnectionClearedEvent
            dropped.droppedConnection = Connection(callId)
            SendEvent(dropped)
            Dim cleared As New CallClearedEvent
            cleared.clearedCall = Connection(callId)
            SendEvent(cleared)
        ElseIf TypeOf request Is HoldCall Then
            Dim callId As String = CType(request, HoldCall).callToBeHeld.callID
            If Not Holds(callId, "HoldCall") Then Return
            Send(New HoldCallResponse)
            Dim e As New HeldEvent
            e.heldConnection = Connection(callId)
            SendEvent(e)
        ElseIf TypeOf request Is RetrieveCall Then
            Dim callId As String = CType(request, RetrieveCall).callToBeRetrieved.callID
            If Not Holds(callId, "RetrieveCall") Then Return
            Send(New RetrieveCallResponse)
            Dim e As New RetrievedEvent
            e.retrievedConnection = Connection(callId)
            e.retrievingDevice.deviceIdentifier = m_device
            e.calledDevice.deviceIdentifier = m_calls(callId).Called
            SendEvent(e)
        ElseIf TypeOf request Is SingleStepTransferCall Then
            Dim r As SingleStepTransferCall = CType(request, SingleStepTransferCall)
            If Not Holds(r.activeCall.callID, "SingleStepTransferCall") Then Return
            m_calls.Remove(r.activeCall.callID)
            Dim response As New SingleStepTransferCallResponse
            response.transferredCall = Connection(r.activeCall.callID)
            Send(response)
            Dim e As New TransferredEvent
            e.primaryOldCall = Connection(r.activeCall.callID)
            e.transferringDevice.deviceIdentifier = m_device
            e.transferredToDevice.deviceIdentifier = r.transferredTo
            e.cause = r.reason
            SendEvent(e)
        ElseIf TypeOf request Is SingleStepConferenceCall Then
            Dim r As SingleStepConferenceCall = CType(request, SingleStepConferenceCall)
            If Not Holds(r.activeCall.callID, "SingleStepConferenceCall") Then Return
            ' The stub sends only the event, with no SingleStepConferenceCallResponse as CSTA
            ' gives, leaves conferenceConnections empty and keeps the call in m_calls.
            Dim e As New ConferencedEvent
            e.primaryOldCall = Connection(r.activeCall.callID)
            e.conferencingDevice.deviceIdentifier = m_device
            e.addedParty.deviceIdentifier = r.deviceToJoin
            SendEvent(e)
        ElseIf TypeOf request Is DialDigits Then
            Dim r As DialDigits = CType(request, DialDigits)
            If Holds(r.callID, "DialDigits") Then Console.WriteLine("   call {0} digits {1}", r.callID, r.digits)
        End If
    End Sub

    ''' <summary>True when the server holds the call; else it answers CSTAErrorCode.</summary>
    Private Function Holds(ByVal callId As String, ByVal operation As String) As Boolean
        If callId IsNot Nothing AndAlso m_calls.ContainsKey(callId) Then Return True
        Dim e As New CSTAErrorCode
        ' The stub puts the request's name in operation, where an ECMA-323 server puts an
        ' operation error value.
        e.operation = operation
        Send(e)
        Return False
    End Function

    Private Function NewId() As String
        Return Interlocked.Increment(m_lastId).ToString
    End Function

    Private Function NewCall(ByVal caller As String, ByVal called As String) As String
        Dim c As New ServerCall
        c.Caller = caller
        c.Called = called
        Dim callId As String = NewId()
        m_calls(callId) = c
        Return callId
    End Function

    Private Function Connection(ByVal callId As String) As ConnectionID
        Dim c As New ConnectionID
        c.callID = callId
        c.deviceID = m_device
        Return c
    End Function

    Private Sub SendEvent(ByVal e As CallEvent)
        e.monitorCrossRefID = m_crossRef
        Send(e)
    End Sub
End Class
