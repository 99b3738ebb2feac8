' Holds one call's identifiers, state, direction, trunk number and creation and change times as
' public mutable fields.
Option Strict Off
Option Explicit On
Friend Class CallDescriptor
    Friend CallerID As String
    Friend CalledID As String
    Friend CallID As String
    Friend State As CallStates
    Friend Direct As Direction
    Friend Trunk As Integer
    Friend CreateTime As Date
    Friend ChangeTime As Date

    Friend Sub New()
        ' Each timestamp reads the clock separately, so ChangeTime can be slightly later than
        ' CreateTime.
        CreateTime = Date.Now
        ChangeTime = Date.Now
        Trunk = 0
        Direct = Direction.Outgoing
        CallID = String.Empty
        CalledID = String.Empty
        CallerID = String.Empty
        State = CallStates.Unknown
    End Sub
End Class
