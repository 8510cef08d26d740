''' <summary>
''' Types shared by the handler and the libraries built on it.
''' </summary>
Public Module Mod_Types

    ''' <summary>
    ''' The table a multilingual processor takes its form translations from; frmNone means no
    ''' form translations are loaded (a program without forms, such as the server).
    ''' </summary>
    Public Enum LanguageTableType
        frmNone = 0
    End Enum

End Module
