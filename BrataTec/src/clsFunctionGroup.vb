Public Class clsFunctionGroup
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Get details of Function Group table from selected criteria.
    ''' </summary>
    ''' <returns>True if a single function group was found</returns>
    Public Overloads Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails


        Try

            Dim sSQL As String = ""

            ' TOP 2 is enough to tell one match from several without reading every row.
            If Not eSearch = AdvancedTextBox.eSearchField.eID Then
                'User is searching normal records (not by ID)

                sSQL &= " SELECT TOP 2 * FROM ("

            End If

            sSQL &= " SELECT "
            sSQL &= "   FunctionGroup.ID "
            sSQL &= " , ISNULL(FunctionGroup_ML.Code, FunctionGroup.Code) AS Code "
            sSQL &= " , ISNULL(FunctionGroup_ML.Description, FunctionGroup.Description) AS Description "
            sSQL &= " , FunctionGroup.IsWebGroup"
            sSQL &= " FROM [FunctionGroup] "

            ' The left join keeps groups that have no translation for the current language.
            sSQL &= " LEFT JOIN FunctionGroup_ML ON FunctionGroup_ML.FunctionGroupID = FunctionGroup.ID AND FunctionGroup_ML.LanguageID = " & chlHandler.Language.CurrentLanguageID

            If eSearch = AdvancedTextBox.eSearchField.eID Then
                'Getting a function group by ID
                sSQL &= " WHERE [FunctionGroup].[ID] = " & lID

            ElseIf eSearch = AdvancedTextBox.eSearchField.eCode Then
                'System is searching for records by value
                sSQL &= " ) As [FunctionGroup] "
                ' Filtering outside the derived table matches the code in the current language,
                ' falling back to the base code when no translation exists.
                sSQL &= " WHERE Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)


            End If


            ' A positive number in sSearch1 limits the result to web groups. Val gives 0 for blank
            ' or non-numeric text.
            If Not sSearch1 = "" And Val(sSearch1) > 0 Then

                sSQL &= " AND IsWebGroup = " & 1

            End If


            Dim dsList As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsList)

                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    'Error has occured in the database layer. Not a reliable response.
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False

                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    'User has technically found a single record that contains the value

                    If dsList.Tables(0).Rows.Count > 1 Then
                        ' A second row means the code is ambiguous, so no group is returned.
                        Return False
                    End If

                    sCode = dsList.Tables(0).Rows(0).Item("Code")
                    sDescription = dsList.Tables(0).Rows(0).Item("Description")
                    lID = dsList.Tables(0).Rows(0).Item("ID")
                    Return True
            End Select

        Catch ex As Exception
            ' After the error is reported the function falls through and returns False.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

End Class
