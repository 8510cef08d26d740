' Looks up one product grade in the Param table by ID, code or description, for the iGetDetails
' lookup interface. Code and description are shown in the handler's current language where a
' translation exists. A single match fills the caller's ID, code and description by reference and
' returns True. No match or more than one match returns False without changing them, and errors
' are reported and also give False.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports AdvancedTextBox
Imports CentralHandlerLibrary


#Region "Edit functions to GetParameterDetails"
Public Class clsProductGradeDetails
    Implements iGetDetails

    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String
            Dim dtsParameter As DataSet
            Dim typTrueFalseError As TrueFalseErrorType

            sSQL = ""
            ' Searches other than by ID wrap the query so that the outer filter can use the
            ' translated Code and Description aliases. TOP 2 is enough to tell one match from
            ' several.
            If eSearch <> eSearchField.GetByID Then
                sSQL &= " SELECT TOP 2 * FROM ("
            End If

            sSQL &= " SELECT "
            sSQL &= "  [Param].[ID] "
            ' The LEFT JOIN keeps grades with no translation in the current language, and ISNULL
            ' then falls back to the base text.
            sSQL &= ", ISNULL(Param_ML.Code, Param.Code) AS Code "
            sSQL &= ", ISNULL(Param_ML.Description, Param.Description) AS Description "
            sSQL &= ", Param.NumField1 AS PrincipalID"
            sSQL &= ", Param.Active "
            sSQL &= " FROM [Param] "
            sSQL &= " LEFT JOIN [Param_ML] ON [Param_ML].[ParamID] = [Param].[ID]"
            sSQL &= " AND [Param_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & " " & vbCrLf

            ' A lookup by ID skips the PRODUCT_GRADE and Active filters, so it returns whichever
            ' Param row has that ID.
            If eSearch = eSearchField.GetByID Then
                sSQL &= " WHERE [Param].[ID] = " & lID
            Else
                sSQL &= " WHERE Param.Param = 'PRODUCT_GRADE' "
                sSQL &= " ) As [Param] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.GetByCode : sSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.GetByDescription : sSQL &= " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
                sSQL &= " AND Active = 1 "

                ' A positive numeric sSearch1 limits matches to that principal or to grades with
                ' PrincipalID 0. For "12" the clause is AND ([PrincipalID] = 12 OR PrincipalID =
                ' 0). Val gives 0 for non-numeric text, so such input adds no filter.
                If sSearch1 <> "" AndAlso Val(sSearch1) > 0 Then sSQL &= " AND ([PrincipalID] = " & Val(sSearch1).ToString(Globalization.CultureInfo.InvariantCulture) & " OR PrincipalID = 0) "
            End If

            dtsParameter = chlHandler.DatabaseObject.GetDataSet(sSQL)

            typTrueFalseError = chlHandler.DatabaseObject.DatasetIsEmpty(dtsParameter)

            Select Case typTrueFalseError
                Case TrueFalseErrorType.ucError
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                        chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.ucTrue
                    Return False
                Case TrueFalseErrorType.ucFalse
                    ' Two rows mean the code or description matches more than one grade, so
                    ' nothing is filled in and the lookup fails.
                    If dtsParameter.Tables(0).Rows.Count > 1 Then Return False
                    sCode = dtsParameter.Tables(0).Rows(0)("Code")
                    sDescription = dtsParameter.Tables(0).Rows(0)("Description")
                    lID = dtsParameter.Tables(0).Rows(0)("ID")
                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function
End Class
#End Region
