' Keeps a TCP connection to an XML server using the ECMA-323 CSTA namespace. It sends requests as
' serialized XML and turns the received byte stream back into typed objects that it raises as
' events. Construction resolves the address, connects, wraps the socket in an auto-flushing writer
' for Send, and posts the first asynchronous receive. Each completed receive in OnDataReceived
' appends bytes to the working buffer held in m_ClientData. ParseMessage cuts whole messages out
' of that buffer with a state machine, and each one is deserialized by the type FindType chose and
' dispatched by SendEvent. The request methods only fill in a message object and call Send, which
' serialises writes under a lock, while Shutdown closes everything on another thread once.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.UTF8Encoding
Imports System.Xml.Serialization
Imports System.Xml
Imports System.ComponentModel
Imports XmlApiCommon

''' <summary>
''' One instance owns one socket; receive-side state lives in m_ClientData and is handled on the
''' receive callback thread, while Send may be called from any thread.
''' </summary>
Friend Class XmlApiClient
    ''' <summary>
    ''' Decodes the UTF-8 bytes produced by serialization in Send back into a string for the
    ''' StreamWriter.
    ''' </summary>
    Private encoder As New System.Text.UTF8Encoding()
    ''' <summary>
    ''' True only while a socket object exists and reports itself connected; it reads False once
    ''' Init's catch or ShutdownHandler sets the socket to Nothing.
    ''' </summary>
    Friend ReadOnly Property Connected() As Boolean
        Get
            If m_ClientData.workerSocket IsNot Nothing AndAlso m_ClientData.workerSocket.Connected Then
                Return True
            End If
            Return False
        End Get
    End Property
    Private _logVerbose As Boolean = False
    ''' <summary>
    ''' When True, OnDataReceived logs each received message's raw UTF-8 text before deserializing
    ''' it, and ParseMessage logs a line as each message is cut out.
    ''' </summary>
    Friend Property LogVerbose() As Boolean
        Get
            Return Me._logVerbose
        End Get
        Set(ByVal value As Boolean)
            Me._logVerbose = value
        End Set
    End Property
    ''' <summary>
    ''' Shared receive state: the socket, the accumulated bytes, the parse state, the search start
    ''' index, the root element name, its .NET type and the last extracted message. ParseMessage and
    ''' OnDataReceived use it without locking, and OnDataReceived posts the next receive only after
    ''' parsing has finished.
    ''' </summary>
    Private m_ClientData As ClientData

    ''' <summary>
    ''' Connects to the given port on the IPv4 loopback address.
    ''' </summary>
    Friend Sub New(ByVal port As Integer)
        Init("127.0.0.1", port)
    End Sub
    ''' <summary>
    ''' server may be an IP literal or a host name; Init decides which and resolves a name.
    ''' </summary>
    Friend Sub New(ByVal server As String, ByVal port As Integer)
        Init(server, port)
    End Sub
    ''' <summary>
    ''' Every failure, including name resolution and connect errors, is swallowed and the socket
    ''' closed. Connected is left False and no event is raised.
    ''' </summary>
    Private Sub Init(ByVal server As String, ByVal port As Integer)
        Try
            ' The socket is IPv4 TCP only, which is why name resolution below picks an
            ' InterNetwork address.
            m_ClientData = New ClientData(New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp))
            ' TryParse always assigns its output, so for a host name this Loopback default is
            ' replaced by Nothing before resolution. If no IPv4 address is then found, the
            ' IPEndPoint constructor throws and the catch below closes the socket.
            Dim server_ip As IPAddress = IPAddress.Loopback
            Dim endpoint As IPEndPoint
            If IPAddress.TryParse(server, server_ip) Then
                'nothing
            Else
                'maybe host name, resolve
                Dim he As IPHostEntry = Dns.GetHostEntry(server)
                ' Dns.GetHostEntry throws on a name it cannot resolve, and that exception ends
                ' Init through the catch.
                If he.AddressList.Length > 0 Then
                    ' Only the first resolved IPv4 address is tried.
                    server_ip = Array.Find(he.AddressList, Function(a) a.AddressFamily = AddressFamily.InterNetwork)
                End If
            End If
            endpoint = New IPEndPoint(server_ip, port)
            ' Connect blocks the constructor until the connection is made or throws.
            m_ClientData.workerSocket.Connect(endpoint)
            If m_ClientData.workerSocket.Connected Then
                ' The stream and writer exist only after a successful connect, so Send on an
                ' unconnected client hits a null writer, which Send catches and reports as False.
                m_networkStream = New NetworkStream(m_ClientData.workerSocket)
                m_streamWriter = New StreamWriter(m_networkStream)
                ' AutoFlush makes each Send write leave at once instead of waiting in the writer's
                ' buffer.
                m_streamWriter.AutoFlush = True
                ' Receiving starts inside the constructor, so handlers attached after construction
                ' see only messages parsed after they are attached.
                WaitForData()
            End If
        Catch ex As Exception
            ' The socket is closed and cleared, so Shutdown has no writer or stream to close.
            If m_ClientData IsNot Nothing Then
                m_ClientData.workerSocket.Close()
                m_ClientData.workerSocket = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Joins two padded buffers into one padded buffer: each input ends in one spare zero byte, and
    ''' y is written starting over x's spare byte, so the result is x.Length + y.Length - 1 long.
    ''' Example: x holds 4 data bytes plus a pad (length 5) and y holds 3 plus a pad (length 4). The
    ''' result has length 8, with y copied from index 4, giving 7 data bytes followed by y's pad. If
    ''' either array is Nothing, it logs and returns Nothing.
    ''' </summary>
    Private Function ArrayConcat(ByVal x As Byte(), ByVal y As Byte()) As Byte()
        Try
            Dim result(x.Length - 1 + y.Length - 1) As Byte
            x.CopyTo(result, 0)
            y.CopyTo(result, x.Length - 1)
            Return result
        Catch ex As Exception
            Log("ArrayConcat Error: " & ex.Message)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the absolute index in source of the first occurrence of item that lies wholly inside
    ''' the window from startIdx for count bytes, or -1. Array.IndexOf finds each candidate first
    ''' byte and the remaining bytes are compared one by one. A match running past the window counts
    ''' as not found, and the search resumes after the candidate. Any exception, such as an empty
    ''' item or an out-of-range window, is swallowed and gives -1.
    ''' </summary>
    Private Function FindSubstring(ByVal source As Byte(), ByVal item As Byte(), ByVal startIdx As Integer, ByVal count As Integer) As Integer
        Dim found As Boolean
        Dim result As Integer = -1
        found = False
        Dim pos, i As Integer
        Try
            pos = Array.IndexOf(source, item(0), startIdx, count)
            Do While pos >= 0
                found = True
                ' A one-byte item never enters this loop, so its first candidate is the answer.
                For i = 1 To item.Length - 1
                    If i + pos < startIdx + count Then
                        If source(pos + i) = item(i) Then Continue For
                        found = False
                        Exit For
                    End If
                    found = False
                Next
                If found Then
                    result = pos
                    Exit Do
                End If
                ' Searches again from the byte after the rejected candidate.
                pos = Array.IndexOf(source, item(0), pos + 1, count - (pos - startIdx))
            Loop
        Catch ex As Exception
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Maps a root element name, case-insensitively, to the XmlApiCommon type used to deserialize
    ''' it. Names not listed, and a Nothing name, give Object, and playevent maps to
    ''' PlayMessageEvent.
    ''' </summary>
    Private Function FindType(ByVal name As String) As Type
        Try
            Log("XmlApiClient.FindType " & name)
            Select Case name.ToLower
                Case "answercallresponse"
                    Return GetType(XmlApiCommon.AnswerCallResponse)
                Case "associatedataresponse"
                    Return GetType(XmlApiCommon.AssociateDataResponse)
                Case "callclearedevent"
                    Return GetType(XmlApiCommon.CallClearedEvent)
                Case "clearconnectionresponse"
                    Return GetType(XmlApiCommon.ClearConnectionResponse)
                Case "callinformationevent"
                    Return GetType(XmlApiCommon.CallInformationEvent)
                Case "conferencedevent"
                    Return GetType(XmlApiCommon.ConferencedEvent)
                Case "connectionclearedevent"
                    Return GetType(XmlApiCommon.ConnectionClearedEvent)
                Case "cstaerrorcode"
                    Return GetType(XmlApiCommon.CSTAErrorCode)
                Case "deletemessageresponse"
                    Return GetType(XmlApiCommon.DeleteMessageResponse)
                Case "deliveredevent"
                    Return GetType(XmlApiCommon.DeliveredEvent)
                Case "establishedevent"
                    Return GetType(XmlApiCommon.EstablishedEvent)
                Case "failedevent"
                    Return GetType(XmlApiCommon.FailedEvent)
                Case "heldevent"
                    Return GetType(XmlApiCommon.HeldEvent)
                Case "holdcallresponse"
                    Return GetType(XmlApiCommon.HoldCallResponse)
                Case "makecallresponse"
                    Return GetType(XmlApiCommon.MakeCallResponse)
                Case "monitorstartresponse"
                    Return GetType(XmlApiCommon.MonitorStartResponse)
                Case "monitorstatus"
                    Return GetType(XmlApiCommon.MonitorStatus)
                Case "networkreachedevent"
                    Return GetType(XmlApiCommon.NetworkReachedEvent)
                Case "originatedevent"
                    Return GetType(XmlApiCommon.OriginatedEvent)
                Case "playevent"
                    Return GetType(XmlApiCommon.PlayMessageEvent)
                Case "playmessageresponse"
                    Return GetType(XmlApiCommon.PlayMessageResponse)
                Case "privateevent"
                    Return GetType(XmlApiCommon.PrivateEvent)
                Case "recordevent"
                    Return GetType(XmlApiCommon.RecordEvent)
                Case "recordmessageresponse"
                    Return GetType(XmlApiCommon.RecordMessageResponse)
                Case "resumeresponse"
                    Return GetType(XmlApiCommon.ResumeResponse)
                Case "retrievecallresponse"
                    Return GetType(XmlApiCommon.RetrieveCallResponse)
                Case "retrievedevent"
                    Return GetType(XmlApiCommon.RetrievedEvent)
                Case "senduserinformationresponse"
                    Return GetType(XmlApiCommon.SendUserInformationResponse)
                Case "singlesteptransfercallresponse"
                    Return GetType(XmlApiCommon.SingleStepTransferCallResponse)
                Case "suspendrecordevent"
                    Return GetType(XmlApiCommon.SuspendRecordEvent)
                Case "suspendresponse"
                    Return GetType(XmlApiCommon.SuspendResponse)
                Case "transferredevent"
                    Return GetType(XmlApiCommon.TransferredEvent)
            End Select
        Catch ex As Exception
            Log("FindType Error: " & ex.Message)
        End Try
        ' Reached both for unlisted names and after an exception.
        Return GetType(Object)
    End Function
    ''' <summary>
    ''' Raises LogEvent; if a handler throws, ErrorEvent with ERRORS.OTHER is raised instead, so a
    ''' failing log handler does not reach the caller unless an ErrorEvent handler throws too.
    ''' </summary>
    Private Sub Log(ByVal s As String)
        Try
            RaiseEvent LogEvent(s)
        Catch ex As Exception
            RaiseEvent ErrorEvent(ERRORS.OTHER)
        End Try
    End Sub
    ''' <summary>
    ''' Cuts at most one complete message out of the working buffer per call. It returns True with
    ''' the message in messageBuffer, or False when more bytes are needed. parseState and startIndex
    ''' persist in m_ClientData between calls, so a message split across receives resumes where the
    ''' last search stopped. The states run in order: find &lt;?, find the next &lt;, read the root
    ''' name up to a space, then find Name&gt; or a self-closing /&gt;. The message is cut from
    ''' index 0, so earlier states first trim away bytes that come before the declaration.
    ''' </summary>
    Private Function ParseMessage() As Boolean
        Dim tmpBuffer As Byte()
        Dim lastIndex As Integer
        Dim tagEnd As Byte(), space As Byte(), emptyTagEnd As Byte()
        Dim pos As Integer
        Dim s As String
        Dim tagStart As Byte(), versionStart As Byte(), classEnd As Byte()
        Dim remaining As Integer
        Dim msg As Byte()
        Dim emptyRemaining As Integer
        Dim emptyMsg As Byte()
        Try
            s = String.Empty
            ' The last element is the pad byte added by OnDataReceived, so lastIndex equals the
            ' number of real data bytes and every search window of lastIndex - startIndex stops
            ' just before the pad.
            lastIndex = m_ClientData.workingBuffer.Length - 1
            ' Each branch that rebuilds the working buffer resizes tmpBuffer to the length it
            ' needs.
            ReDim tmpBuffer(1)
            ' The markers are encoded with the same encoding object used later to decode the root
            ' name, so the byte searches match that text.
            tagEnd = m_ClientData.encoding.GetBytes(">")
            versionStart = m_ClientData.encoding.GetBytes("<?")
            space = m_ClientData.encoding.GetBytes(" ")
            tagStart = m_ClientData.encoding.GetBytes("<")
            emptyTagEnd = m_ClientData.encoding.GetBytes("/>")
            ' With no data byte at or past startIndex there is nothing to search, and the method
            ' returns False.
            If lastIndex > m_ClientData.startIndex Then
                Do
                    Array.Clear(tmpBuffer, 0, tmpBuffer.Length)
                    Select Case m_ClientData.parseState
                        Case PARSE_STATES.WAIT_FOR_START_OF_VERSION
                            ' FindSubstring's absolute result is turned into an offset from
                            ' startIndex; a not-found -1 stays negative for any non-negative
                            ' startIndex.
                            pos = FindSubstring(m_ClientData.workingBuffer, versionStart, m_ClientData.startIndex, lastIndex - m_ClientData.startIndex)
                            pos = pos - m_ClientData.startIndex
                            ' Zero means the declaration begins exactly at startIndex, and the
                            ' next state searches on from just after <?.
                            If pos = 0 Then
                                m_ClientData.startIndex += pos + versionStart.Length
                                m_ClientData.parseState = PARSE_STATES.WAIT_FOR_START_OF_CLASS
                                ' Stops when nothing follows the marker yet; the saved parseState
                                ' lets the next receive resume here.
                                If lastIndex <= m_ClientData.startIndex Then Exit Do
                            ElseIf pos > 0 Then
                                ' The buffer keeps one padding byte: the copy stops before
                                ' it and the zero byte left at the end stands in for it.
                                Array.Resize(tmpBuffer, lastIndex - pos + 1)
                                ' Example: with 10 data bytes and <? at index 3, the new buffer is
                                ' 8 bytes long, holding the 7 data bytes from index 3 on and then
                                ' the zero pad.
                                Array.Copy(m_ClientData.workingBuffer, pos, tmpBuffer, 0, lastIndex - pos)
                                m_ClientData.workingBuffer = CType(tmpBuffer.Clone, Byte())
                                ' After Reset, lastIndex is recomputed at the bottom of the loop
                                ' and the trimmed buffer is searched again.
                                m_ClientData.Reset()
                            Else
                                ' No <? in the data yet: the bytes are kept and parsing waits for
                                ' the next receive.
                                Exit Do
                            End If
                        Case PARSE_STATES.WAIT_FOR_START_OF_CLASS
                            ' After <? the next < starts the root element, because the declaration
                            ' itself contains no other <.
                            pos = FindSubstring(m_ClientData.workingBuffer, tagStart, m_ClientData.startIndex, lastIndex - m_ClientData.startIndex)
                            pos = pos - m_ClientData.startIndex
                            If pos >= 0 Then
                                ' startIndex now points at the first byte of the root element
                                ' name.
                                m_ClientData.startIndex += pos + tagStart.Length
                                m_ClientData.parseState = PARSE_STATES.WAIT_FOR_END_OF_CLASS_NAME
                                If lastIndex <= m_ClientData.startIndex Then Exit Do
                            Else
                                ' s holds String.Empty throughout this method, so IndexOf returns
                                ' -1 here and the loop exits to wait for more bytes.
                                pos = s.IndexOf("<?")
                                If pos > 0 Then
                                    Array.Resize(tmpBuffer, lastIndex)
                                    Array.Copy(m_ClientData.workingBuffer, pos, tmpBuffer, 0, lastIndex - pos)
                                    m_ClientData.workingBuffer = CType(tmpBuffer.Clone, Byte())
                                    m_ClientData.Reset()
                                Else
                                    Exit Do
                                End If
                            End If
                        Case PARSE_STATES.WAIT_FOR_END_OF_CLASS_NAME
                            ' The root name is taken as the bytes up to the next space, which
                            ' assumes something such as an attribute follows the name inside the
                            ' start tag.
                            pos = FindSubstring(m_ClientData.workingBuffer, space, m_ClientData.startIndex, lastIndex - m_ClientData.startIndex)
                            pos = pos - m_ClientData.startIndex
                            If pos >= 0 Then
                                ' Example: after <? and <, the data reads HeldEvent xmlns=... and
                                ' the space is 9 bytes past startIndex, so className becomes
                                ' HeldEvent.
                                m_ClientData.className = m_ClientData.encoding.GetString(m_ClientData.workingBuffer, m_ClientData.startIndex, pos)
                                ' The type is chosen here, before the body arrives, and
                                ' OnDataReceived later uses it to build the deserializer.
                                m_ClientData.typeID = FindType(m_ClientData.className)
                                m_ClientData.startIndex += pos + space.Length
                                m_ClientData.parseState = PARSE_STATES.WAIT_FOR_END_OF_CLASS
                                If lastIndex <= m_ClientData.startIndex Then Exit Do
                            Else
                                ' No space yet: if a fresh <? appears past startIndex, the partial
                                ' message is dropped and parsing restarts from that declaration;
                                ' otherwise the loop waits for more data.
                                pos = FindSubstring(m_ClientData.workingBuffer, versionStart, m_ClientData.startIndex, lastIndex - m_ClientData.startIndex)
                                pos = pos - m_ClientData.startIndex
                                If pos > 0 Then
                                    Array.Resize(tmpBuffer, lastIndex)
                                    Array.Copy(m_ClientData.workingBuffer, pos, tmpBuffer, 0, lastIndex - pos)
                                    m_ClientData.workingBuffer = CType(tmpBuffer.Clone, Byte())
                                    m_ClientData.Reset()
                                Else
                                    Exit Do
                                End If
                            End If
                        Case PARSE_STATES.WAIT_FOR_END_OF_CLASS
                            ' Searching for Name> finds the end of the closing tag </Name>. For
                            ' HeldEvent the marker is HeldEvent>, and the message ends right after
                            ' its >.
                            classEnd = m_ClientData.encoding.GetBytes(m_ClientData.className & ">")
                            pos = FindSubstring(m_ClientData.workingBuffer, classEnd, m_ClientData.startIndex, lastIndex - m_ClientData.startIndex)
                            pos = pos - m_ClientData.startIndex
                            If pos >= 0 Then
                                ' Example: startIndex 60, a match 200 bytes further on and a
                                ' 10-byte marker give msg indexes 0 to 269, which is 270 bytes
                                ' ending at the >.
                                ReDim msg(m_ClientData.startIndex + pos + classEnd.Length - 1)
                                Array.Copy(m_ClientData.workingBuffer, 0, msg, 0, msg.Length)
                                m_ClientData.messageBuffer = msg
                                ' The rest, including the trailing pad byte, becomes the new
                                ' working buffer, so bytes of a following message that arrived in
                                ' the same read are kept for the next call.
                                remaining = m_ClientData.workingBuffer.Length - msg.Length
                                Array.Resize(tmpBuffer, remaining)
                                Array.Copy(m_ClientData.workingBuffer, msg.Length, tmpBuffer, 0, remaining)
                                m_ClientData.workingBuffer = CType(tmpBuffer.Clone, Byte())
                                ' Parsing of the leftover bytes starts over in the declaration
                                ' state at index 0.
                                m_ClientData.startIndex = 0
                                m_ClientData.parseState = PARSE_STATES.WAIT_FOR_START_OF_VERSION
                                If _logVerbose Then
                                    Log(s & vbCrLf)
                                End If
                                ' OnDataReceived deserializes messageBuffer and then calls again,
                                ' so one receive can yield several messages.
                                Return True
                            End If
                            pos = FindSubstring(m_ClientData.workingBuffer, emptyTagEnd, m_ClientData.startIndex, lastIndex - m_ClientData.startIndex)
                            pos = pos - m_ClientData.startIndex
                            ' A self-closing "/>" ends the message only when no "<" stands
                            ' between the name and it, that is, when the root element itself is
                            ' empty rather than some child inside it.
                            If pos >= 0 AndAlso FindSubstring(m_ClientData.workingBuffer, tagStart, m_ClientData.startIndex, pos) < 0 Then
                                ' The cut works the same way as for a closing tag, but it ends
                                ' after />.
                                ReDim emptyMsg(m_ClientData.startIndex + pos + emptyTagEnd.Length - 1)
                                Array.Copy(m_ClientData.workingBuffer, 0, emptyMsg, 0, emptyMsg.Length)
                                m_ClientData.messageBuffer = emptyMsg
                                ' The remainder again includes the pad byte, as in the closing-tag
                                ' case.
                                emptyRemaining = m_ClientData.workingBuffer.Length - emptyMsg.Length
                                Array.Resize(tmpBuffer, emptyRemaining)
                                Array.Copy(m_ClientData.workingBuffer, emptyMsg.Length, tmpBuffer, 0, emptyRemaining)
                                m_ClientData.workingBuffer = CType(tmpBuffer.Clone, Byte())
                                m_ClientData.startIndex = 0
                                m_ClientData.parseState = PARSE_STATES.WAIT_FOR_START_OF_VERSION
                                If _logVerbose Then
                                    Log(s & vbCrLf)
                                End If
                                Return True
                            End If
                            ' Neither end found: a <? past startIndex means a new message began
                            ' before this one closed, so the unfinished one is dropped. No <?, or
                            ' one right at startIndex, means waiting for more bytes.
                            pos = FindSubstring(m_ClientData.workingBuffer, versionStart, m_ClientData.startIndex, lastIndex - m_ClientData.startIndex)
                            pos = pos - m_ClientData.startIndex
                            If pos <= 0 Then Exit Do
                            Array.Resize(tmpBuffer, lastIndex)
                            Array.Copy(m_ClientData.workingBuffer, pos, tmpBuffer, 0, lastIndex - pos)
                            m_ClientData.workingBuffer = CType(tmpBuffer.Clone, Byte())
                            m_ClientData.Reset()
                        ' An unexpected state calls Reset and stops this pass.
                        Case Else
                            m_ClientData.Reset()
                            Exit Do
                    End Select
                    ' Re-reads the pad position after any trim, so the next pass searches the
                    ' rebuilt buffer.
                    lastIndex = m_ClientData.workingBuffer.Length - 1
                Loop
            End If
        Catch ex As Exception
            ' Any exception ends this call with False, leaving the buffer and state as they stood
            ' when it was thrown.
            Log("ParseMessage Error: " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Carries the socket and a fresh buffer through BeginReceive's state argument to
    ''' OnDataReceived; dataBuffer(1024) declares 1025 bytes, the most one receive can return.
    ''' </summary>
    Friend Class SocketPacket
        ' Will hold the client socket
        Friend thisSocket As System.Net.Sockets.Socket
        ' ReadBuffer to read the data that is coming form the client
        Friend dataBuffer(1024) As Byte
    End Class
    ''' <summary>
    ''' This and the request methods below share one pattern: fill an XmlApiCommon request object,
    ''' pass it to Send and return Send's result, or log and return False if building the object
    ''' throws. True means only that the request was written; any answer arrives later through the
    ''' events.
    ''' </summary>
    Friend Function AnswerCall(ByVal callID As String, ByVal deviceID As String) As Boolean
        Try
            Dim t As New XmlApiCommon.AnswerCall
            t.callToBeAnswered.callID = callID
            t.callToBeAnswered.deviceID = deviceID
            Return Send(t)
        Catch ex As Exception
            Log("AnswerCall Error: " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' An empty or Nothing deviceInfo sends the call identifiers in existingCall; otherwise only
    ''' deviceInfo is set, and callId and deviceID are not used.
    ''' </summary>
    Friend Function AssociateData(callId As String, deviceID As String, deviceInfo As String) As Boolean
        Try
            Dim t As New XmlApiCommon.AssociateData
            If String.IsNullOrEmpty(deviceInfo) Then
                t.existingCall.callID = callId
                t.existingCall.deviceID = deviceID
            Else
                t.deviceInfo = deviceInfo
            End If
            Return Send(t)
        Catch ex As Exception
            Log("AssociateData Error: " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Sends a CallInformationEvent outward for deviceID, assigning a new UserData before setting
    ''' data as its Item.
    ''' </summary>
    Friend Function SendCallInformation(deviceID As String, data As String) As Boolean
        Try
            Dim t As New XmlApiCommon.CallInformationEvent
            t.device.deviceIdentifier = deviceID
            t.userData = New UserData
            t.userData.Item = data
            Return Send(t)
        Catch ex As Exception
            Log("AssociateData Error: " & ex.Message)
        End Try
        Return False
    End Function
    Friend Function ClearConnection(ByVal callID As String, ByVal deviceID As String) As Boolean
        Try
            Dim t As New XmlApiCommon.ClearConnection
            t.connectionToBeCleared.callID = callID
            t.connectionToBeCleared.deviceID = deviceID
            Return Send(t)
        Catch ex As Exception
            Log("ClearConnection Error: " & ex.Message)
        End Try
        Return False
    End Function
    Friend Function DeflectCall(ByVal callID As String, ByVal deviceID As String, ByVal newDestination As String) As Boolean
        Try
            Dim t As New XmlApiCommon.DeflectCall
            t.callToBeDiverted.callID = callID
            t.callToBeDiverted.deviceID = deviceID
            t.newDestination = newDestination
            Return Send(t)
        Catch ex As Exception
            Log("DeflectCall Error: " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' privateData and its Folder are created when absent, so the folder path can always be set.
    ''' deleteTarget becomes ALL only when all is True and is otherwise left as constructed.
    ''' </summary>
    Friend Function DeleteAudio(name As String, folder As String, all As Boolean) As Boolean
        Try
            Dim t As New DeleteMessage
            t.messageToBeDeleted = name
            If t.privateData Is Nothing Then
                t.privateData = New XmlApiCommon.MsgPrivateData
            End If
            If t.privateData.Folder Is Nothing Then
                t.privateData.Folder = New XmlApiCommon.MsgPrivate
            End If
            t.privateData.Folder.folderPath = folder
            If all Then
                t.privateData.Folder.deleteTarget = "ALL"
            End If
            Return Send(t)
        Catch ex As Exception
            Log("DeleteAudio Error: " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Only the callID names the call here; no device is given.
    ''' </summary>
    Friend Function DialDigits(ByVal callID As String, ByVal digits As String) As Boolean
        Try
            Dim t As New XmlApiCommon.DialDigits
            t.callID = callID
            t.digits = digits
            Return Send(t)
        Catch ex As Exception
            Log("DialDigits Error: " & ex.Message)
        End Try
        Return False
    End Function
    Friend Function HoldCall(ByVal callID As String, ByVal deviceID As String) As Boolean
        Try
            Dim t As New XmlApiCommon.HoldCall
            t.callToBeHeld.callID = callID
            t.callToBeHeld.deviceID = deviceID
            Return Send(t)
        Catch ex As Exception
            Log("HoldCall Error: " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' autoOriginate is copied into the request unchanged.
    ''' </summary>
    Friend Function MakeCall(ByVal callingDevice As String, ByVal calledDirectoryNumber As String, ByVal autoOriginate As AUTO_ORIGINATE) As Boolean
        Try
            Dim t As New XmlApiCommon.MakeCall
            t.autoOriginate = autoOriginate
            t.calledDirectoryNumber = calledDirectoryNumber
            t.callingDevice = callingDevice
            Return Send(t)
        Catch ex As Exception
            Log("MakeCall Error: " & ex.Message)
        End Try
        Return False
    End Function
    Friend Function MonitorStart(ByVal deviceObject As String) As Boolean
        Try
            Dim t As New XmlApiCommon.MonitorStart
            t.monitorObject.deviceObject = deviceObject
            Return Send(t)
        Catch ex As Exception
            Log("MonitorStart Error: " & ex.Message)
        End Try
        Return False
    End Function
    Friend Function MonitorStop(ByVal monitorCrossRefID As String) As Boolean
        Try
            Dim t As New XmlApiCommon.MonitorStop
            t.monitorCrossRefID = monitorCrossRefID
            Return Send(t)
        Catch ex As Exception
            Log("MonitorStop Error: " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The folder path is written through privateData.Folder without creating it, so PlayMessage's
    ''' constructor must provide both; if either is Nothing, the exception is logged and False is
    ''' returned.
    ''' </summary>
    Friend Function PlayAudio(ByVal name As String, ByVal folder As String) As Boolean
        Try
            Dim t As New PlayMessage
            t.messageToBePlayed = name
            t.privateData.Folder.folderPath = folder
            Return Send(t)
        Catch ex As Exception
            Log("PlayAudio Error: " & ex.Message)
        End Try
        Return False
    End Function
    Friend Function Record(ByVal callID As String, ByVal deviceID As String) As Boolean
        Try
            Dim t As New RecordMessage
            t.callToBeRecorded.callID = callID
            t.callToBeRecorded.deviceID = deviceID
            Return Send(t)
        Catch ex As Exception
            Log("Record Error: " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The track number travels in the folder private data, which is used as the request object
    ''' constructs it.
    ''' </summary>
    Friend Function ResumeRecording(ByVal callID As String, ByVal deviceID As String, track As String) As Boolean
        Try
            Dim t As New XmlApiCommon.ResumeRecording
            t.connection.callID = callID
            t.connection.deviceID = deviceID
            t.privateData.Folder.recordingTrackNumber = track
            Return Send(t)
        Catch ex As Exception
            Log("ResumeRecording Error: " & ex.Message)
        End Try
        Return False
    End Function
    Friend Function RetrieveCall(ByVal callID As String, ByVal deviceID As String) As Boolean
        Try
            Dim t As New XmlApiCommon.RetrieveCall
            t.callToBeRetrieved.callID = callID
            t.callToBeRetrieved.deviceID = deviceID
            Return Send(t)
        Catch ex As Exception
            Log("RetrieveCall Error: " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Serializes o by its runtime type, using the ECMA-323 CSTA namespace as the default, as
    ''' indented UTF-8 with no byte order mark, then writes the text to the auto-flushing writer.
    ''' The lock stops writes from several threads from interleaving on the socket. Any exception,
    ''' including a Nothing o or no connection, is logged and gives False.
    ''' </summary>
    Friend Function Send(ByVal o As Object) As Boolean
        Dim buff As String
        Try
            SyncLock sendLock
                Dim textWriter As NonXsiTextWriter
                ' A new serializer is built on each call for the object's runtime type.
                Dim serializer As New System.Xml.Serialization.XmlSerializer(o.GetType, "http://www.ecma.ch/standards/ecma-323/csta/ed2")
                Dim memStream As New MemoryStream
                textWriter = New NonXsiTextWriter(memStream, New System.Text.UTF8Encoding(False))
                textWriter.Formatting = System.Xml.Formatting.Indented
                serializer.Serialize(textWriter, o)
                ' The bytes are turned back into text because the StreamWriter takes strings;
                ' created without an encoding, it writes them out as UTF-8.
                buff = encoder.GetString(memStream.ToArray)
                Log("XmlApiClient.Send message length = " & buff.Length.ToString)
                m_streamWriter.Write(buff)
                memStream.Close()
                memStream.Dispose()
                Return True
            End SyncLock
        Catch ex As Exception
            Log("Send Error: " & ex.Message)
        End Try
        Return False
    End Function
    Friend Function SendUserInformation(ByVal callID As String, ByVal deviceID As String, ByVal data As String) As Boolean
        Try
            Dim t As New XmlApiCommon.SendUserInformation
            t.existingCall.callID = callID
            t.existingCall.deviceID = deviceID
            t.userData.Item = data
            Return Send(t)
        Catch ex As Exception
            Log("SendUserInformation Error: " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Sends user information to an address rather than within a call: existingCall is left
    ''' untouched, and the destination type and address go in a SendUserPrivateData object.
    ''' </summary>
    Friend Function SendUserInformationDirect(ByVal destType As ADDRESS_TYPE, ByVal destAddress As String, ByVal data As String) As Boolean
        Try
            Dim t As New XmlApiCommon.SendUserInformation
            Dim pvt As New XmlApiCommon.SendUserPrivateData
            t.userData.Item = data
            pvt.DestInfo.destinationAddressInfo.addressType = destType
            pvt.DestInfo.destinationAddressInfo.address = destAddress
            t.privateData = pvt
            Return Send(t)
        Catch ex As Exception
            Log("SendUserInformation Error: " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns at once: ShutdownHandler runs on a thread-pool thread through the delegate's
    ''' BeginInvoke, and ShutdownEvent signals when it has finished.
    ''' </summary>
    Friend Sub Shutdown()
        Try
            shutdownAsyncInvoker = New shutdownDelegate(AddressOf ShutdownHandler)
            shutdownAsyncResult = shutdownAsyncInvoker.BeginInvoke(Nothing, Nothing)
        Catch ex As Exception
            Log("Shutdown Error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' participationType is copied into the request unchanged.
    ''' </summary>
    Friend Function SingleStepConferenceCall(ByVal callID As String, ByVal deviceID As String, deviceToJoin As String, participationType As PARTICIPATION_TYPE) As Boolean
        Try
            Dim t As New XmlApiCommon.SingleStepConferenceCall
            t.activeCall.callID = callID
            t.activeCall.deviceID = deviceID
            t.deviceToJoin = deviceToJoin
            t.participationType = participationType
            Return Send(t)
        Catch ex As Exception
            Log("SingleStepConferenceCall Error: " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' SingleStepTransferCall, SupervisedTransferCall and VoiceMailTransferCall all send a
    ''' SingleStepTransferCall message and differ only in reason: singleStepTransfer, consultation
    ''' or voiceMail.
    ''' </summary>
    Friend Function SingleStepTransferCall(ByVal callID As String, ByVal deviceID As String, transferredTo As String) As Boolean
        Try
            Dim t As New XmlApiCommon.SingleStepTransferCall
            t.activeCall.callID = callID
            t.activeCall.deviceID = deviceID
            t.reason = XmlApiCommon.CAUSE.singleStepTransfer
            t.transferredTo = transferredTo
            Return Send(t)
        Catch ex As Exception
            Log("SingleStepTransferCall Error: " & ex.Message)
        End Try
        Return False
    End Function
    Friend Function SupervisedTransferCall(ByVal callID As String, ByVal deviceID As String, transferredTo As String) As Boolean
        Try
            Dim t As New XmlApiCommon.SingleStepTransferCall
            t.activeCall.callID = callID
            t.activeCall.deviceID = deviceID
            t.transferredTo = transferredTo
            t.reason = XmlApiCommon.CAUSE.consultation
            Return Send(t)
        Catch ex As Exception
            Log("SupervisedTransferCall Error: " & ex.Message)
        End Try
        Return False
    End Function
    Friend Function VoiceMailTransferCall(ByVal callID As String, ByVal deviceID As String, transferredTo As String) As Boolean
        Try
            Dim t As New XmlApiCommon.SingleStepTransferCall
            t.activeCall.callID = callID
            t.activeCall.deviceID = deviceID
            t.transferredTo = transferredTo
            t.reason = XmlApiCommon.CAUSE.voiceMail
            Return Send(t)
        Catch ex As Exception
            Log("VoiceMailTransferCall Error: " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Mirrors ResumeRecording, using a SuspendRecording message.
    ''' </summary>
    Friend Function SuspendRecording(ByVal callID As String, ByVal deviceID As String, track As String) As Boolean
        Try
            Dim t As New XmlApiCommon.SuspendRecording
            t.connection.callID = callID
            t.connection.deviceID = deviceID
            t.privateData.Folder.recordingTrackNumber = track
            Return Send(t)
        Catch ex As Exception
            Log("SuspendRecording Error: " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Posts one asynchronous receive into a new SocketPacket buffer. OnDataReceived handles its
    ''' completion and calls back here, so within this class receives are posted one at a time.
    ''' Errors, including a Nothing socket after shutdown, raise ErrorEvent with
    ''' CLIENT_SOCKET_ERROR.
    ''' </summary>
    Friend Sub WaitForData()
        Try
            ' The callback delegate is built once and reused for every receive.
            If m_pfnCallBack Is Nothing Then
                m_pfnCallBack = New AsyncCallback(AddressOf OnDataReceived)
            End If
            Dim theSocPkt As New SocketPacket
            theSocPkt.thisSocket = m_ClientData.workerSocket
            ' m_result holds the most recently posted receive.
            m_result = m_ClientData.workerSocket.BeginReceive(theSocPkt.dataBuffer, 0, theSocPkt.dataBuffer.Length, SocketFlags.None, m_pfnCallBack, theSocPkt)
        Catch ex As SocketException
            Log("WaitForData: SocketException: " & ex.Message)
            RaiseEvent ErrorEvent(ERRORS.CLIENT_SOCKET_ERROR)
        Catch ex As Exception
            Log("WaitForData Error: " & ex.Message)
            RaiseEvent ErrorEvent(ERRORS.CLIENT_SOCKET_ERROR)
        End Try
    End Sub
    Friend m_pfnCallBack As AsyncCallback
    Private m_result As IAsyncResult
    ''' <summary>
    ''' The lock object Send uses so that each serialized message is written whole before the next.
    ''' </summary>
    Private sendLock As Object = New Object
    ''' <summary>
    ''' Completes a receive, appends its bytes to the working buffer, then extracts, deserializes
    ''' and dispatches every whole message before posting the next receive. A zero-byte read raises
    ''' SERVER_SOCKET_ERROR and stops receiving. ObjectDisposedException, thrown once the socket has
    ''' been closed, raises DisconnectedEvent. Other failures raise CLIENT_SOCKET_ERROR, and none of
    ''' these paths posts another receive.
    ''' </summary>
    Friend Sub OnDataReceived(ByVal asyn As IAsyncResult)
        Try
            Dim socketData As SocketPacket = CType(asyn.AsyncState, SocketPacket)
            Dim iRx As Integer = socketData.thisSocket.EndReceive(asyn)
            ' No bytes means the server closed the connection.
            If iRx = 0 Then
                RaiseEvent ErrorEvent(ERRORS.SERVER_SOCKET_ERROR)
                Exit Sub
            End If
            Dim newArray As Byte()
            ' ReDim with upper bound iRx makes iRx + 1 bytes: the data plus the zero pad byte that
            ' ParseMessage and ArrayConcat rely on. For example, reading 100 bytes gives a
            ' 101-byte array.
            ReDim newArray(iRx)
            Array.Copy(socketData.dataBuffer, newArray, iRx)
            ' An empty working buffer is replaced rather than joined, so the first chunk keeps its
            ' own pad.
            If m_ClientData.workingBuffer Is Nothing OrElse m_ClientData.workingBuffer.Length = 0 Then
                m_ClientData.workingBuffer = newArray
            Else
                m_ClientData.workingBuffer = ArrayConcat(m_ClientData.workingBuffer, newArray)
            End If
            ' Loops while ParseMessage cuts out whole messages, so several messages arriving in
            ' one read are all handled now.
            While ParseMessage()
                Dim mem As New MemoryStream(m_ClientData.messageBuffer)
                Dim obj As Object = Nothing
                Dim serializer As System.Xml.Serialization.XmlSerializer
                ' A failure on one message is logged and the loop moves on to the next, so a bad
                ' message does not stop receiving.
                Try
                    If _logVerbose Then
                        Log(Encoding.UTF8.GetString(m_ClientData.messageBuffer))
                    End If
                    ' The serializer is built for typeID, chosen by FindType when the root name
                    ' was read, with the same CSTA namespace that Send uses.
                    serializer = New XmlSerializer(m_ClientData.typeID, "http://www.ecma.ch/standards/ecma-323/csta/ed2")
                    Dim reader As New XmlTextReader(mem)
                    reader.WhitespaceHandling = WhitespaceHandling.Significant
                    reader.Normalization = True
                    ' With no resolver and DTD processing prohibited, a message containing a
                    ' DOCTYPE makes the reader throw, and that message is logged and skipped.
                    reader.XmlResolver = Nothing
                    reader.DtdProcessing = DtdProcessing.Prohibit
                    obj = serializer.Deserialize(reader)
                    SendEvent(obj)
                Catch ex As Exception
                    Log(ex.Message)
                End Try
                ' Reset runs after each message, whether or not it was delivered.
                m_ClientData.Reset()
            End While
            ' The next receive is posted only after all parsing, so the buffer is never handled by
            ' two receives at once.
            WaitForData()
        Catch ex As ObjectDisposedException
            RaiseEvent DisconnectedEvent()
        Catch ex As SocketException
            Log("OnDataReceived: SocketException: " & ex.Message)
            RaiseEvent ErrorEvent(ERRORS.CLIENT_SOCKET_ERROR)
        Catch ex As Exception
            Log("OnDataReceived Error: " & ex.Message)
            RaiseEvent ErrorEvent(ERRORS.CLIENT_SOCKET_ERROR)
        End Try
    End Sub
    ''' <summary>
    ''' Runs once per instance: the shuttingDown flag turns later calls into no-ops. It enables
    ''' linger for 1000 seconds, closes the writer, then the network stream, then the socket, and
    ''' clears the socket so Connected reads False. Closing the socket ends the pending receive,
    ''' which OnDataReceived then reports through its exception handlers. ShutdownEvent is raised
    ''' even when no socket was open.
    ''' </summary>
    Private Sub ShutdownHandler()
        Try
            If Not shuttingDown Then
                shuttingDown = True
                If m_ClientData.workerSocket IsNot Nothing Then
                    m_ClientData.workerSocket.LingerState = New LingerOption(True, 1000)
                    m_streamWriter.Close()
                    m_streamWriter.Dispose()
                    m_networkStream.Close()
                    m_networkStream.Dispose()
                    m_ClientData.workerSocket.Close()
                    m_ClientData.workerSocket = Nothing
                End If
                RaiseEvent ShutdownEvent()
            End If
        Catch ex As Exception
            Log("ShutdownHandler Error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The delegate and async result of the Shutdown call.
    ''' </summary>
    Private shutdownAsyncInvoker As shutdownDelegate
    Private shutdownAsyncResult As IAsyncResult
    ''' <summary>
    ''' Set on the first ShutdownHandler run; later runs do nothing.
    ''' </summary>
    Private shuttingDown As Boolean = False
    ''' <summary>
    ''' Created by Init after a successful connect and closed by ShutdownHandler; Nothing if the
    ''' connection never opened.
    ''' </summary>
    Private m_networkStream As System.Net.Sockets.NetworkStream
    Private m_streamWriter As System.IO.StreamWriter

    ''' <summary>
    ''' Raises RxEvent first for every object, then at most one typed event chosen by exact runtime
    ''' type; the Is comparison means a subclass matches nothing. Objects with no typed event are
    ''' logged as a bad type. A handler exception is logged and skips the remaining checks.
    ''' </summary>
    Private Sub SendEvent(ByVal o As Object)
        Try
            RaiseEvent RxEvent(o)
            If o.GetType Is GetType(XmlApiCommon.AnswerCallResponse) Then
                RaiseEvent AnswerCallResponse(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.AssociateDataResponse) Then
                RaiseEvent AssociateDataResponse(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.CallClearedEvent) Then
                RaiseEvent CallClearedEvent(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.ClearConnectionResponse) Then
                RaiseEvent ClearConnectionResponse(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.CallInformationEvent) Then
                RaiseEvent CallInformationEvent(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.ConferencedEvent) Then
                RaiseEvent ConferencedEvent(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.ConnectionClearedEvent) Then
                RaiseEvent ConnectionClearedEvent(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.CSTAErrorCode) Then
                RaiseEvent CSTAErrorCode(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.DeleteMessageResponse) Then
                ' Event names do not always match type names: DeleteMessageResponse raises
                ' DeleteResponse, and the playback, recording and suspend types below are renamed
                ' in the same way.
                RaiseEvent DeleteResponse(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.DeliveredEvent) Then
                RaiseEvent DeliveredEvent(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.EstablishedEvent) Then
                RaiseEvent EstablishedEvent(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.FailedEvent) Then
                RaiseEvent FailedEvent(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.HeldEvent) Then
                RaiseEvent HeldEvent(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.HoldCallResponse) Then
                RaiseEvent HoldCallResponse(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.MonitorStartResponse) Then
                RaiseEvent MonitorStartResponse(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.MakeCallResponse) Then
                RaiseEvent MakeCallResponse(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.MonitorStatus) Then
                RaiseEvent MonitorStatus(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.NetworkReachedEvent) Then
                RaiseEvent NetworkReachedEvent(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.OriginatedEvent) Then
                RaiseEvent OriginatedEvent(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.PlayMessageEvent) Then
                RaiseEvent PlaybackEvent(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.PlayMessageResponse) Then
                RaiseEvent PlayResponse(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.PrivateEvent) Then
                RaiseEvent PrivateDataEvent(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.RecordEvent) Then
                RaiseEvent RecordingEvent(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.RecordMessageResponse) Then
                RaiseEvent RecordResponse(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.ResumeResponse) Then
                RaiseEvent ResumeResponse(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.RetrieveCallResponse) Then
                RaiseEvent RetrieveCallResponse(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.RetrievedEvent) Then
                RaiseEvent RetrievedEvent(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.SendUserInformationResponse) Then
                RaiseEvent SendUserInformationResponse(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.SingleStepTransferCallResponse) Then
                RaiseEvent SingleStepTransferCallResponse(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.SuspendRecordEvent) Then
                RaiseEvent SuspendRecordingEvent(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.SuspendResponse) Then
                RaiseEvent SuspendRecordingResponse(o)
                Exit Sub
            End If
            If o.GetType Is GetType(XmlApiCommon.TransferredEvent) Then
                RaiseEvent TransferredEvent(o)
                Exit Sub
            End If
            Log("SendEvent: bad type: " & o.GetType.ToString)
        Catch ex As Exception
            Log("SendEvent Error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Handler signatures for the connection-level events: disconnect, error code, log text,
    ''' shutdown and the untyped RxEvent.
    ''' </summary>
    Friend Delegate Sub DisconnectedEventEventHandler()
    Friend Delegate Sub ErrorEventEventHandler(ByVal err As ERRORS)
    Friend Delegate Sub LogEventEventHandler(ByVal s As String)
    Friend Delegate Sub ShutdownEventEventHandler()
    Friend Delegate Sub RxEventEventHandler(ByVal msg As Object)
    'RX delegates
    Friend Delegate Sub AnswerCallResponseEventHandler(ByVal msg As XmlApiCommon.AnswerCallResponse)
    Friend Delegate Sub AssociateDataResponseEventHandler(ByVal msg As XmlApiCommon.AssociateDataResponse)
    Friend Delegate Sub CallClearedEventEventHandler(ByVal msg As XmlApiCommon.CallClearedEvent)
    Friend Delegate Sub ClearConnectionResponseEventHandler(ByVal msg As XmlApiCommon.ClearConnectionResponse)
    Friend Delegate Sub CallInformationEventEventHandler(ByVal msg As XmlApiCommon.CallInformationEvent)
    Friend Delegate Sub ConferencedEventEventHandler(ByVal msg As XmlApiCommon.ConferencedEvent)
    Friend Delegate Sub ConnectionClearedEventEventHandler(ByVal msg As XmlApiCommon.ConnectionClearedEvent)
    Friend Delegate Sub CSTAErrorCodeEventHandler(ByVal msg As XmlApiCommon.CSTAErrorCode)
    Friend Delegate Sub DeleteResponseEventHandler(ByVal msg As XmlApiCommon.DeleteMessageResponse)
    Friend Delegate Sub DeliveredEventEventHandler(ByVal msg As XmlApiCommon.DeliveredEvent)
    Friend Delegate Sub EstablishedEventEventHandler(ByVal msg As XmlApiCommon.EstablishedEvent)
    Friend Delegate Sub FailedEventEventHandler(ByVal msg As XmlApiCommon.FailedEvent)
    Friend Delegate Sub HeldEventEventHandler(ByVal msg As XmlApiCommon.HeldEvent)
    Friend Delegate Sub HoldCallResponseEventHandler(ByVal msg As XmlApiCommon.HoldCallResponse)
    Friend Delegate Sub MonitorStartResponseEventHandler(ByVal msg As XmlApiCommon.MonitorStartResponse)
    Friend Delegate Sub MakeCallResponseEventHandler(ByVal msg As XmlApiCommon.MakeCallResponse)
    Friend Delegate Sub MonitorStatusEventHandler(ByVal msg As XmlApiCommon.MonitorStatus)
    Friend Delegate Sub NetworkReachedEventEventHandler(ByVal msg As XmlApiCommon.NetworkReachedEvent)
    Friend Delegate Sub OriginatedEventEventHandler(ByVal msg As XmlApiCommon.OriginatedEvent)
    Friend Delegate Sub PlaybackEventEventHandler(ByVal msg As XmlApiCommon.PlayMessageEvent)
    Friend Delegate Sub PlayResponseEventHandler(ByVal msg As XmlApiCommon.PlayMessageResponse)
    Friend Delegate Sub PrivateDataEventEventHandler(ByVal msg As XmlApiCommon.PrivateEvent)
    Friend Delegate Sub RecordingEventEventHandler(ByVal msg As XmlApiCommon.RecordEvent)
    Friend Delegate Sub RecordResponseEventHandler(ByVal msg As XmlApiCommon.RecordMessageResponse)
    Friend Delegate Sub ResumeResponseEventHandler(ByVal msg As XmlApiCommon.ResumeResponse)
    Friend Delegate Sub RetrieveCallResponseEventHandler(ByVal msg As XmlApiCommon.RetrieveCallResponse)
    Friend Delegate Sub RetrievedEventEventHandler(ByVal msg As XmlApiCommon.RetrievedEvent)
    Friend Delegate Sub SendUserInformationResponseEventHandler(ByVal msg As XmlApiCommon.SendUserInformationResponse)
    Friend Delegate Sub SingleStepTransferCallResponseEventHandler(ByVal msg As XmlApiCommon.SingleStepTransferCallResponse)
    Friend Delegate Sub SuspendRecordingEventEventHandler(ByVal msg As XmlApiCommon.SuspendRecordEvent)
    Friend Delegate Sub SuspendRecordingResponseEventHandler(ByVal msg As XmlApiCommon.SuspendResponse)
    Friend Delegate Sub TransferredEventEventHandler(ByVal msg As XmlApiCommon.TransferredEvent)

    ''' <summary>
    ''' The signature used by Shutdown to run ShutdownHandler asynchronously.
    ''' </summary>
    Private Delegate Sub shutdownDelegate()
    ''' <summary>
    ''' Raised for every deserialized message, typed as Object, before its typed event.
    ''' </summary>
    Friend Event RxEvent As RxEventEventHandler
    ''' <summary>
    ''' Raised by ShutdownHandler after the writer, stream and socket are closed.
    ''' </summary>
    Friend Event ShutdownEvent As ShutdownEventEventHandler
    'Rx events
    Friend Event DisconnectedEvent As DisconnectedEventEventHandler
    ''' <summary>
    ''' Carries SERVER_SOCKET_ERROR when the server closes the connection, CLIENT_SOCKET_ERROR when
    ''' a receive fails, and OTHER when a LogEvent handler throws.
    ''' </summary>
    Friend Event ErrorEvent As ErrorEventEventHandler
    ''' <summary>
    ''' Carries diagnostic text from every method; its handlers run on whichever thread logged,
    ''' which for received data is the receive callback.
    ''' </summary>
    Friend Event LogEvent As LogEventEventHandler
    ''' <summary>
    ''' Typed events raised by SendEvent, one per decoded message whose runtime type matches
    ''' exactly; their handlers run on the receive callback thread before the next receive is
    ''' posted.
    ''' </summary>
    Friend Event AnswerCallResponse As AnswerCallResponseEventHandler
    Friend Event AssociateDataResponse As AssociateDataResponseEventHandler
    Friend Event CallClearedEvent As CallClearedEventEventHandler
    Friend Event ClearConnectionResponse As ClearConnectionResponseEventHandler
    Friend Event CallInformationEvent As CallInformationEventEventHandler
    Friend Event ConferencedEvent As ConferencedEventEventHandler
    Friend Event ConnectionClearedEvent As ConnectionClearedEventEventHandler
    Friend Event CSTAErrorCode As CSTAErrorCodeEventHandler
    Friend Event DeleteResponse As DeleteResponseEventHandler
    Friend Event DeliveredEvent As DeliveredEventEventHandler
    Friend Event EstablishedEvent As EstablishedEventEventHandler
    Friend Event FailedEvent As FailedEventEventHandler
    Friend Event HeldEvent As HeldEventEventHandler
    Friend Event HoldCallResponse As HoldCallResponseEventHandler
    Friend Event MonitorStartResponse As MonitorStartResponseEventHandler
    Friend Event MakeCallResponse As MakeCallResponseEventHandler
    Friend Event MonitorStatus As MonitorStatusEventHandler
    Friend Event NetworkReachedEvent As NetworkReachedEventEventHandler
    Friend Event OriginatedEvent As OriginatedEventEventHandler
    Friend Event PlaybackEvent As PlaybackEventEventHandler
    Friend Event PlayResponse As PlayResponseEventHandler
    Friend Event PrivateDataEvent As PrivateDataEventEventHandler
    Friend Event RecordingEvent As RecordingEventEventHandler
    Friend Event RecordResponse As RecordResponseEventHandler
    Friend Event ResumeResponse As ResumeResponseEventHandler
    Friend Event RetrieveCallResponse As RetrieveCallResponseEventHandler
    Friend Event RetrievedEvent As RetrievedEventEventHandler
    Friend Event SendUserInformationResponse As SendUserInformationResponseEventHandler
    Friend Event SingleStepTransferCallResponse As SingleStepTransferCallResponseEventHandler
    Friend Event SuspendRecordingEvent As SuspendRecordingEventEventHandler
    Friend Event SuspendRecordingResponse As SuspendRecordingResponseEventHandler
    Friend Event TransferredEvent As TransferredEventEventHandler
End Class
