''' <summary>
''' Message direction; NotSetYet is 0, so uninitialised fields default to it.
''' </summary>
Public Enum enumAcquireMessageType
    NotSetYet = 0
    Sent
    Received
End Enum
