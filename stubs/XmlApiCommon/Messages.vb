' Stand-in for the call server's message library XmlApiCommon: the requests CrmPlugin sends and
' the responses and events it receives. Each serializes under a root element named as the class,
' except PlayMessageEvent, which travels as PlayEvent.
Imports System.Xml.Serialization

' Requests

Public Class AnswerCall
    Public callToBeAnswered As New ConnectionID
End Class

Public Class AssociateData
    Public existingCall As New ConnectionID
    Public deviceInfo As String
End Class

Public Class ClearConnection
    Public connectionToBeCleared As New ConnectionID
End Class

Public Class DeflectCall
    Public callToBeDiverted As New ConnectionID
    Public newDestination As String
End Class

Public Class DeleteMessage
    Public messageToBeDeleted As String
    Public privateData As MsgPrivateData
End Class

Public Class DialDigits
    Public callID As String
    Public digits As String
End Class

Public Class HoldCall
    Public callToBeHeld As New ConnectionID
End Class

Public Class MakeCall
    Public callingDevice As String
    Public calledDirectoryNumber As String
    Public autoOriginate As AUTO_ORIGINATE
End Class

Public Class MonitorStart
    Public monitorObject As New MonitorObject
End Class

Public Class MonitorStop
    Public monitorCrossRefID As String
End Class

Public Class PlayMessage
    Public messageToBePlayed As String
    Public privateData As New MsgPrivateData
End Class

Public Class RecordMessage
    Public callToBeRecorded As New ConnectionID
End Class

Public Class ResumeRecording
    Public connection As New ConnectionID
    Public privateData As New MsgPrivateData
End Class

Public Class RetrieveCall
    Public callToBeRetrieved As New ConnectionID
End Class

Public Class SendUserInformation
    Public existingCall As New ConnectionID
    Public userData As New UserData
    Public privateData As SendUserPrivateData
End Class

Public Class SingleStepConferenceCall
    Public activeCall As New ConnectionID
    Public deviceToJoin As String
    Public participationType As PARTICIPATION_TYPE
End Class

Public Class SingleStepTransferCall
    Public activeCall As New ConnectionID
    Public transferredTo As String
    Public reason As CAUSE
End Class

Public Class SuspendRecording
    Public connection As New ConnectionID
    Public privateData As New MsgPrivateData
End Class

' Responses

Public Class AnswerCallResponse
End Class

Public Class AssociateDataResponse
End Class

Public Class ClearConnectionResponse
End Class

Public Class DeleteMessageResponse
End Class

Public Class HoldCallResponse
End Class

Public Class MakeCallResponse
    Public callingDevice As New ConnectionID
End Class

Public Class MonitorStartResponse
    Public monitorCrossRefID As String
End Class

Public Class PlayMessageResponse
End Class

Public Class RecordMessageResponse
End Class

Public Class ResumeResponse
End Class

Public Class RetrieveCallResponse
End Class

Public Class SendUserInformationResponse
End Class

Public Class SingleStepTransferCallResponse
    Public transferredCall As New ConnectionID
End Class

Public Class SuspendResponse
End Class

Public Class CSTAErrorCode
    Public operation As String
    Public privateErrorCode As String
End Class

' Events

Public Class MonitorStatus
    Public monitorObject As New MonitorObject
End Class

''' <summary>The members that every call event carries.</summary>
Public Class CallEvent
    ''' <summary>
    ''' XmlSerializer writes these base members before a derived event's own, so cause comes before
    ''' the connection and devices, whereas ECMA-323 orders monitorCrossRefID first and cause after
    ''' the devices.
    ''' </summary>
    Public monitorCrossRefID As String
    Public cause As CAUSE
    Public privateData As New PrivateData
End Class

Public Class CallClearedEvent
    Inherits CallEvent
    Public clearedCall As New ConnectionID
End Class

Public Class ConnectionClearedEvent
    Inherits CallEvent
    Public droppedConnection As New ConnectionID
End Class

Public Class ConferencedEvent
    Inherits CallEvent
    Public primaryOldCall As New ConnectionID
    Public conferencingDevice As New Device
    Public addedParty As New Device
    Public conferenceConnections As New List(Of ConnectionListItem)
End Class

Public Class DeliveredEvent
    Inherits CallEvent
    Public connection As New ConnectionID
    Public alertingDevice As New Device
    Public callingDevice As New Device
    Public calledDevice As New Device
    Public lastRedirectionDevice As New RedirectionDevice
    Public localConnectionInfo As String = String.Empty
    Public associatedCallingDevice As New Device
    Public associatedCalledDevice As New Device
    Public networkCallingDevice As New Device
    Public networkCalledDevice As New Device
End Class

Public Class EstablishedEvent
    Inherits CallEvent
    Public establishedConnection As New ConnectionID
    Public answeringDevice As New Device
    Public callingDevice As New Device
    Public calledDevice As New Device
    Public lastRedirectionDevice As New RedirectionDevice
    Public localConnectionInfo As String = String.Empty
    Public associatedCallingDevice As New Device
End Class

Public Class FailedEvent
    Inherits CallEvent
    Public failedConnection As New ConnectionID
    Public failingDevice As New Device
    Public callingDevice As New Device
    Public calledDevice As New Device
    Public lastRedirectionDevice As New RedirectionDevice
    Public localConnectionInfo As String = String.Empty
    Public networkCallingDevice As New Device
    Public networkCalledDevice As New Device
    Public associatedCallingDevice As New Device
End Class

Public Class HeldEvent
    Inherits CallEvent
    Public heldConnection As New ConnectionID
End Class

Public Class NetworkReachedEvent
    Inherits CallEvent
    Public outboundConnection As New ConnectionID
    Public networkInterfaceUsed As New Device
    Public callingDevice As New Device
    Public calledDevice As New Device
    Public lastRedirectionDevice As New RedirectionDevice
End Class

Public Class OriginatedEvent
    Inherits CallEvent
    Public originatedConnection As New ConnectionID
    Public callingDevice As New Device
    Public calledDevice As New Device
    Public localConnectionInfo As String = String.Empty
End Class

Public Class RetrievedEvent
    Inherits CallEvent
    Public retrievedConnection As New ConnectionID
    Public retrievingDevice As New Device
    Public calledDevice As New Device
    Public localConnectionInfo As String = String.Empty
End Class

Public Class TransferredEvent
    Inherits CallEvent
    Public primaryOldCall As New ConnectionID
    Public transferringDevice As New Device
    Public transferredToDevice As New Device
    Public transferredConnections As New List(Of ConnectionListItem)
End Class

Public Class CallInformationEvent
    Public monitorCrossRefID As String
    Public device As New Device
    Public userData As UserData
    Public callingDevice As List(Of Device)
    Public privateData As UserPrivateData
End Class

<XmlRoot("PlayEvent")>
Public Class PlayMessageEvent
    Public monitorCrossRefID As String
    Public connection As New ConnectionID
End Class

Public Class PrivateEvent
    Public privateData As New PrivateEventData
End Class

Public Class RecordEvent
    Public message As String
    Public privateData As New MsgPrivateData
End Class

Public Class SuspendRecordEvent
    Public cause As CAUSE
    Public privateData As New MsgPrivateData
End Class
