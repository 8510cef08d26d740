Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces

''' <summary>
''' Which display format a printed field uses: a field may have a format of its own, a
''' [FormatType] named after the field (loaded into the language's Formats with the others);
''' otherwise the given default format (Currency, Decimal, DATE_Short ...) applies.
''' </summary>
Public Class clsFormat

    ''' <summary>The format name to hand to mlpProcessor.FormatNumber for the field.</summary>
    Public Shared Function FormatNumericValue(ByVal sFieldFormatName As String, ByVal typConnection As IConnectionVars, ByVal sDefaultFormatName As String) As String
        Try
            Dim hstFormats As Hashtable = Nothing
            If typConnection.chlHandler.Language IsNot Nothing Then hstFormats = typConnection.chlHandler.Language.Formats
            If hstFormats IsNot Nothing AndAlso Not String.IsNullOrEmpty(sFieldFormatName) Then
                For Each oKey As Object In hstFormats.Keys
                    If String.Equals(CStr(oKey), sFieldFormatName, StringComparison.OrdinalIgnoreCase) Then Return CStr(oKey)
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sDefaultFormatName
    End Function

    ''' <summary>The format name to hand to mlpProcessor.FormatDate for the field.</summary>
    Public Shared Function FormatDateValue(ByVal sFieldFormatName As String, ByVal typConnection As IConnectionVars, ByVal sDefaultFormatName As String) As String
        Return FormatNumericValue(sFieldFormatName, typConnection, sDefaultFormatName)
    End Function

End Class
