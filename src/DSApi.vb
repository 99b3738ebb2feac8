' Wraps an XmlApiClient connection to a local telephony XML server in a COM-visible object. Start
' reads OpenAPI.ini for the TCP port and a license value, connects, attaches the Client_* handlers
' and starts monitoring, while the public call-control methods forward requests for the monitored
' device. Server messages come back through those handlers. For call events they find or create a
' CallDescriptor in m_calls, set its state and pass it to RaiseCallEvent, which turns it into
' OnCallEvent. MonitorStartResponse supplies m_crossRef and MonitorStatus supplies m_device, which
' the device-naming requests depend on. Log writes each line to a size-capped text file and then
' raises OnLogEvent.
Imports System.Text
Imports System.Timers

Imports XmlApiCommon

''' <summary>
''' ComClass builds the COM class, interface and events interface from the public members and events
''' of this class, using the three identifier constants below, so those members form the COM
''' contract.
''' </summary>
<ComClass(DSApi.ClassId, DSApi.InterfaceId, DSApi.EventsId)> _
Public Class DSApi

    '** Delegates

    Private Delegate Sub LogDelegate(ByVal s As String)
    Private Delegate Sub VoidDelegate()

    '** Windows structures
    Public Declare Function GetPrivateProfileString Lib "kernel32" (ByVal lpSectionName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As Byte(), ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' These are Win32 profile readers used by Start and GetIniString; as plain Declare statements
    ''' they marshal strings as ANSI. GetPrivateProfileInt returns the key's integer value, or
    ''' iDefault when the key is missing.
    ''' </summary>
    Public Declare Function GetPrivateProfileInt Lib "kernel32" (ByVal lpSectionName As String, ByVal lpKeyName As String, ByVal iDefault As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' These identifiers fix the COM class, interface and events interface; changing any of them
    ''' breaks clients built or registered against the current values.
    ''' </summary>
    Public Const ClassId As String = "840c8f84-2091-433a-979b-6a055862a65a"
    Public Const InterfaceId As String = "d8090b1d-1b2a-45ba-aa2a-8ddada5acf52"
    Public Const EventsId As String = "5603ca4f-1a98-4f1b-b33d-68bbc3f45460"


#Region " Variables "


    Private asstIP As String = "127.0.0.1"
    ''' <summary>
    ''' This is the default server port, replaced in Start by the Port value from OpenAPI.ini before
    ''' the client is created.
    ''' </summary>
    Private asstPort As Integer = 20864

    ''' <summary>
    ''' The client is created only in Start, after the license check, so it stays Nothing until
    ''' then; IsConnected and the call-control methods test for that.
    ''' </summary>
    Private m_client As XmlApiClient
    ''' <summary>
    ''' Set to ONHOOK when MonitorStartResponse arrives and to CONNECTED on each EstablishedEvent.
    ''' </summary>
    Private m_monStatus As MONITOR_STATUS
    ''' <summary>
    ''' Holds the monitor cross reference from the last MonitorStartResponse and is reported with
    ''' every OnConnectionStateChanged.
    ''' </summary>
    Private m_crossRef As String = String.Empty
    ''' <summary>
    ''' Holds the monitored device ID learned from MonitorStatus. It stays an empty string until
    ''' that message arrives, and the call-control requests send whatever it holds at the time.
    ''' </summary>
    Private m_device As String = String.Empty
    ''' <summary>
    ''' Lists the calls this object knows, looked up by CallID through FindCall. Handlers add
    ''' unknown calls on first sight, and Client_CallClearedEvent is the only place that removes
    ''' them.
    ''' </summary>
    Private m_calls As List(Of CallDescriptor)
    ''' <summary>
    ''' Names the folder scanned for .wav recordings. Start points it at a recordings subfolder, and
    ''' a RecordEvent naming another folder replaces it.
    ''' </summary>
    Private m_recFolder As String
    ''' <summary>
    ''' Holds the file names, without paths, of the .wav files found by the last LoadRecordings.
    ''' </summary>
    Private m_recordings As New Specialized.StringCollection
    Private _participationType As PARTICIPATION_TYPE = PARTICIPATION_TYPE.active
    ''' <summary>
    ''' Holds the full log file path once InitLog has run. It is empty before that, so Log writes
    ''' nothing until Start calls InitLog.
    ''' </summary>
    Private m_logPath As String = String.Empty

#End Region

#Region " Events "


    ''' <summary>
    ''' Raised by RaiseCallEvent with a snapshot of a CallDescriptor after each state change.
    ''' </summary>
    Public Event OnCallEvent(ByVal e As CallEventArgs)
    ''' <summary>
    ''' Carries the connection flag and m_crossRef, so COM clients can tell which monitor came up or
    ''' went down.
    ''' </summary>
    Public Event OnConnectionStateChanged(ByVal e As ConnectionStateArgs)
    ''' <summary>
    ''' Raised by Log after each line is written to the file; it carries the text without the
    ''' timestamp.
    ''' </summary>
    Public Event OnLogEvent(ByVal msg As String)

#End Region

#Region " Properties "


    ''' <summary>
    ''' This is True only when Start has created the client and the client still reports a live
    ''' connection. Each public call-control method and Shutdown silently do nothing while it is
    ''' False.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            If (m_client Is Nothing) OrElse Not m_client.Connected Then
                Return False
            End If
            Return True
        End Get
    End Property

#End Region

#Region " Methods "


    ''' <summary>
    ''' The response is only logged by Client_AnswerCallResponse; OnCallEvent updates come from the
    ''' server's call events handled below.
    ''' </summary>
    Public Overridable Sub AnswerCall(ByVal callId As String)
        If Me.IsConnected Then
            m_client.AnswerCall(callId, m_device)
        End If
    End Sub


    ''' <summary>
    ''' Adds destination to the call in one step, always as an active participant.
    ''' </summary>
    Public Overridable Sub ConferenceCall(ByVal callId As String, ByVal destination As String)
        If Me.IsConnected Then
            m_client.SingleStepConferenceCall(callId, m_device, destination, PARTICIPATION_TYPE.active)
        End If
    End Sub

    ''' <summary>
    ''' Sends digits on an existing call; unlike the other requests it does not pass m_device.
    ''' </summary>
    Public Overridable Sub DialDigits(ByVal callId As String, ByVal digits As String)
        If (m_client IsNot Nothing) AndAlso m_client.Connected Then
            m_client.DialDigits(callId, digits)
        End If
    End Sub

    ''' <summary>
    ''' For an unknown ID nothing is sent to the server. The artificial Idle descriptor is raised
    ''' but not added to m_calls, so a client holding a handle this object never tracked still
    ''' receives an Idle state for it.
    ''' </summary>
    Public Overridable Sub DropCall(ByVal callId As String)
        If Me.IsConnected Then
            'If the call is not known, manufacture an Idle event
            Dim cd As CallDescriptor = FindCall(callId)
            If cd Is Nothing Then
                cd = New CallDescriptor
                cd.CallID = callId
                cd.State = CallStates.Idle
                Log("DropCall: Create artificial Idle event for missing call " & callId)
                RaiseCallEvent(cd)
            Else
                ' Known calls are cleared on the server. The Idle state then comes from
                ' Client_CallClearedEvent when the server reports the clear, and that handler also
                ' removes the descriptor.
                m_client.ClearConnection(callId, m_device)
            End If
        End If
    End Sub


    Public Overridable Sub HoldCall(ByVal callId As String)
        If Me.IsConnected Then
            m_client.HoldCall(callId, m_device)
        End If
    End Sub


    ''' <summary>
    ''' Originates from m_device without prompting. The call enters m_calls when OriginatedEvent or
    ''' a later event arrives, because MakeCallResponse is only logged.
    ''' </summary>
    Public Overridable Sub MakeCall(ByVal numberToDial As String)
        If (m_client IsNot Nothing) AndAlso m_client.Connected Then
            m_client.MakeCall(m_device, numberToDial, AUTO_ORIGINATE.doNotPrompt)
        End If
    End Sub


    Public Overridable Sub RetrieveCall(ByVal callId As String)
        If Me.IsConnected Then
            m_client.RetrieveCall(callId, m_device)
        End If
    End Sub


    ''' <summary>
    ''' When not connected nothing happens, so the handlers of a client that already dropped stay as
    ''' they are.
    ''' </summary>
    Public Overridable Sub Shutdown()
        If Me.IsConnected Then
            m_client.Shutdown()
            Me.RemoveHandlers()
        End If
    End Sub


    ''' <summary>
    ''' Returns True only when the ini file exists, the EnhancedCRM value is above zero, the socket
    ''' connects and MonitorStart succeeds. Every failure, including an exception, is logged and
    ''' yields False.
    ''' </summary>
    Public Overridable Function Start() As Boolean
        Dim bRet As Boolean = False
        Try
            ' The base folder is two fixed subfolders of the per-user local application-data
            ' folder; the log folder, the ini file and the recordings folder all sit under it.
            m_recFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

            m_recFolder = System.IO.Path.Combine(m_recFolder, "NEC-i")
            m_recFolder = System.IO.Path.Combine(m_recFolder, "PC Phone")
            m_logPath = System.IO.Path.Combine(m_recFolder, "logfiles")
            ' InitLog must run before any Log call here, because Log writes to m_logPath and that
            ' is empty until now.
            InitLog()

            ' The call list is replaced on each Start, so descriptors from an earlier session are
            ' dropped.
            m_calls = New List(Of CallDescriptor)
            Dim value As String
            Dim iniFile As String = System.IO.Path.Combine(m_recFolder, "OpenAPI.ini")
            ' A missing ini file is taken to mean the server is not running or its XML interface
            ' is disabled, and Start stops there.
            If System.IO.File.Exists(iniFile) Then
                m_recFolder = System.IO.Path.Combine(m_recFolder, "recordings")
                ' Recordings are listed before connecting, so the list is filled even if the
                ' connection later fails.
                LoadRecordings()

                ' A missing key yields the default text "20864". A key present but empty also
                ' falls back to it, because GetIniString returns the default when nothing is
                ' copied.
                value = GetIniString(iniFile, "Settings", "Port", "20864")
                ' On success TryParse has already set asstPort. Only a present, non-numeric value
                ' reaches the else branch, where GetPrivateProfileInt reads the key again with
                ' 1024 as its fallback.
                If Int32.TryParse(value, asstPort) Then
                Else
                    asstPort = GetPrivateProfileInt("Settings", "Port", 1024, iniFile)
                End If
                Log("DSApi.Start:  Server TCP port is " & asstPort.ToString)

                Dim licensed As Integer = 0
                ' The same read-then-fallback pattern decides licensing. An absent key gives "0"
                ' and stops the connection, while a value such as 1 allows it.
                value = GetIniString(iniFile, "Settings", "EnhancedCRM", "0")
                If Int32.TryParse(value, licensed) Then
                Else
                    licensed = GetPrivateProfileInt("Settings", "EnhancedCRM", 9, iniFile)
                End If

                ' Only a positive value counts as licensed; 0 or a negative number is logged as a
                ' missing license.
                If licensed > 0 Then
                    Log("DSApi.Start:  Attempt connection to Desktop Suite")
                    ' Start reads Connected straight after construction and makes no retry.
                    m_client = New XmlApiClient(asstPort)
                    If m_client.Connected Then
                        Log("DSApi.Start:  Connected to XML server")
                        ' Handlers are attached before MonitorStart so that MonitorStartResponse
                        ' and MonitorStatus, which fill m_crossRef and m_device, have a subscriber
                        ' when they arrive.
                        Me.AddHandlers()

                        ' An empty string is passed here; m_device is later taken from
                        ' MonitorStatus rather than from this argument.
                        If m_client.MonitorStart(String.Empty) Then
                            Log("DSApi.Start:  Monitor Start succeeded")
                            bRet = True
                        Else
                            Log("DSApi.Start:  Monitor Start failed")
                        End If
                    Else
                        Log("DSApi.Start:  Unable to connect to Desktop Suite")
                    End If
                Else
                    Log("DSApi.Start:  EnhancedCRM license not present")
                End If
            Else
                Log("DSApi.Start:  OpenAPI.ini file does not exist.  Desktop Suite is not running or Enhanced XML Disabled.")
            End If
        Catch ex As Exception
            ' Any exception from the path, file or client calls ends Start with False after its
            ' message is logged.
            Log("DSApi.Start Error: " & ex.Message)
        End Try

        Return bRet
    End Function


    ''' <summary>
    ''' This is a one-step transfer; the old call's end is reported through TransferredEvent, which
    ''' sets it Idle.
    ''' </summary>
    Public Overridable Sub TransferCall(ByVal callId As String, ByVal destination As String)
        If Me.IsConnected Then
            m_client.SingleStepTransferCall(callId, m_device, destination)
        End If
    End Sub
    ''' <summary>
    ''' Forwards to SupervisedTransferCall with the same call, device and destination that
    ''' TransferCall uses.
    ''' </summary>
    Public Overridable Sub SupervisedTransferCall(ByVal callId As String, ByVal destination As String)
        If Me.IsConnected Then
            m_client.SupervisedTransferCall(callId, m_device, destination)
        End If
    End Sub

    ''' <summary>
    ''' Sends the caller's destination as given; nothing here checks it.
    ''' </summary>
    Public Overridable Sub TransferCallToVoicemail(ByVal callId As String, ByVal destination As String)
        If Me.IsConnected Then
            m_client.VoiceMailTransferCall(callId, m_device, destination)
        End If
    End Sub


#End Region

#Region " Message Handlers "


    ''' <summary>
    ''' Response handlers like this one only log the message type. The request's effect on call
    ''' state reaches OnCallEvent through the matching event handlers instead.
    ''' </summary>
    Private Sub Client_AnswerCallResponse(ByVal msg As AnswerCallResponse)
        Try
            Dim s As New StringBuilder
            s.AppendLine("AnswerCallResponse")

            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_AnswerCallResponse: " & ex.Message)
        End Try
    End Sub
    Private Sub Client_AssociateDataResponse(ByVal msg As AssociateDataResponse)
        Try
            Dim s As New StringBuilder
            s.AppendLine("AssociateDataResponse")

            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_AssociateDataResponse: " & ex.Message)
        End Try
    End Sub

    Private Sub Client_ClearConnectionResponse(ByVal msg As ClearConnectionResponse)
        Try
            Dim s As New StringBuilder
            s.AppendLine("ClearConnectionResponse")

            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_ClearConnectionResponse: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Clearing the whole call ends tracking: the descriptor is removed from m_calls, set to Idle
    ''' and raised once. An unknown call ID raises nothing.
    ''' </summary>
    Private Sub Client_CallClearedEvent(ByVal msg As CallClearedEvent)
        Try
            Dim s As New StringBuilder
            s.AppendLine("CallClearedEvent")
            s.AppendLine("   monitorCrossRefID = " & msg.monitorCrossRefID)
            s.AppendLine("   clearedCall.callID = " & msg.clearedCall.callID)
            s.AppendLine("   clearedCall.deviceID = " & msg.clearedCall.deviceID)
            ' If privateData is missing, this line throws, the catch logs it, and no Idle event is
            ' raised for the call.
            s.AppendLine("   privateData.keyNumber = " & msg.privateData.private.keyNumber)
            s.AppendLine("   cause = " & msg.cause.ToString)
            Log(s.ToString)

            Dim cd As CallDescriptor = Nothing

            ' Matching uses the = operator, so it follows the project's Option Compare setting
            ' rather than FindCall's explicit case-insensitive compare. Removing inside the loop
            ' is harmless because Exit For follows at once.
            For i As Integer = 0 To m_calls.Count - 1
                If m_calls(i).CallID = msg.clearedCall.callID Then
                    cd = m_calls.Item(i)
                    m_calls.RemoveAt(i)
                    cd.State = CallStates.Idle
                    Exit For
                End If
            Next

            If cd IsNot Nothing Then RaiseCallEvent(cd)

        Catch ex As Exception
            Log("DSApi.Client_CallClearedEvent: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Only logs; call information does not change any CallDescriptor.
    ''' </summary>
    Private Sub Client_CallInformationEvent(ByVal msg As CallInformationEvent)
        Try
            Dim s As New StringBuilder
            s.AppendLine("CallInformationEvent")
            s.AppendLine("   monitorCrossRefID = " & msg.monitorCrossRefID)
            s.AppendLine("   device = " & msg.device.deviceIdentifier)
            ' userData, callingDevice and privateData are each checked for Nothing before use
            ' here, unlike the fields read by the other event handlers.
            If (msg.userData IsNot Nothing) Then
                s.AppendLine("   userData = " & msg.userData.Item)
            End If
            If (msg.callingDevice IsNot Nothing) Then
                For i = 0 To msg.callingDevice.Count - 1
                    Dim d As Device = msg.callingDevice(i)
                    s.AppendLine("   callingDevice = " & d.deviceIdentifier)
                Next i
            End If
            If msg.privateData IsNot Nothing Then
                If msg.privateData.UserPrivate.callingDeviceInfo IsNot Nothing Then
                    For i = 0 To msg.privateData.UserPrivate.callingDeviceInfo.Count - 1
                        Dim di As DeviceInfoListItem = msg.privateData.UserPrivate.callingDeviceInfo(i)
                        s.AppendLine(String.Format("   callingDeviceInfo.ID = {0}, Kind = {1}", di.deviceID, di.deviceKind))
                    Next
                End If

                If msg.privateData.UserPrivate.deviceInfoEx IsNot Nothing Then
                    Dim di As DeviceInfo = msg.privateData.UserPrivate.deviceInfoEx
                    s.AppendLine(String.Format("   deviceInfoEx.ID = {0}, Kind = {1}", di.deviceID, di.deviceKind))
                    s.AppendLine(String.Format("      AddressType = {0}, Address = {1}", di.addressInfo.addressType, di.addressInfo.address))
                End If
            End If

            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_CallInformationEvent: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A dropped connection marks the call Disconnected but keeps it in m_calls, so a later
    ''' CallClearedEvent can still find it and send Idle.
    ''' </summary>
    Private Sub Client_ConnectionClearedEvent(ByVal msg As ConnectionClearedEvent)
        Try
            Dim s As New StringBuilder
            s.AppendLine("ConnectionClearedEvent")
            s.AppendLine("   monitorCrossRefID = " & msg.monitorCrossRefID)
            s.AppendLine("   droppedConnection.callID = " & msg.droppedConnection.callID)
            s.AppendLine("   droppedConnection.deviceID = " & msg.droppedConnection.deviceID)
            s.AppendLine("   privateData.keyNumber = " & msg.privateData.private.keyNumber)
            s.AppendLine("   cause = " & msg.cause.ToString)
            Log(s.ToString)

            Dim cd As CallDescriptor = Me.FindCall(msg.droppedConnection.callID)
            ' An unknown call is recorded as Outgoing. Every handler except DeliveredEvent uses
            ' that direction when it first sees a call.
            If cd Is Nothing Then
                cd = New CallDescriptor
                cd.CallID = msg.droppedConnection.callID
                cd.Direct = Direction.Outgoing
                m_calls.Add(cd)
            End If
            cd.State = CallStates.Disconnected
            RaiseCallEvent(cd)

        Catch ex As Exception
            Log("DSApi.Client_ConnectionClearedEvent: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' The primary old call is created if unknown and set Conferenced. Each new connection is
    ''' updated only if it is already in m_calls, so connections not seen before are not added.
    ''' </summary>
    Private Sub Client_ConferencedEvent(ByVal msg As ConferencedEvent)
        Try
            Dim s As New StringBuilder
            s.AppendLine("ConferencedEvent")
            s.AppendLine("   monitorCrossRefID = " & msg.monitorCrossRefID)
            s.AppendLine("   primaryOldCall.callID = " & msg.primaryOldCall.callID)
            s.AppendLine("   primaryOldCall.deviceID = " & msg.primaryOldCall.deviceID)
            s.AppendLine("   conferencingDevice.deviceIdentifier = " & msg.conferencingDevice.deviceIdentifier)
            s.AppendLine("   addedParty.deviceIdentifier = " & msg.addedParty.deviceIdentifier)
            s.AppendLine("   privateData.keyNumber = " & msg.privateData.private.keyNumber)
            For Each ci As ConnectionListItem In msg.conferenceConnections
                s.AppendLine("   conferencedConnections.connectionListItem.newConnection.callID = " & ci.newConnection.callID)
                s.AppendLine("   conferencedConnections.connectionListItem.newConnection.deviceID = " & ci.newConnection.deviceID)
                s.AppendLine("   conferencedConnections.connectionListItem.oldConnection.callID = " & ci.oldConnection.callID)
                s.AppendLine("   conferencedConnections.connectionListItem.oldConnection.deviceID = " & ci.oldConnection.deviceID)
                s.AppendLine("   conferencedConnections.connectionListItem.newConnection.endpoint.deviceID = " & ci.endpoint.deviceID)
                ' The blank separator line is added only when the list holds more than one
                ' connection.
                If msg.conferenceConnections.Count > 1 Then s.AppendLine("")
            Next

            s.AppendLine("   cause = " & msg.cause.ToString)
            s.AppendLine("   privateData.private.keyNumber = " & msg.privateData.private.keyNumber)
            Log(s.ToString)

            Dim cd As CallDescriptor = Me.FindCall(msg.primaryOldCall.callID)
            If cd Is Nothing Then
                cd = New CallDescriptor
                cd.CallID = msg.primaryOldCall.callID
                cd.Direct = Direction.Outgoing
                m_calls.Add(cd)
            End If
            cd.State = CallStates.Conferenced
            RaiseCallEvent(cd)
            ' One OnCallEvent is raised for the primary call and one for each known new
            ' connection, so a single message can produce several Conferenced events. A new
            ' connection with the same callID as the primary call is raised twice.
            For Each ci As ConnectionListItem In msg.conferenceConnections
                cd = Me.FindCall(ci.newConnection.callID)
                If cd IsNot Nothing Then
                    cd.State = CallStates.Conferenced
                    RaiseCallEvent(cd)
                End If
            Next

        Catch ex As Exception
            Log("DSApi.Client_ConferencedEvent: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Server errors are logged only; no call state is changed.
    ''' </summary>
    Private Sub Client_CSTAErrorCode(ByVal msg As CSTAErrorCode)
        Try
            Dim s As New StringBuilder
            s.AppendLine("CSTAErrorCode")
            s.AppendLine("   operation = " & msg.operation)
            s.AppendLine("   privateCode = " & msg.privateErrorCode)
            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_CSTAErrorCode: " & ex.Message)
        End Try
    End Sub

    Private Sub Client_DeleteResponse(ByVal msg As DeleteMessageResponse)
        Try
            Dim s As New StringBuilder
            s.AppendLine("DeleteMessageResponse")

            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_DeleteResponse: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub


    Private Sub Client_DeliveredEvent(ByVal msg As DeliveredEvent)
        Try
            Dim s As New StringBuilder
            s.AppendLine("DeliveredEvent")
            s.AppendLine("   monitorCrossRefID = " & msg.monitorCrossRefID)
            s.AppendLine("   connection.callID = " & msg.connection.callID)
            s.AppendLine("   connection.deviceID = " & msg.connection.deviceID)
            s.AppendLine("   alertingDevice.deviceIdentifier = " & msg.alertingDevice.deviceIdentifier)
            s.AppendLine("   callingDevice.deviceIdentifier = " & msg.callingDevice.deviceIdentifier)
            s.AppendLine("   calledDevice.deviceIdentifier = " & msg.calledDevice.deviceIdentifier)
            ' Only the numberDialed form of the last redirection device is printed.
            If msg.lastRedirectionDevice.ItemElementType = LAST_REDIRECTION_DEVICE.numberDialed Then
                s.AppendLine("   lastRedirectionDevice = " & msg.lastRedirectionDevice.Item)
            End If
            s.AppendLine("   localConnectionInfo = " & msg.localConnectionInfo.ToString)
            s.AppendLine("   cause = " & msg.cause.ToString)
            s.AppendLine("   associatedCalledDevice.deviceIdentifier = " & msg.associatedCalledDevice.deviceIdentifier)
            s.AppendLine("   networkCallingDevice.deviceIdentifier = " & msg.networkCallingDevice.deviceIdentifier)
            s.AppendLine("   networkCalledDevice.deviceIdentifier = " & msg.networkCalledDevice.deviceIdentifier)
            s.AppendLine("   associatedCallingDevice.deviceIdentifier = " & msg.associatedCallingDevice.deviceIdentifier)
            s.AppendLine("   privateData.keyNumber = " & msg.privateData.private.keyNumber)
            Log(s.ToString)

            Dim cd As CallDescriptor = Me.FindCall(msg.connection.callID)
            If cd Is Nothing Then
                cd = New CallDescriptor
                cd.CallID = msg.connection.callID
                ' For a call not yet in m_calls, cause decides the direction: newCall, recall or
                ' transfer mean Incoming, and any other cause means Outgoing. For example, a
                ' transfer arriving here is stored as Incoming and raised as Offering.
                If (msg.cause = CAUSE.newCall) Or _
                   (msg.cause = CAUSE.recall) Or _
                   (msg.cause = CAUSE.transfer) Then

                    cd.Direct = Direction.Incoming
                Else
                    cd.Direct = Direction.Outgoing
                End If
                m_calls.Add(cd)
            End If
            ' Caller and called IDs are overwritten on every Delivered event, so they reflect the
            ' latest message.
            cd.CallerID = msg.callingDevice.deviceIdentifier
            cd.CalledID = msg.calledDevice.deviceIdentifier
            If Not String.IsNullOrEmpty(msg.associatedCalledDevice.deviceIdentifier) Then
                ' TryParse writes into cd.Trunk: "25" stores 25, while a non-numeric identifier
                ' such as "T25" stores 0. An empty identifier skips the call and leaves the
                ' previous trunk.
                Int32.TryParse(msg.associatedCalledDevice.deviceIdentifier, cd.Trunk)
            End If
            ' The state follows the stored direction, not this message's cause, so a call first
            ' seen as Outgoing stays Ringback on later Delivered events.
            If cd.Direct = Direction.Incoming Then
                cd.State = CallStates.Offering
            Else
                cd.State = CallStates.Ringback
            End If
            RaiseCallEvent(cd)

        Catch ex As Exception
            Log("DSApi.Client_DeliveredEvent: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' Unlike Client_Shutdown, this keeps the handlers attached; it only tells COM clients that the
    ''' link is down.
    ''' </summary>
    Private Sub Client_Disconnected()
        Try
            Log("Client disconnected")
            Dim args As New ConnectionStateArgs
            args.m_connected = False
            args.m_monitorId = m_crossRef

            RaiseEvent OnConnectionStateChanged(args)
        Catch ex As Exception
            Log("DSApi.Client_Disconnected: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Socket errors on either side shut the client down; OTHER and any unlisted value are only
    ''' logged.
    ''' </summary>
    Private Sub Client_Error(ByVal err As ERRORS)
        Try
            Log("Client_Error: " & err.ToString)
            Select Case err
                Case XmlApiCommon.ERRORS.CLIENT_SOCKET_ERROR
                    m_client.Shutdown()

                Case XmlApiCommon.ERRORS.SERVER_SOCKET_ERROR
                    m_client.Shutdown()

                Case XmlApiCommon.ERRORS.OTHER
            End Select
        Catch ex As Exception
            Log("DSApi.Client_Error: " & ex.Message)
        End Try
    End Sub

    'ESTABLISHED:    Typically both parties are talking
    Private Sub Client_EstablishedEvent(ByVal msg As EstablishedEvent)
        Try
            Dim s As New StringBuilder
            s.AppendLine("EstablishedEvent")
            s.AppendLine("   monitorCrossRefID = " & msg.monitorCrossRefID)
            s.AppendLine("   establishedConnection.callID = " & msg.establishedConnection.callID)
            s.AppendLine("   establishedConnection.deviceID = " & msg.establishedConnection.deviceID)
            s.AppendLine("   answeringDevice.deviceIdentifier = " & msg.answeringDevice.deviceIdentifier)
            s.AppendLine("   callingDevice.deviceIdentifier = " & msg.callingDevice.deviceIdentifier)
            s.AppendLine("   calledDevice.deviceIdentifier = " & msg.calledDevice.deviceIdentifier)
            If msg.lastRedirectionDevice.ItemElementType = LAST_REDIRECTION_DEVICE.numberDialed Then
                s.AppendLine("   lastRedirectionDevice = " & msg.lastRedirectionDevice.Item)
            End If
            s.AppendLine("   localConnectionInfo = " & msg.localConnectionInfo.ToString)
            s.AppendLine("   cause = " & msg.cause.ToString)
            s.AppendLine("   associatedCallingDevice.deviceIdentifier = " & msg.associatedCallingDevice.deviceIdentifier)
            s.AppendLine("   privateData.keyNumber = " & msg.privateData.private.keyNumber)
            Log(s.ToString)

            ' Besides marking the call Connected, this handler sets m_monStatus to CONNECTED and
            ' refreshes the called and calling IDs from the message.
            Dim cd As CallDescriptor = Me.FindCall(msg.establishedConnection.callID)
            If cd Is Nothing Then
                cd = New CallDescriptor
                cd.CallID = msg.establishedConnection.callID
                cd.Direct = Direction.Outgoing
                m_calls.Add(cd)
            End If
            cd.CalledID = msg.calledDevice.deviceIdentifier
            cd.CallerID = msg.callingDevice.deviceIdentifier
            If Not String.IsNullOrEmpty(msg.associatedCallingDevice.deviceIdentifier) Then
                ' The trunk comes from associatedCallingDevice here, whereas DeliveredEvent uses
                ' associatedCalledDevice and NetworkReachedEvent uses networkInterfaceUsed; the
                ' same parse rule applies to each.
                Int32.TryParse(msg.associatedCallingDevice.deviceIdentifier, cd.Trunk)
            End If
            cd.State = CallStates.Connected
            m_monStatus = MONITOR_STATUS.CONNECTED
            RaiseCallEvent(cd)

        Catch ex As Exception
            Log("DSApi.Client_EstablishedEvent: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub


    Private Sub Client_FailedEvent(ByVal msg As FailedEvent)
        Try
            Dim s As New StringBuilder
            s.AppendLine("FailedEvent")
            s.AppendLine("   monitorCrossRefID = " & msg.monitorCrossRefID)
            s.AppendLine("   failedConnection.callID = " & msg.failedConnection.callID)
            s.AppendLine("   failedConnection.deviceID = " & msg.failedConnection.deviceID)
            s.AppendLine("   failingDevice.deviceIdentifier = " & msg.failingDevice.deviceIdentifier)
            s.AppendLine("   callingDevice.deviceIdentifier = " & msg.callingDevice.deviceIdentifier)
            s.AppendLine("   calledDevice.deviceIdentifier = " & msg.calledDevice.deviceIdentifier)
            ' The redirection type name is always printed, with the dialed number appended for
            ' numberDialed, for example "numberDialed: 200".
            Dim lastRedirection As String = msg.lastRedirectionDevice.ItemElementType.ToString
            If msg.lastRedirectionDevice.ItemElementType = LAST_REDIRECTION_DEVICE.numberDialed Then
                lastRedirection = lastRedirection & ": " & msg.lastRedirectionDevice.Item
            End If
            s.AppendLine("   lastRedirectionDevice = " & lastRedirection)
            s.AppendLine("   localConnectionInfo = " & msg.localConnectionInfo.ToString)
            s.AppendLine("   cause = " & msg.cause.ToString)
            s.AppendLine("   networkCallingDevice.deviceIdentifier = " & msg.networkCallingDevice.deviceIdentifier)
            s.AppendLine("   networkCalledDevice.deviceIdentifier = " & msg.networkCalledDevice.deviceIdentifier)
            s.AppendLine("   associatedCallingDevice.deviceIdentifier = " & msg.associatedCallingDevice.deviceIdentifier)
            s.AppendLine("   privateData.private.keyNumber = " & msg.privateData.private.keyNumber)
            Log(s.ToString)

            Dim cd As CallDescriptor = Me.FindCall(msg.failedConnection.callID)
            If cd Is Nothing Then
                cd = New CallDescriptor
                cd.CallID = msg.failedConnection.callID
                cd.Direct = Direction.Outgoing
                m_calls.Add(cd)
            End If
            cd.CalledID = msg.calledDevice.deviceIdentifier
            cd.CallerID = msg.callingDevice.deviceIdentifier
            ' A failed connection is reported as Busy whatever the cause, and the call stays in
            ' m_calls.
            cd.State = CallStates.Busy

            RaiseCallEvent(cd)

        Catch ex As Exception
            Log("DSApi.Client_FailedEvent: " & ex.Message)
        End Try
    End Sub


    Private Sub Client_HeldEvent(ByVal msg As HeldEvent)
        Try
            Dim s As New StringBuilder
            s.AppendLine("HeldEvent")
            s.AppendLine("   monitorCrossRefID = " & msg.monitorCrossRefID)
            s.AppendLine("   heldConnection.callID = " & msg.heldConnection.callID)
            s.AppendLine("   heldConnection.deviceID = " & msg.heldConnection.deviceID)
            s.AppendLine("   privateData.keyNumber = " & msg.privateData.private.keyNumber)
            s.AppendLine("   cause = " & msg.cause.ToString)
            Log(s.ToString)

            ' Held calls stay in m_calls with state OnHold; RetrievedEvent later moves them back
            ' to Connected.
            Dim cd As CallDescriptor = Me.FindCall(msg.heldConnection.callID)
            If cd Is Nothing Then
                cd = New CallDescriptor
                cd.CallID = msg.heldConnection.callID
                cd.Direct = Direction.Outgoing
                m_calls.Add(cd)
            End If
            cd.State = CallStates.OnHold
            RaiseCallEvent(cd)

        Catch ex As Exception
            Log("DSApi.Client_HeldEvent: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub

    Private Sub Client_HoldCallResponse(ByVal msg As HoldCallResponse)
        Try
            Dim s As New StringBuilder
            s.AppendLine("HoldCallResponse")
            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_HoldCallResponse: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Forwards the client library's own log lines into this object's log file and OnLogEvent;
    ''' AddHandlers sets LogVerbose on the client.
    ''' </summary>
    Private Sub Client_Log(ByVal s As String)
        Try
            Log(s)

        Catch ex As Exception
            Log("DSApi.Client_Log: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Only the new call's ID is logged; the descriptor is created by OriginatedEvent or a later
    ''' event.
    ''' </summary>
    Private Sub Client_MakeCallResponse(ByVal msg As MakeCallResponse)
        Try
            Dim s As New StringBuilder
            s.AppendLine("MakeCallResponse")
            s.AppendLine("   callingDevice.callID = " & msg.callingDevice.callID)
            s.AppendLine("   callingDevice.deviceID = " & msg.callingDevice.deviceID)
            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_MakeCallResponse: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' m_connected is True here and False in Client_Disconnected and Client_Shutdown. Only this
    ''' handler sets m_crossRef, so the disconnect and shutdown events carry the last cross
    ''' reference.
    ''' </summary>
    Private Sub Client_MonitorStartResponse(ByVal msg As MonitorStartResponse)
        Try
            Dim s As New StringBuilder
            s.AppendLine("MonitorStartResponse")
            s.AppendLine("   monitorCrossRefID = " & msg.monitorCrossRefID)
            Log(s.ToString)
            m_monStatus = MONITOR_STATUS.ONHOOK
            m_crossRef = msg.monitorCrossRefID
            Dim args As New ConnectionStateArgs
            args.m_connected = True
            args.m_monitorId = m_crossRef

            RaiseEvent OnConnectionStateChanged(args)

        Catch ex As Exception
            Log("DSApi.Client_MonitorStartResponse: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' An empty deviceObject is ignored, so m_device keeps its last non-empty value.
    ''' </summary>
    Private Sub Client_MonitorStatus(ByVal msg As MonitorStatus)
        Try
            Dim s As New StringBuilder
            s.AppendLine("MonitorStatus")
            s.AppendLine("   monitorObject.deviceObject = " & msg.monitorObject.deviceObject)
            Log(s.ToString)

            If Not String.IsNullOrEmpty(msg.monitorObject.deviceObject) Then
                m_device = msg.monitorObject.deviceObject
            End If

        Catch ex As Exception
            Log("DSApi.Client_MonitorStatus: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub


    Private Sub Client_NetworkReachedEvent(ByVal msg As NetworkReachedEvent)
        Try
            Dim s As New StringBuilder
            s.AppendLine("NetworkReachedEvent")
            s.AppendLine("   monitorCrossRefID = " & msg.monitorCrossRefID)
            s.AppendLine("   outboundConnection.callID = " & msg.outboundConnection.callID)
            s.AppendLine("   outboundConnection.deviceID = " & msg.outboundConnection.deviceID)
            s.AppendLine("   networkInterfaceUsed.deviceIdentifier = " & msg.networkInterfaceUsed.deviceIdentifier)
            s.AppendLine("   callingDevice.deviceIdentifier = " & msg.callingDevice.deviceIdentifier)
            s.AppendLine("   calledDevice.deviceIdentifier = " & msg.calledDevice.deviceIdentifier)
            If msg.lastRedirectionDevice.ItemElementType = LAST_REDIRECTION_DEVICE.numberDialed Then
                s.AppendLine("   lastRedirectionDevice = " & msg.lastRedirectionDevice.Item)
            End If
            s.AppendLine("   privateData.keyNumber = " & msg.privateData.private.keyNumber)
            s.AppendLine("   cause = " & msg.cause.ToString)
            Log(s.ToString)

            ' Reaching the network marks the call Proceeding, with the trunk parsed from
            ' networkInterfaceUsed by the same rule as the other handlers.
            Dim cd As CallDescriptor = Me.FindCall(msg.outboundConnection.callID)
            If cd Is Nothing Then
                cd = New CallDescriptor
                cd.CallID = msg.outboundConnection.callID
                cd.Direct = Direction.Outgoing
                m_calls.Add(cd)
            End If
            cd.CalledID = msg.calledDevice.deviceIdentifier
            cd.CallerID = msg.callingDevice.deviceIdentifier
            If Not String.IsNullOrEmpty(msg.networkInterfaceUsed.deviceIdentifier) Then
                Int32.TryParse(msg.networkInterfaceUsed.deviceIdentifier, cd.Trunk)
            End If
            cd.State = CallStates.Proceeding
            RaiseCallEvent(cd)

        Catch ex As Exception
            Log("DSApi.Client_NetworkReachedEvent: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub


    Private Sub Client_OriginatedEvent(ByVal msg As OriginatedEvent)
        Try
            Dim s As New StringBuilder
            s.AppendLine("OriginatedEvent")
            s.AppendLine("   monitorCrossRefID = " & msg.monitorCrossRefID)
            s.AppendLine("   originatedConnection.callID = " & msg.originatedConnection.callID)
            s.AppendLine("   originatedConnection.deviceID = " & msg.originatedConnection.deviceID)
            s.AppendLine("   callingDevice.deviceIdentifier = " & msg.callingDevice.deviceIdentifier)
            s.AppendLine("   calledDevice.deviceIdentifier = " & msg.calledDevice.deviceIdentifier)
            s.AppendLine("   localConnectionInfo = " & msg.localConnectionInfo.ToString)
            s.AppendLine("   privateData.keyNumber = " & msg.privateData.private.keyNumber)
            s.AppendLine("   cause = " & msg.cause.ToString)
            Log(s.ToString)

            ' Unlike the other handlers, this one sets the direction after the lookup, so a call
            ' already known is switched to Outgoing and Dialtone.
            Dim cd As CallDescriptor = Me.FindCall(msg.originatedConnection.callID)
            If cd Is Nothing Then
                cd = New CallDescriptor
                cd.CallID = msg.originatedConnection.callID
                m_calls.Add(cd)
            End If
            cd.CalledID = msg.calledDevice.deviceIdentifier
            cd.CallerID = msg.callingDevice.deviceIdentifier
            cd.Direct = Direction.Outgoing
            cd.State = CallStates.Dialtone
            RaiseCallEvent(cd)

        Catch ex As Exception
            Log("DSApi.Client_OriginatedEvent: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' Playback messages are only logged; no descriptor changes.
    ''' </summary>
    Private Sub Client_PlaybackEvent(ByVal msg As PlayMessageEvent)
        Try
            Dim s As New StringBuilder
            s.AppendLine("Playback")
            s.AppendLine("   monitorCrossRefID = " & msg.monitorCrossRefID)
            s.AppendLine("   connection.callID = " & msg.connection.callID)
            s.AppendLine("   Connection.deviceID = " & msg.connection.deviceID)
            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_PlaybackEvent: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub
    Private Sub Client_PlayResponse(ByVal msg As PlayMessageResponse)
        Try
            Dim s As New StringBuilder
            s.AppendLine("PlayMessageResponse")
            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_PlayResponse: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Logs the deleted message, its folder and the cause as a number; no state changes.
    ''' </summary>
    Private Sub Client_PrivateDataEvent(ByVal msg As PrivateEvent)
        Try
            Dim s As New StringBuilder
            s.AppendLine("PrivateDataEvent")

            s.AppendLine("    Message = " & msg.privateData.DeleteInfo.deletedEvent.message)
            s.AppendLine("    Folder = " & msg.privateData.DeleteInfo.deletedEvent.folderPath)
            s.AppendLine("    Cause = " & CInt(msg.privateData.DeleteInfo.deletedEvent.cause))
            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_PrivateDataEvent: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub

    Private Sub Client_RecordEvent(ByVal msg As RecordEvent)
        Try
            Dim s As New StringBuilder
            s.AppendLine("RecordEvent")
            s.AppendLine("    Message = " & msg.message)
            s.AppendLine("    Folder = " & msg.privateData.Folder.folderPath)
            s.AppendLine("    Track = " & msg.privateData.Folder.recordingTrackNumber)
            Log(s.ToString)
            ' Folder paths are compared case-insensitively, so C:\Rec and c:\rec count as the same
            ' folder and do not trigger a reload.
            If String.Compare(msg.privateData.Folder.folderPath, m_recFolder, True) <> 0 Then
                'User changed folders
                m_recFolder = msg.privateData.Folder.folderPath
                LoadRecordings()
            End If

        Catch ex As Exception
            Log("DSApi.Client_RecordEvent: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub


    Private Sub Client_RecordResponse(ByVal msg As RecordMessageResponse)
        Try
            Dim s As New StringBuilder
            s.AppendLine("RecordMessageResponse")
            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_RecordResponse: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub


    Private Sub Client_ResumeResponse(ByVal msg As ResumeResponse)
        Try
            Dim s As New StringBuilder
            s.AppendLine("ResumeResponse")
            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_ResumeResponse: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub


    Private Sub Client_RetrieveCallResponse(ByVal msg As RetrieveCallResponse)
        Try
            Dim s As New StringBuilder
            s.AppendLine("RetrieveCallResponse")
            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_RetrieveCallResponse: " & ex.Message)
        End Try
    End Sub


    Private Sub Client_RetrievedEvent(ByVal msg As RetrievedEvent)
        Try
            Dim s As New StringBuilder
            s.AppendLine("RetrievedEvent")
            s.AppendLine("   monitorCrossRefID = " & msg.monitorCrossRefID)
            s.AppendLine("   retrievedConnection.callID = " & msg.retrievedConnection.callID)
            s.AppendLine("   retrievedConnection.deviceID = " & msg.retrievedConnection.deviceID)
            s.AppendLine("   retrievingDevice.deviceIdentifier = " & msg.retrievingDevice.deviceIdentifier)
            s.AppendLine("   calledDevice.deviceIdentifier = " & msg.calledDevice.deviceIdentifier)
            s.AppendLine("   localConnectionInfo = " & msg.localConnectionInfo.ToString)
            s.AppendLine("   cause = " & msg.cause.ToString)
            s.AppendLine("   privateData.private.keyNumber = " & msg.privateData.private.keyNumber)
            Log(s.ToString)

            Dim cd As CallDescriptor = Me.FindCall(msg.retrievedConnection.callID)
            If cd Is Nothing Then
                cd = New CallDescriptor
                cd.CallID = msg.retrievedConnection.callID
                cd.Direct = Direction.Outgoing
                m_calls.Add(cd)
            End If
            cd.CalledID = msg.calledDevice.deviceIdentifier
            ' The retrieving device is stored as CallerID, so after a retrieve the caller field
            ' names the device that took the call back.
            cd.CallerID = msg.retrievingDevice.deviceIdentifier
            cd.State = CallStates.Connected
            RaiseCallEvent(cd)

        Catch ex As Exception
            Log("DSApi.Client_RetrievedEvent: " & ex.Message)
        End Try
    End Sub

    Private Sub Client_SendUserInformationResponse(ByVal msg As SendUserInformationResponse)
        Try
            Dim s As New StringBuilder
            s.AppendLine("SendUserInformationResponse: ")
            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_SendUserInformationResponse: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Detaching the handlers here means no further server messages update m_calls or raise events
    ''' until Start attaches a new set.
    ''' </summary>
    Private Sub Client_Shutdown()
        Try
            Me.RemoveHandlers()
            Dim args As New ConnectionStateArgs
            args.m_connected = False
            args.m_monitorId = m_crossRef

            RaiseEvent OnConnectionStateChanged(args)

        Catch ex As Exception
            Log("DSApi.Client_Shutdown: " & ex.Message)
        End Try
    End Sub


    Private Sub Client_SingleStepTransferCallResponse(ByVal msg As SingleStepTransferCallResponse)
        Try
            Dim s As New StringBuilder
            s.AppendLine("SingleStepTransferCallResponse")
            s.AppendLine("   transferredCall.callID = " & msg.transferredCall.callID)
            s.AppendLine("   transferredCall.deviceID = " & msg.transferredCall.deviceID)
            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_SingleStepTransferCallResponse: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only logged; suspending a recording does not change call state or the recordings list.
    ''' </summary>
    Private Sub Client_SuspendRecordingEvent(ByVal msg As SuspendRecordEvent)
        Try
            Dim s As New StringBuilder
            s.AppendLine("SuspendRecordingEvent")
            s.AppendLine("    cause = " & CInt(msg.cause))
            s.AppendLine("    Folder = " & msg.privateData.Folder.folderPath)
            s.AppendLine("    Track = " & msg.privateData.Folder.recordingTrackNumber)
            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_SuspendRecordingEvent: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub


    Private Sub Client_SuspendResponse(ByVal msg As SuspendResponse)
        Try
            Dim s As New StringBuilder
            s.AppendLine("SuspendResponse")
            Log(s.ToString)

        Catch ex As Exception
            Log("DSApi.Client_SuspendResponse: " & ex.Message)
            Log(ex.StackTrace)
        End Try
    End Sub


    Private Sub Client_TransferredEvent(ByVal msg As TransferredEvent)
        Try
            Dim s As New StringBuilder
            s.AppendLine("TransferredEvent")
            s.AppendLine("   monitorCrossRefID = " & msg.monitorCrossRefID)
            s.AppendLine("   primaryOldCall.callID = " & msg.primaryOldCall.callID)
            s.AppendLine("   primaryOldCall.deviceID = " & msg.primaryOldCall.deviceID)
            s.AppendLine("   transferringDevice.deviceIdentifier = " & msg.transferringDevice.deviceIdentifier)
            s.AppendLine("   transferredToDevice.deviceIdentifier = " & msg.transferredToDevice.deviceIdentifier)
            For Each ci As ConnectionListItem In msg.transferredConnections
                s.AppendLine("   transferredConnections.connectionListItem.newConnection.callID = " & ci.newConnection.callID)
                s.AppendLine("   transferredConnections.connectionListItem.newConnection.deviceID = " & ci.newConnection.deviceID)
                s.AppendLine("   transferredConnections.connectionListItem.oldConnection.callID = " & ci.oldConnection.callID)
                s.AppendLine("   transferredConnections.connectionListItem.oldConnection.deviceID = " & ci.oldConnection.deviceID)
                s.AppendLine("   transferredConnections.connectionListItem.newConnection.endpoint.deviceID = " & ci.endpoint.deviceID)
                If msg.transferredConnections.Count > 1 Then s.AppendLine("")
            Next
            s.AppendLine("   cause = " & msg.cause.ToString)
            s.AppendLine("   privateData.private.keyNumber = " & msg.privateData.private.keyNumber)
            Log(s.ToString)

            Dim cd As CallDescriptor = Me.FindCall(msg.primaryOldCall.callID)
            If cd Is Nothing Then
                cd = New CallDescriptor
                cd.CallID = msg.primaryOldCall.callID
                cd.Direct = Direction.Outgoing
                m_calls.Add(cd)
            End If
            ' The primary old call is set Idle but remains in m_calls; the transferred connections
            ' are only logged.
            cd.State = CallStates.Idle
            RaiseCallEvent(cd)

        Catch ex As Exception
            Log("DSApi.Client_TransferredEvent: " & ex.Message)
        End Try
    End Sub


#End Region

#Region " Helpers "

    ''' <summary>
    ''' Subscribes each Client_* handler to its client event and turns on verbose client logging.
    ''' Start calls this once per new client, after the connection check.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler m_client.AnswerCallResponse, AddressOf Client_AnswerCallResponse
            AddHandler m_client.CallClearedEvent, AddressOf Client_CallClearedEvent
            AddHandler m_client.ClearConnectionResponse, AddressOf Client_ClearConnectionResponse
            AddHandler m_client.ConferencedEvent, AddressOf Client_ConferencedEvent
            AddHandler m_client.ConnectionClearedEvent, AddressOf Client_ConnectionClearedEvent
            AddHandler m_client.CSTAErrorCode, AddressOf Client_CSTAErrorCode
            AddHandler m_client.DeliveredEvent, AddressOf Client_DeliveredEvent
            AddHandler m_client.DisconnectedEvent, AddressOf Client_Disconnected
            AddHandler m_client.ErrorEvent, AddressOf Client_Error
            AddHandler m_client.EstablishedEvent, AddressOf Client_EstablishedEvent
            AddHandler m_client.FailedEvent, AddressOf Client_FailedEvent
            AddHandler m_client.HeldEvent, AddressOf Client_HeldEvent
            AddHandler m_client.HoldCallResponse, AddressOf Client_HoldCallResponse
            AddHandler m_client.LogEvent, AddressOf Client_Log
            AddHandler m_client.MakeCallResponse, AddressOf Client_MakeCallResponse
            AddHandler m_client.MonitorStartResponse, AddressOf Client_MonitorStartResponse
            AddHandler m_client.MonitorStatus, AddressOf Client_MonitorStatus
            AddHandler m_client.NetworkReachedEvent, AddressOf Client_NetworkReachedEvent
            AddHandler m_client.OriginatedEvent, AddressOf Client_OriginatedEvent
            AddHandler m_client.RetrieveCallResponse, AddressOf Client_RetrieveCallResponse
            AddHandler m_client.RetrievedEvent, AddressOf Client_RetrievedEvent
            AddHandler m_client.ShutdownEvent, AddressOf Client_Shutdown
            AddHandler m_client.SingleStepTransferCallResponse, AddressOf Client_SingleStepTransferCallResponse
            AddHandler m_client.TransferredEvent, AddressOf Client_TransferredEvent

            AddHandler m_client.AssociateDataResponse, AddressOf Client_AssociateDataResponse
            AddHandler m_client.SendUserInformationResponse, AddressOf Client_SendUserInformationResponse
            AddHandler m_client.CallInformationEvent, AddressOf Client_CallInformationEvent
            AddHandler m_client.DeleteResponse, AddressOf Client_DeleteResponse
            AddHandler m_client.PlaybackEvent, AddressOf Client_PlaybackEvent
            AddHandler m_client.PlayResponse, AddressOf Client_PlayResponse

            AddHandler m_client.PrivateDataEvent, AddressOf Client_PrivateDataEvent
            AddHandler m_client.RecordingEvent, AddressOf Client_RecordEvent
            AddHandler m_client.RecordResponse, AddressOf Client_RecordResponse
            AddHandler m_client.ResumeResponse, AddressOf Client_ResumeResponse
            AddHandler m_client.SuspendRecordingEvent, AddressOf Client_SuspendRecordingEvent
            AddHandler m_client.SuspendRecordingResponse, AddressOf Client_SuspendResponse

            m_client.LogVerbose = True
        Catch ex As Exception
            ' A failure part-way leaves the earlier handlers attached and the later ones not; the
            ' error is only logged.
            Log("DSApi.AddHandlers: " & ex.Message)
        End Try
    End Sub
    Private Function GetIniString(ByVal iniFile As String, ByVal section As String, ByVal key As String, ByVal defValue As String) As String
        Dim retVal As String = defValue
        ' The buffer holds 257 bytes while nSize passes 256, leaving one spare byte.
        Dim raw As Byte() = New Byte(256) {}    'We must be at least 257 characters
        ' The return value is the count of characters copied, without the terminating null. For
        ' example, Port=20900 gives 5 and the text "20900".
        Dim rawCount As Integer = GetPrivateProfileString(section, key, defValue, raw, 256, iniFile)
        ' A zero count, as for a key present with an empty value, returns defValue.
        If rawCount > 0 Then
            ' Encoding.Default is the system ANSI code page, matching the ANSI marshaling of the
            ' Declare.
            Dim s As String = System.Text.Encoding.Default.GetString(raw, 0, rawCount)
            retVal = s.TrimEnd(New Char() {ControlChars.NullChar})
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Prefers PluginLog.txt in the logfiles folder, but only if that folder already exists and a
    ''' first line can be appended. Otherwise it falls back to a CrmPlugin folder in the roaming
    ''' application-data folder.
    ''' </summary>
    Private Sub InitLog()
        If Not String.IsNullOrEmpty(m_logPath) Then
            If IO.Directory.Exists(m_logPath) Then
                m_logPath = System.IO.Path.Combine(m_logPath, "PluginLog.txt")
                Try
                    IO.File.AppendAllText(m_logPath, String.Format("{0} {1} CrmPlugin.DSApi created {2}", Date.Now.ToLongTimeString, Date.Now.ToShortDateString, Environment.NewLine))
                Catch ex As Exception
                    ' Clearing the path sends control to the fallback below.
                    m_logPath = String.Empty
                End Try
            Else
                m_logPath = String.Empty
            End If
        End If

        If String.IsNullOrEmpty(m_logPath) Then 'create new log in User AppData
            Dim logDir As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "CrmPlugin")
            If Not System.IO.Directory.Exists(logDir) Then
                Try
                    ' A failed CreateDirectory is ignored; Log then fails on each write and
                    ' swallows the error, so logging stops.
                    System.IO.Directory.CreateDirectory(logDir)
                Catch ex As Exception
                End Try
            End If

            logDir = System.IO.Path.Combine(logDir, "PluginLog.txt")
            m_logPath = logDir
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds m_recordings from scratch. It is cleared first, so a missing folder or a listing
    ''' error leaves it empty.
    ''' </summary>
    Private Sub LoadRecordings()
        Dim di As New System.IO.DirectoryInfo(m_recFolder)
        m_recordings.Clear()
        If di.Exists Then
            Try
                Dim files() As IO.FileInfo = di.GetFiles("*.wav")
                For i As Integer = 0 To files.Length - 1
                    m_recordings.Add(files(i).Name)
                Next
            Catch ex As Exception
                Log("LoadRecordings Error: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Each line is prefixed with the long time string. Once the file passes 16 * 1024 * 1024 =
    ''' 16,777,216 bytes it is deleted before the append, so the log restarts rather than rotating.
    ''' </summary>
    Private Sub Log(ByVal s As String)
        Try
            If System.IO.File.Exists(m_logPath) AndAlso _
                (New System.IO.FileInfo(m_logPath)).Length > (16 * 1024 * 1024) Then
                System.IO.File.Delete(m_logPath)
            End If
            System.IO.File.AppendAllText(m_logPath, String.Format("{0} {1} {2}", Date.Now.ToLongTimeString, s, Environment.NewLine))

            ' OnLogEvent is raised only after a successful write. An exception from the write or
            ' from a subscriber is swallowed, so logging never throws into the handlers that call
            ' it.
            RaiseEvent OnLogEvent(s)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Copies the descriptor into a new CallEventArgs. m_state keeps the enum while m_status holds
    ''' its name, m_trunk holds the number as text (0 becomes "0"), and m_outbound is True only for
    ''' Outgoing.
    ''' </summary>
    Private Sub RaiseCallEvent(ByVal cd As CallDescriptor)
        Try
            Dim args As New CallEventArgs
            args.m_handle = cd.CallID
            args.m_clid = cd.CallerID
            args.m_calledId = cd.CalledID
            args.m_outbound = (cd.Direct = Direction.Outgoing)
            args.m_state = cd.State
            args.m_trunk = cd.Trunk.ToString
            args.m_status = cd.State.ToString
            args.m_time = cd.ChangeTime.ToString

            ' Subscriber exceptions land in the catch and are logged, so a failing COM client does
            ' not abort the handler that called this.
            RaiseEvent OnCallEvent(args)
        Catch ex As Exception
            Log("DSApi.RaiseCallEvent Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Called from Shutdown and from Client_Shutdown; errors while detaching are only logged.
    ''' </summary>
    Private Sub RemoveHandlers()
        Try
            RemoveHandler m_client.DeliveredEvent, AddressOf Client_DeliveredEvent
            RemoveHandler m_client.DisconnectedEvent, AddressOf Client_Disconnected
            RemoveHandler m_client.ErrorEvent, AddressOf Client_Error
            RemoveHandler m_client.EstablishedEvent, AddressOf Client_EstablishedEvent
            RemoveHandler m_client.MakeCallResponse, AddressOf Client_MakeCallResponse
            RemoveHandler m_client.LogEvent, AddressOf Client_Log
            RemoveHandler m_client.MonitorStartResponse, AddressOf Client_MonitorStartResponse
            RemoveHandler m_client.MonitorStatus, AddressOf Client_MonitorStatus
            RemoveHandler m_client.NetworkReachedEvent, AddressOf Client_NetworkReachedEvent
            RemoveHandler m_client.OriginatedEvent, AddressOf Client_OriginatedEvent
            RemoveHandler m_client.ShutdownEvent, AddressOf Client_Shutdown

            RemoveHandler m_client.AssociateDataResponse, AddressOf Client_AssociateDataResponse
            RemoveHandler m_client.SendUserInformationResponse, AddressOf Client_SendUserInformationResponse
            RemoveHandler m_client.CallInformationEvent, AddressOf Client_CallInformationEvent
            RemoveHandler m_client.DeleteResponse, AddressOf Client_DeleteResponse
            RemoveHandler m_client.PlaybackEvent, AddressOf Client_PlaybackEvent
            RemoveHandler m_client.PlayResponse, AddressOf Client_PlayResponse

            RemoveHandler m_client.PrivateDataEvent, AddressOf Client_PrivateDataEvent
            RemoveHandler m_client.RecordingEvent, AddressOf Client_RecordEvent
            RemoveHandler m_client.RecordResponse, AddressOf Client_RecordResponse
            RemoveHandler m_client.ResumeResponse, AddressOf Client_ResumeResponse
            RemoveHandler m_client.SuspendRecordingEvent, AddressOf Client_SuspendRecordingEvent
            RemoveHandler m_client.SuspendRecordingResponse, AddressOf Client_SuspendResponse

        Catch ex As Exception
            Log("DsApi.RemoveHandlers: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Performs a linear search comparing IDs case-insensitively, so "abc1" matches "ABC1". It
    ''' returns the first match or Nothing and never creates an entry.
    ''' </summary>
    Private Function FindCall(ByVal id As String) As CallDescriptor
        Dim cd As CallDescriptor = Nothing
        For i As Integer = 0 To m_calls.Count - 1
            If String.Compare(id, m_calls(i).CallID, True) = 0 Then
                cd = m_calls(i)
                Exit For
            End If
        Next
        Return cd
    End Function

#End Region

End Class
