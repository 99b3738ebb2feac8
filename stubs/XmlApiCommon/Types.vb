' Stand-in for the call server's message library XmlApiCommon: the nested types and enums that
' CrmPlugin reads and writes, with only the members it uses.
Public Enum ERRORS
    CLIENT_SOCKET_ERROR
    SERVER_SOCKET_ERROR
    OTHER
End Enum

Public Enum MONITOR_STATUS
    ONHOOK
    CONNECTED
End Enum

Public Enum PARTICIPATION_TYPE
    active
End Enum

Public Enum AUTO_ORIGINATE
    doNotPrompt
End Enum

Public Enum CAUSE
    normal
    newCall
    recall
    transfer
    singleStepTransfer
    consultation
    voiceMail
End Enum

Public Enum LAST_REDIRECTION_DEVICE
    notKnown
    numberDialed
End Enum

Public Enum ADDRESS_TYPE
    unknown
End Enum

Public Enum PARSE_STATES
    WAIT_FOR_START_OF_VERSION
    WAIT_FOR_START_OF_CLASS
    WAIT_FOR_END_OF_CLASS_NAME
    WAIT_FOR_END_OF_CLASS
End Enum

Public Class ConnectionID
    Public callID As String
    Public deviceID As String
End Class

Public Class Device
    Public deviceIdentifier As String
End Class

Public Class MonitorObject
    Public deviceObject As String
End Class

Public Class RedirectionDevice
    Public ItemElementType As LAST_REDIRECTION_DEVICE
    Public Item As String
End Class

Public Class ConnectionListItem
    Public newConnection As New ConnectionID
    Public oldConnection As New ConnectionID
    Public endpoint As New ConnectionID
End Class

Public Class PrivateInfo
    Public keyNumber As String
End Class

Public Class PrivateData
    Public [private] As New PrivateInfo
End Class

Public Class AddressInfo
    Public addressType As ADDRESS_TYPE
    Public address As String
End Class

Public Class DeviceInfo
    Public deviceID As String
    Public deviceKind As String
    Public addressInfo As New AddressInfo
End Class

Public Class DeviceInfoListItem
    Public deviceID As String
    Public deviceKind As String
End Class

Public Class UserPrivate
    Public callingDeviceInfo As List(Of DeviceInfoListItem)
    Public deviceInfoEx As DeviceInfo
End Class

Public Class UserPrivateData
    Public UserPrivate As New UserPrivate
End Class

Public Class UserData
    Public Item As String
End Class

Public Class MsgPrivate
    Public folderPath As String
    Public recordingTrackNumber As String
    Public deleteTarget As String
End Class

Public Class MsgPrivateData
    Public Folder As New MsgPrivate
End Class

Public Class DestInfo
    Public destinationAddressInfo As New AddressInfo
End Class

Public Class SendUserPrivateData
    Public DestInfo As New DestInfo
End Class

Public Class DeletedEvent
    Public message As String
    Public folderPath As String
    Public cause As CAUSE
End Class

Public Class DeleteInfo
    Public deletedEvent As New DeletedEvent
End Class

Public Class PrivateEventData
    Public DeleteInfo As New DeleteInfo
End Class
