''' <summary>
''' States of a Winsock end point: wskStarting while Listen binds, wskListening while accepting,
''' wskConnected while an accepted connection is open, wskError after a reported socket error.
''' </summary>
Public Enum WinsockStates
    wskClosed = 0
    wskStarting = 1
    wskListening = 2
    wskConnected = 3
    wskError = 4
End Enum
