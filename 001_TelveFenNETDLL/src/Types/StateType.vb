' Controller connection states, ordered Disconnected to Connected; Unknown is -1.
Namespace Types
Public Enum StateType As Integer
    Unknown = -1
    Disconnected = 0
    Disconnecting = 1
    Connecting = 2
    Connected = 3
End Enum
End Namespace
