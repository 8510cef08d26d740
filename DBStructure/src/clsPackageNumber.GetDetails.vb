' Resolves a package number record for a lookup text box, either by its ID or by an exact package
' number, and writes the match back through the ByRef arguments. GetDetails builds one SQL query
' and runs it through the handler's database object. It then checks the result with
' DatasetIsEmpty. It returns True only when exactly one row matches. An unsupported search field,
' no match, more than one match, or an error all give False.
Imports LANTAVIA.Enums

Partial Public Class clsPackageNumber
    Implements AdvancedTextBox.iGetDetails

#Region " iGetDetails Implementation "

    ''' <summary>
    ''' lID and sCode are inputs for the ID and Code searches respectively, and on success all three
    ''' ByRef values are overwritten from the matched row; on failure they are left as passed in.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, _
    ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Dim sSQL As String = ""

            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                ' Non-ID searches wrap the query as a derived table and take at most two rows,
                ' which is enough to tell a unique match from an ambiguous one without reading
                ' every duplicate.
                sSQL &= " SELECT TOP 2 * FROM ("
            End If

            sSQL &= " SELECT "
            sSQL &= "  [WMS_PackageNumber].[ID] "
            sSQL &= ", [WMS_PackageNumber].[PackageNumber] " & vbNewLine
            sSQL &= " FROM [WMS_PackageNumber] "
            ' The LEFT JOIN keeps package number rows whose PackageID matches no package; no
            ' package columns are selected.
            sSQL &= " LEFT JOIN [WMS_Package] ON [WMS_Package].[ID] = [WMS_PackageNumber].[PackageID]"

            Dim dtsExecuteQuery As DataSet

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' An ID search filters the inner query directly and is never wrapped, so the
                ' closing parenthesis below is added only on the other branch.
                sSQL &= " WHERE [WMS_PackageNumber].[ID] = " & lID
            Else
                ' The derived table reuses the table's name as its alias, so the outer WHERE can
                ' refer to bare column names.
                sSQL &= " ) As [WMS_PackageNumber] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " [PackageNumber] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case Else
                        ' Any search field other than Code returns before the database is queried.
                        Return False
                End Select
            End If

            dtsExecuteQuery = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Dim iTrueFalseError As TrueFalseErrorType = chlHandler.DatabaseObject.DatasetIsEmpty(dtsExecuteQuery)

            Select Case iTrueFalseError
                Case TrueFalseErrorType.Exception
                    '' Error getting data, so log critical error.
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.TrueFalse.True

                    ' True from DatasetIsEmpty means the query returned no rows, so nothing
                    ' matched.
                    Return False

                Case TrueFalseErrorType.TrueFalse.False

                    ' A second row means the package number is not unique, for example the same
                    ' code entered twice, and the caller gets False rather than an arbitrary row.
                    If dtsExecuteQuery.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    sCode = CType(dtsExecuteQuery.Tables(0).Rows(0).Item("PackageNumber"), String)
                    ' Only ID and PackageNumber are selected, so the package number also serves as
                    ' the description.
                    sDescription = sCode
                    lID = CType(dtsExecuteQuery.Tables(0).Rows(0).Item("ID"), Long)

                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

#End Region

End Class
