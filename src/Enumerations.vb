' Possible states of a caller
Public Enum CallStates
    ''' <summary>
    ''' Value 0, so an unset CallStates reads as Busy.
    ''' </summary>
    Busy
    Dialtone
    Proceeding
    Ringback
    Offering
    Conferenced
    Connected
    OnHold
    Disconnected
    Idle
    Unknown
End Enum

' Context where a caller invokes Crmplugin Incoming / Outgoing
Public Enum Direction
    ''' <summary>
    ''' Value 0, so an unset Direction reads as Incoming.
    ''' </summary>
    Incoming
    Outgoing
End Enum
