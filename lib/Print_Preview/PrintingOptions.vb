''' <summary>How a printed document is also sent or saved: e-mail details and export settings.</summary>
Public Class PrintingOptions
    Public Property Email As New EmailOptions
    Public Property EmailSend As New EmailSendOptions
    Public Property ExportOptions As New ExportSettings

    Public Class EmailOptions
        Public Property Receiver As String = ""
        Public Property CC As String = ""
        Public Property BCC As String = ""
        Public Property Subject As String = ""
        Public Property Body As String = ""
        Public Property IsHtmlMail As Boolean
        Public Property ShowSaveAsDialogBeforeMailing As Boolean
    End Class

    Public Class EmailSendOptions
        Public Property IsCloudEmail As Boolean
        Public Property EmailTemplateName As String = ""
        Public Property DocumentName As String = ""
        Public Property ReplyTo As String = ""
        ''' <summary>The mail server that sends the document, and the sender's details on it.</summary>
        Public Property SMTPServer As String = ""
        Public Property Port As Integer
        Public Property EnableSSL As Boolean
        Public Property Credentials As System.Net.NetworkCredential
        Public Property From As String = ""
        ''' <summary>The e-mail address of the user who sends the document.</summary>
        Public Property UserEmail As String = ""
        ''' <summary>In testing mode every mail goes to this address instead of its receivers ("" otherwise).</summary>
        Public Property TestOnlyEmail As String = ""
    End Class

    Public Class ExportSettings
        Public Property Filename As String = ""
        Public Property FilePath As String = ""
        Public Property ShowSaveAsDialogBeforeExport As Boolean
    End Class

End Class

''' <summary>The page margins (millimetres) every printout uses, and whether the preview hides its e-mail button.</summary>
Public Class PrintingMargin
    Public Shared Property Top As Double
    Public Shared Property Bottom As Double
    Public Shared Property Left As Double
    Public Shared Property Right As Double
    Public Shared Property HideEmailAsButton As Boolean
End Class

''' <summary>The file kinds a printout can be written to.</summary>
Public Enum EnumExportType
    PDF = 0
    PNG = 1
End Enum
