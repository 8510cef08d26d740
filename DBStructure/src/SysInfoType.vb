''' <summary>
''' The system values held in Mod_GlobalVariables.sysInfo (language and server settings of the
''' running program), read by the classes of this library and by the screens.
''' Mod_GlobalVariables.SetLanguageObject fills the languages and language IDs.
''' </summary>
Public Structure SysInfoType
    Public CurrentLanguageID As Long
    Public DefaultLanguageID As Long
    Public MultiLingualDisplayOnly As Boolean
    Public ServerIP As String
    Public ServerPortNo As Integer
    Public DatabaseCode As String
    ''' <summary>
    ''' 1-based, as clsLanguage.LoadSystemlanguages fills it; element 0 stays empty.
    ''' </summary>
    Public Languages() As clsLanguage.TB_Language
End Structure
