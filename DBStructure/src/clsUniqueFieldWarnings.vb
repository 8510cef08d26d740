' Decides whether a value typed into an order or consignment field may be saved, based on how
' often the same customer already uses it. CheckUniqueField reads the field's rule from the
' UNIQUE_FIELD_WARNINGS parameter, handles blank values first, then counts other rows holding the
' value. GetFieldColumns supplies the table, value column and customer column that the count query
' is built from. Read errors and exceptions are reported through the connection's handler and then
' treated as a valid value.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Checks that a reference typed on an order or consignment is not used already by the same
''' customer. How strict each field is comes from the UNIQUE_FIELD_WARNINGS parameter whose
''' NumField1 is the field (eUniqueFieldWarningFieldToCheck): NumField2 is the reaction to a
''' duplicate (0 none, 1 warning, 2 warn and stop) and FlagField1 makes the field mandatory.
''' </summary>
Public Class clsUniqueFieldWarnings

    ''' <summary>Table, column and customer column of each field.</summary>
    Private Shared Sub GetFieldColumns(ByVal eField As eUniqueFieldWarningFieldToCheck, ByRef sTable As String, ByRef sColumn As String, ByRef sCustomerColumn As String)
        ' Fields with no case here leave all three outputs unchanged, so a caller's empty strings
        ' stay empty.
        Select Case eField
            Case eUniqueFieldWarningFieldToCheck.CustomerOrder_Reference
                sTable = "CustomerOrder" : sColumn = "Reference" : sCustomerColumn = "CustomerID"
            Case eUniqueFieldWarningFieldToCheck.CustomerOrder_CustomerReference
                sTable = "CustomerOrder" : sColumn = "CustomerReference" : sCustomerColumn = "CustomerID"
            Case eUniqueFieldWarningFieldToCheck.StockOrder_Reference
                sTable = "StockOrder" : sColumn = "Reference" : sCustomerColumn = "PrincipalID"
            Case eUniqueFieldWarningFieldToCheck.StockOrder_CustomerReference
                sTable = "StockOrder" : sColumn = "CustomerReference" : sCustomerColumn = "PrincipalID"
            Case eUniqueFieldWarningFieldToCheck.StockOrder_DeliveryDocketNumber
                sTable = "StockOrder" : sColumn = "DeliveryDocketNo" : sCustomerColumn = "PrincipalID"
            Case eUniqueFieldWarningFieldToCheck.Consignment_ConsignmentReference
                sTable = "TMS_Consignment" : sColumn = "Consignment_Reference" : sCustomerColumn = "DebtorID"
            Case eUniqueFieldWarningFieldToCheck.Consignment_CustomerReference
                sTable = "TMS_Consignment" : sColumn = "CustomerReference" : sCustomerColumn = "DebtorID"
            Case eUniqueFieldWarningFieldToCheck.Consignment_JobReference
                sTable = "TMS_Consignment" : sColumn = "Job_Reference" : sCustomerColumn = "DebtorID"
        End Select
    End Sub

    ''' <summary>
    ''' How the value may be used: FieldIsValid, FieldBlank (mandatory and empty),
    ''' FieldDuplicateCanBeOverridden or FieldDuplicateNotOverridable (another record of the
    ''' customer, other than lDatabaseRecordID, holds it).
    ''' </summary>
    Public Shared Function CheckUniqueField(ByVal eField As eUniqueFieldWarningFieldToCheck, ByVal sValue As String, ByVal lCustomerID As Long, ByVal typConnection As IConnectionVars, Optional ByVal lDatabaseRecordID As Long = 0) As eUniqueFieldWarningReturnType
        Try
            Dim typSetting As cls_Param = clsParamVar.GetClass(typConnection, "UNIQUE_FIELD_WARNINGS", ReturnTypes.NumField1, CInt(eField), False)
            ' A setting with ID 0 is treated as having no rule for the field, so every value
            ' passes.
            If typSetting.ID = 0 Then Return eUniqueFieldWarningReturnType.FieldIsValid
            ' A Nothing value becomes empty and surrounding spaces are removed, so a value of only
            ' spaces counts as blank.
            sValue = If(sValue, "").Trim
            ' Blankness is checked before the reaction, so a mandatory field is reported blank
            ' even when its duplicate reaction is none.
            If sValue = "" Then
                If typSetting.FlagField1 = YesNoType.Yes Then Return eUniqueFieldWarningReturnType.FieldBlank
                Return eUniqueFieldWarningReturnType.FieldIsValid
            End If
            ' The configured number is cast straight to the return enum, so a duplicate hands the
            ' caller the configured reaction itself.
            Dim eReaction As eUniqueFieldWarningReturnType = CType(CInt(typSetting.NumField2), eUniqueFieldWarningReturnType)
            If eReaction <> eUniqueFieldWarningReturnType.Warning AndAlso eReaction <> eUniqueFieldWarningReturnType.WarnAndStop Then Return eUniqueFieldWarningReturnType.FieldIsValid

            Dim sTable As String = "", sColumn As String = "", sCustomerColumn As String = ""
            GetFieldColumns(eField, sTable, sColumn, sCustomerColumn)
            ' A field not mapped in GetFieldColumns has no table to search and passes.
            If sTable = "" Then Return eUniqueFieldWarningReturnType.FieldIsValid
            ' Table and column names come only from the fixed mapping, while the value, customer
            ' and record ID go in as parameters.
            Dim sSQL As String = "SELECT COUNT(*) AS [Duplicates] FROM [" & sTable & "] WHERE [" & sColumn & "] = @Value" &
                                 " AND [" & sCustomerColumn & "] = @CustomerID AND [ID] <> @RecordID"
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@Value", If(sValue, "")}, {"@CustomerID", lCustomerID}, {"@RecordID", lDatabaseRecordID}})
            ' On a read error the value is reported and then accepted, so a failed check does not
            ' block the caller.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType._Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return eUniqueFieldWarningReturnType.FieldIsValid
            End If
            ' COUNT returns one row. For example, "ABC" held by one other record of the same
            ' customer gives 1, which returns the reaction.
            If CLng(dtsData.Tables(0).Rows(0)("Duplicates")) > 0 Then Return eReaction
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached when no duplicate is found or after an exception was reported.
        Return eUniqueFieldWarningReturnType.FieldIsValid
    End Function

End Class
