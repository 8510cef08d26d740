''' <summary>
''' Formats values and translates forms for the handler's current language.
''' </summary>
Public Interface IProcessor
    Function FormatNumber(ByVal oValue As Object, ByVal sFormatName As String) As String
    Function FormatDate(ByVal oValue As Object, Optional ByVal sFormatName As String = "Date_Short") As String
    Sub ChangeLanguage(ByVal frmForm As Object)
End Interface
