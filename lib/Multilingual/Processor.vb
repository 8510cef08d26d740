Imports System.Globalization
Imports CentralHandlerLibrary

''' <summary>
''' The multilingual processor of a program. Numbers and dates are formatted with the format
''' strings of the handler's language (Language.Formats, keyed by format type name such as
''' "Currency" or "Date_Short") in its culture; a name that is not a known format type is used as
''' the format string itself. Forms are translated from the messages table when the processor
''' reads its texts from the database.
''' </summary>
Public Class Processor
    Implements IProcessor

    Public Enum DataSourceType
        DataBase = 1
    End Enum

    Private ReadOnly _chlHandler As IHandler
    Private ReadOnly _bTranslateForms As Boolean

    Public Sub New()
    End Sub

    Public Sub New(ByVal eDataSource As DataSourceType, ByVal chlHandler As IHandler)
        _chlHandler = chlHandler
        _bTranslateForms = (eDataSource = DataSourceType.DataBase)
    End Sub

    Public Sub New(ByVal eLanguageTable As Mod_Types.LanguageTableType, ByVal chlHandler As IHandler)
        _chlHandler = chlHandler
        _bTranslateForms = (eLanguageTable <> Mod_Types.LanguageTableType.frmNone)
    End Sub

    Private ReadOnly Property Culture As CultureInfo
        Get
            If _chlHandler IsNot Nothing AndAlso _chlHandler.Language IsNot Nothing AndAlso _chlHandler.Language.CurrentCulture IsNot Nothing Then
                Return _chlHandler.Language.CurrentCulture
            End If
            Return CultureInfo.CurrentCulture
        End Get
    End Property

    ''' <summary>
    ''' The format string of format type sFormatName (matched without regard to case), or the name
    ''' itself when the language has no such format.
    ''' </summary>
    Private Function GetFormatString(ByVal sFormatName As String) As String
        If _chlHandler IsNot Nothing AndAlso _chlHandler.Language IsNot Nothing AndAlso _chlHandler.Language.Formats IsNot Nothing Then
            Dim hstFormats As Hashtable = _chlHandler.Language.Formats
            If hstFormats.ContainsKey(sFormatName) Then Return CStr(hstFormats(sFormatName))
            For Each oKey As Object In hstFormats.Keys
                If String.Equals(CStr(oKey), sFormatName, StringComparison.OrdinalIgnoreCase) Then Return CStr(hstFormats(oKey))
            Next
        End If
        Return sFormatName
    End Function

    Public Function FormatNumber(ByVal oValue As Object, ByVal sFormatName As String) As String Implements IProcessor.FormatNumber
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
        If TypeOf oValue Is String Then
            If Not IsNumeric(oValue) Then Return CStr(oValue)
            oValue = CDec(oValue)
        End If
        Return FormatValue(oValue, GetFormatString(sFormatName))
    End Function

    Public Function FormatDate(ByVal oValue As Object, Optional ByVal sFormatName As String = "Date_Short") As String Implements IProcessor.FormatDate
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
        If TypeOf oValue Is String Then
            If Not IsDate(oValue) Then Return CStr(oValue)
            oValue = CDate(oValue)
        End If
        Return FormatValue(oValue, GetFormatString(sFormatName))
    End Function

    Private Function FormatValue(ByVal oValue As Object, ByVal sFormat As String) As String
        Dim fmtValue As IFormattable = TryCast(oValue, IFormattable)
        If fmtValue Is Nothing Then Return oValue.ToString
        Try
            Return fmtValue.ToString(sFormat, Culture)
        Catch ex As FormatException
            Return fmtValue.ToString(Nothing, Culture)
        End Try
    End Function

    ''' <summary>
    ''' Sets the form's caption and each control's text to the message named "form" or
    ''' "form.control" in the current language, where the messages table has one.
    ''' </summary>
    Public Sub ChangeLanguage(ByVal frmForm As Object) Implements IProcessor.ChangeLanguage
        Dim frmTarget As Form = TryCast(frmForm, Form)
        If frmTarget Is Nothing OrElse Not _bTranslateForms OrElse _chlHandler Is Nothing OrElse _chlHandler.DatabaseObject Is Nothing Then Exit Sub
        TranslateText(frmTarget, frmTarget.Name)
        TranslateControls(frmTarget.Controls, frmTarget.Name)
    End Sub

    Private Sub TranslateControls(ByVal ctlControls As Control.ControlCollection, ByVal sFormName As String)
        For Each ctlControl As Control In ctlControls
            If ctlControl.Name <> "" Then TranslateText(ctlControl, sFormName & "." & ctlControl.Name)
            TranslateControls(ctlControl.Controls, sFormName)
        Next
    End Sub

    Private Sub TranslateText(ByVal ctlControl As Control, ByVal sMessageID As String)
        Dim sText As String = _chlHandler.GetMLMessage(sMessageID)
        If sText <> sMessageID Then ctlControl.Text = sText
    End Sub

End Class
