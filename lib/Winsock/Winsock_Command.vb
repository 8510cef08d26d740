''' <summary>
''' The commands that stand before EndOfCommand in a message between the client and the user
''' control server.
''' </summary>
Public Enum Winsock_Command
    SendLoginDetails = 1
    SendLoginDetailsSuppressMaxUserAlert = 2
    SendLoginSuccessful = 3
    SuccessfulFastLogin = 4
    SendInvalidLogin = 5
    ExistingSessionFound = 6
    MultiUsersNotPermitted = 7
    UnknownDBCode = 8
    SendMaxNoUsers = 9
    ForceLogoff = 10
    ForcedLogoffConfirm = 11
    SendLicenseKey = 12
    GetLicensesInUse = 13
End Enum
