Imports System.Globalization

''' <summary>
''' The language a handler works in: the current and the default language (rows of the
''' [Language] table), the culture of the current language and its formats, keyed by format type
''' name (for example "Currency" or "Date_Short") with the format string as value.
''' </summary>
Public Interface ILanguage
    Property CurrentLanguageID As Long
    Property DefaultLanguageID As Long
End Interface

Public Class clsLanguage
    Implements ILanguage

    Public Property CurrentLanguageID As Long = 1 Implements ILanguage.CurrentLanguageID
    Public Property DefaultLanguageID As Long = 1 Implements ILanguage.DefaultLanguageID
    Public Property CurrentCulture As CultureInfo = CultureInfo.CurrentCulture
    Public Property Formats As Hashtable

End Class
