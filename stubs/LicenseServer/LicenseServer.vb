' STAND-IN for the licence issuer's remote licence server, which cannot be reached from here.
' It always refuses: no licence key is accepted and no user count is granted. Nothing in this
' project makes a key valid; License_Security.License_Validation asks this class and passes the
' refusal on.

''' <summary>
''' The licence server as License_Validation sees it: one question, whether a licence key holds
''' for this installation, answered with the number of users it grants.
''' </summary>
Public Class Server

    Public Const RefusalMessage As String = "Licence refused: the licence server is a stand-in that refuses every key."

    ''' <summary>
    ''' Always False, with no users granted and the refusal in sMessage.
    ''' </summary>
    Public Shared Function ValidateLicense(ByVal sValidationKey As String, ByVal sActivationKey As String, ByVal sLicenseKey As String,
                                           ByVal sServerName As String, ByRef lNoOfUsers As Long, ByRef sMessage As String) As Boolean
        lNoOfUsers = 0
        sMessage = RefusalMessage
        Return False
    End Function

End Class
