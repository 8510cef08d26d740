' Answers two kinds of lookup against [ExtraCharge]. A shared check reads the fuel levy charge's
' ApplyToMinimum flag, and the instance GetDetails lets the AdvancedTextBox search boxes resolve
' one charge by code, description or ID. Both run parameterised queries through dbcConnector and
' classify the result with DatasetIsEmpty. Both report errors through Err_Handler and return False
' instead of throwing.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The extra charges ([ExtraCharge], descriptions by language in [ExtraCharge_ML]): looked up by
''' code or description for the search boxes (iGetDetails), and the fuel levy charge's settings.
''' </summary>
Public Class clsExtraCharge
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Whether the fuel levy charge (the client preference FUEL_LEVY_CHARGE) counts toward the
    ''' minimum charge (its ApplyToMinimum flag). False when there is none or on an error.
    ''' </summary>
    Public Shared Function Is_FuelLevy_ApplyToMin(ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim lFuelLevyChargeID As Long = clsClientPreferences.GetClientPrefDefaultID("FUEL_LEVY_CHARGE", typConnection)
            ' A preference ID of zero or below means no fuel levy charge is set, so the database
            ' is not queried.
            If lFuelLevyChargeID <= 0 Then Return False
            Dim dtsCharge As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [ApplyToMinimum] FROM [ExtraCharge] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lFuelLevyChargeID}})
            ' Only the _False case (rows found) reads a value; an error is logged and an empty
            ' result falls through, so both end at the final Return False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCharge)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    ' The flag is read as text and passed through Val, so a NULL or non-numeric
                    ' value becomes 0 before it is compared with YesNoType.Yes.
                    Return Val(dtsCharge.Tables(0).Rows(0)("ApplyToMinimum").ToString) = YesNoType.Yes
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>Code = the charge's code, description = its description in the current language.</summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim typConnection As IConnectionVars
            Dim clsManageParameters As New ManageParameters.clsManageParameters
            clsManageParameters.CentralHandler = chlHandler
            ' The interface hands over only the handler, so a connection object is built from its
            ' database and multilingual objects to reach dbcConnector and the current language.
            typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, clsManageParameters)

            ' The derived table exposes the translated description as Description, falling back to
            ' the base description when the current language has no [ExtraCharge_ML] row, so the
            ' WHERE clauses below filter on the text the user sees.
            Dim sSQL As String = " SELECT * FROM ( SELECT [CHRG].[ID], [CHRG].[Code], ISNULL([CHRG_ML].[Description], [CHRG].[Description]) AS [Description] " &
                                 " FROM [ExtraCharge] AS [CHRG] LEFT JOIN [ExtraCharge_ML] AS [CHRG_ML] ON [CHRG_ML].[ExtraChargeID] = [CHRG].[ID] " &
                                 " AND [CHRG_ML].[LanguageID] = @LanguageID ) AS [ExtraCharge] "
            Dim htParameters As New Hashtable From {{"@LanguageID", typConnection.chlHandler.Language.CurrentLanguageID}}
            Select Case eSearch
                Case AdvancedTextBox.eSearchField.SearchedByCode
                    sSQL &= " WHERE [Code] = @Code"
                    htParameters("@Code") = If(sCode, "")
                Case AdvancedTextBox.eSearchField.SearchedByDescription
                    sSQL &= " WHERE [Description] = @Description"
                    htParameters("@Description") = If(sDescription, "")
                ' Any other search field looks the charge up by the ID passed in lID.
                Case Else
                    sSQL &= " WHERE [ID] = @ID"
                    htParameters("@ID") = lID
            End Select
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType._True
                    Return False
            End Select
            ' A code or description shared by several charges is ambiguous, so the ByRef values
            ' are left unchanged and False is returned.
            If dsData.Tables(0).Rows.Count > 1 Then Return False
            lID = CLng(dsData.Tables(0).Rows(0)("ID"))
            sCode = dsData.Tables(0).Rows(0)("Code").ToString
            sDescription = dsData.Tables(0).Rows(0)("Description").ToString
            Return True
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
