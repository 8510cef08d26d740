Imports LANTAVIA.Enums

''' <summary>
''' Process-wide test mode: until SYS_PREFERENCES LIVE_MODE says otherwise
''' (Mod_GlobalVariables.SetTestingModeInfo), e-mails and SMS go to the test receivers below.
''' </summary>
Public Class clsTestingMode

    Public Class EmailAddresses
        Public Property Sender As String = ""
        Public Property Receiver As String = ""
    End Class

    Public Class ServerInfoSettings
        Public Property ServerInfoFontColour As Color = Color.Green
    End Class

    Public Shared Property TestingMode As Boolean = True
    Public Shared Property Email As New EmailAddresses
    Public Shared Property SMSReceiver As String = ""
    Public Shared Property ServerInfo As New ServerInfoSettings

End Class
