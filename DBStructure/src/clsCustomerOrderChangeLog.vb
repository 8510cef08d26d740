' Reads and writes customer order change-log rows and decides which changes to an order's
' properties need logging. GetLstChangedFields_ToLog compares two cls_CustomerOrder instances
' member by member. For each member it asks CheckIfNeedToLogThisFieldName whether the name is a
' configured log field for the order's principal, and builds an unsaved log entry for each changed
' value. SaveCustomerOrderChangeLog then inserts those entries one by one, each in its own
' transaction. The check stores a single matching reason in two shared fields, and the comparison
' reads them right after each call, so the two must run in that order for the same field.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsCustomerOrderChangeLog

    ''' <summary>
    ''' Reason ID found by the last CheckIfNeedToLogThisFieldName call. It is 0 unless that call
    ''' matched exactly one active reason. It is shared by every caller of the class, so it holds
    ''' only the most recent call's result.
    ''' </summary>
    Private Shared _lOneReasonID As Long = 0
    ''' <summary>
    ''' Reason code paired with _lOneReasonID, set and reset under the same rule.
    ''' </summary>
    Private Shared _sOneReasonCode As String = ""

    ''' <summary>
    '''     Fills the customer order change log object 
    ''' </summary>
    Public Shared Function Populate_CustomerOrderChangeLog(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_CustomerOrderChangeLog
        Dim typCustomerOrderChangeLog As New cls_CustomerOrderChangeLog
        Try
            ' DatasetIsEmpty gives three outcomes. Error reports the connector's stored exception,
            ' True returns the new blank entity as it is, and False goes on to map the row.
            Dim eCheck As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eCheck <> TrueFalseErrorType.Error Then
                If eCheck = TrueFalseErrorType.True Then
                    Exit Try
                End If
                Dim drwRow As DataRow
                ' iRow picks the row. A value past the last row throws and is caught below, so the
                ' caller still gets the blank entity.
                drwRow = dtsDataset.Tables(0).Rows(iRow)
                typCustomerOrderChangeLog.ID = drwRow("ID")
                typCustomerOrderChangeLog.CustomerOrderID = drwRow("CustomerOrderID")
                typCustomerOrderChangeLog.ChangedFieldID = drwRow("ChangedFieldID")
                typCustomerOrderChangeLog.ValueBefore = drwRow("ValueBefore").ToString
                typCustomerOrderChangeLog.ValueAfter = drwRow("ValueAfter").ToString
                typCustomerOrderChangeLog.ReasonID = drwRow("ReasonID")
                typCustomerOrderChangeLog.UserID = drwRow("UserID")
                ' Only the two date columns are checked for DBNull, and when null the entity keeps
                ' its default date. The other columns are assigned directly.
                If Not IsDBNull(drwRow("DateUpdated")) Then
                    typCustomerOrderChangeLog.DateUpdated = drwRow("DateUpdated")
                End If
                If Not IsDBNull(drwRow("DateSent")) Then
                    typCustomerOrderChangeLog.DateSent = drwRow("DateSent")
                End If
                ' These underscore columns come from the ISNull expressions in
                ' GetSQL_CustomerOrderChangeLog. A row read through that query therefore holds 0
                ' or an empty string here, not DBNull, even when the order or parameter rows are
                ' missing.
                typCustomerOrderChangeLog._PrincipalID = drwRow("_PrincipalID")
                typCustomerOrderChangeLog._ReasonCode = drwRow("_ReasonCode")
                typCustomerOrderChangeLog._ChangedFieldName = drwRow("_ChangedFieldName")
                typCustomerOrderChangeLog._EventCode = drwRow("_EventCode")
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCustomerOrderChangeLog
    End Function

    ''' <summary>
    '''     Records updates to the database (CustomerOrderChangeLog table)
    ''' </summary>
    Public Shared Function UpdateCustomerOrderChangeLog(ByVal typCustomerOrderChangeLog As cls_CustomerOrderChangeLog, ByVal typConnection As IConnectionVars) As Boolean
        Dim bExecSuccess As Boolean = False
        Try
            Dim sSql As String = ""
            'Update record
            typConnection.dbcConnector.BeginTransaction()
            sSql = GetSQL_Update_CustomerOrderChangeLog(typCustomerOrderChangeLog, typConnection)
            bExecSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
            ' Commit runs only after the statement succeeds. A failed commit also falls into the
            ' rollback below, so true is returned only when both steps succeed.
            If bExecSuccess Then
                bExecSuccess = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bExecSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' Rolls back the transaction opened above before reporting the exception, and the
            ' method then returns false.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bExecSuccess
    End Function

    Public Shared Function InsertCustomerOrderChangeLog(ByVal typCustomerOrderChangeLog As cls_CustomerOrderChangeLog, ByVal typConnection As IConnectionVars) As Boolean
        Dim bExecSuccess As Boolean = False
        Try
            Dim sSql As String = ""
            ' Follows the same begin, execute, then commit-or-rollback sequence as
            ' UpdateCustomerOrderChangeLog.
            typConnection.dbcConnector.BeginTransaction()
            sSql = GetSQL_Insert_CustomerOrderChangeLog(typCustomerOrderChangeLog, typConnection)
            bExecSuccess = typConnection.dbcConnector.ExecTransaction(sSql)
            If bExecSuccess Then
                bExecSuccess = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bExecSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Unlike the update path, the connector's stored error is cleared after it has
                ' been reported.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bExecSuccess
    End Function

    ''' <summary>
    ''' Builds an INSERT text from the entity. ID is not supplied and DateSent is not written, so
    ''' both are left to the table. Numbers are concatenated as they are, text goes through Str2SQL
    ''' and the date through Date2SQL. For CustomerOrderID 42 and ChangedFieldID 7, the values part
    ''' starts ( 42, 7, ...
    ''' </summary>
    Public Shared Function GetSQL_Insert_CustomerOrderChangeLog(ByVal typCustomerOrderChangeLog As cls_CustomerOrderChangeLog, ByVal typConnection As IConnectionVars) As String
        Dim sSql As String = ""
        Try
            With typCustomerOrderChangeLog
                sSql = " INSERT INTO [CustomerOrderChangeLog] "
                sSql &= " ( "
                sSql &= "  [CustomerOrderID] "
                sSql &= ", [ChangedFieldID] "
                sSql &= ", [ValueBefore] "
                sSql &= ", [ValueAfter] "
                sSql &= ", [ReasonID] "
                sSql &= ", [UserID] "
                sSql &= ", [DateUpdated] "
                sSql &= " ) "
                sSql &= " VALUES "
                sSql &= " ( "
                sSql &= "  " & .CustomerOrderID
                sSql &= ", " & .ChangedFieldID
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.ValueBefore)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.ValueAfter)
                sSql &= ", " & .ReasonID
                sSql &= ", " & .UserID
                sSql &= ", " & typConnection.dbcConnector.Date2SQL(.DateUpdated)
                sSql &= " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text calls LogCriticalError with this method's name instead
            ' of inserting, so the caller still receives a complete statement to execute.
            sSql = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    '''     Returns an update command from a cls_CustomerOrderChangeLog
    ''' </summary>
    Public Shared Function GetSQL_Update_CustomerOrderChangeLog(ByVal typCustomerOrderChangeLog As cls_CustomerOrderChangeLog, ByVal typConnection As IConnectionVars) As String
        Dim sSql As String = ""
        Try
            With typCustomerOrderChangeLog
                ' Every column, DateSent included, is overwritten from the entity, so the caller
                ' must pass a fully loaded entity, not only the changed values.
                sSql = " UPDATE [CustomerOrderChangeLog] "
                sSql &= " SET "
                sSql &= "  [CustomerOrderID] = " & .CustomerOrderID
                sSql &= ", [ChangedFieldID] = " & .ChangedFieldID
                sSql &= ", [ValueBefore] = " & typConnection.dbcConnector.Str2SQL(.ValueBefore)
                sSql &= ", [ValueAfter] = " & typConnection.dbcConnector.Str2SQL(.ValueAfter)
                sSql &= ", [ReasonID] = " & .ReasonID
                sSql &= ", [UserID] = " & .UserID
                sSql &= ", [DateUpdated] = " & typConnection.dbcConnector.Date2SQL(.DateUpdated)
                sSql &= ", [DateSent] = " & typConnection.dbcConnector.Date2SQL(.DateSent)
                ' The row is matched by ID alone. An ID of 15 ends the text with WHERE [ID] = 15.
                sSql &= " WHERE "
                sSql &= " [ID] "
                sSql &= " = "
                sSql &= .ID
            End With
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    '''     Returns a delete command from a cls_CustomerOrderChangeLog ID
    ''' </summary>
    Public Shared Function GetSQL_Delete_CustomerOrderChangeLog(ByVal typCustomerOrderChangeLog As cls_CustomerOrderChangeLog, ByVal typConnection As IConnectionVars) As String
        Dim sSql As String = ""
        Try
            ' Only the entity's ID is used, and its other properties are ignored.
            sSql = " DELETE [CustomerOrderChangeLog] "
            sSql &= " WHERE "
            sSql &= " [ID] = " & typCustomerOrderChangeLog.ID
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    '''     Get the prepared SQL statement to get one or more CustomerOrderChangeLog details
    ''' </summary>
    Public Shared Function GetSQL_CustomerOrderChangeLog(ByVal typConnection As IConnectionVars, Optional sCondition As String = "") As String

        Dim sSql As String = ""
        Try
            ' The left joins keep every log row even when its order or parameter rows are missing.
            ' ISNull then supplies 0 or an empty string for the underscore columns.
            sSql = " SELECT "
            sSql &= "  CLG.[ID] "
            sSql &= ", CLG.[CustomerOrderID] "
            sSql &= ", CLG.[ChangedFieldID] "
            sSql &= ", CLG.[ValueBefore] "
            sSql &= ", CLG.[ValueBefore] "
            sSql &= ", CLG.[ValueAfter] "
            sSql &= ", CLG.[ReasonID] "
            sSql &= ", CLG.[UserID] "
            sSql &= ", CLG.[DateUpdated] "
            sSql &= ", CLG.[DateSent] "
            sSql &= ", ISNull(ORD.PrincipalID, 0) as _PrincipalID "
            sSql &= ", ISNull(PFN.Code, '') as _ChangedFieldName "
            sSql &= ", ISNull(PRS.Code, '') as _ReasonCode "
            sSql &= ", ISNull(PRSF.TextField1, '') as _EventCode "
            sSql &= " FROM [CustomerOrderChangeLog]  as CLG "
            sSql &= " LEFT JOIN CustomerOrder as ORD On ORD.ID = CLG.CustomerOrderID "
            sSql &= " LEFT JOIN Param as PFN On PFN.ID = CLG.ChangedFieldID "
            sSql &= " LEFT JOIN Param as PRS On PRS.ID = CLG.ReasonID "
            ' Picks the active reason-field parameter whose reason, field and principal all match
            ' this log row, and its TextField1 becomes _EventCode. A log row with no matching
            ' order is matched against principal 0.
            sSql &= " LEFT JOIN Param as PRSF On PRSF.Param = 'CUSTOMER_ORDER_CHANGE_LOG_REASON_FIELD' AND PRSF.Active = 1 AND PRSF.Numfield1 = CLG.ReasonID AND PRSF.Numfield2 =  CLG.ChangedFieldID AND PRSF.Numfield3 = isnull(ORD.PrincipalID, 0) "
            ' sCondition is appended as it is, so it must carry its own keyword, for example "
            ' WHERE CLG.ID = 5". An empty condition returns every log row.
            sSql &= sCondition
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql
    End Function

    ''' <summary>
    '''     Preps a cls_CustomerOrderChangeLog from a CustomerOrderChangeLog ID
    ''' </summary>
    Public Shared Function GetCustomerOrderChangeLog(ByVal lCustomerOrderChangeLogID As Long, ByVal typConnection As IConnectionVars) As cls_CustomerOrderChangeLog
        Dim typCustomerOrderChangeLog As New cls_CustomerOrderChangeLog
        Try
            ' Delegates to the string overload. An ID of 15 becomes the clause " WHERE CLG.ID =
            ' 15", which uses the CLG alias of the select.
            typCustomerOrderChangeLog = GetCustomerOrderChangeLog(" WHERE CLG.ID = " & lCustomerOrderChangeLogID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCustomerOrderChangeLog
    End Function

    Public Shared Function GetCustomerOrderChangeLog(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_CustomerOrderChangeLog
        Dim typCustomerOrderChangeLog As New cls_CustomerOrderChangeLog
        Try
            Dim sSql As String = ""
            sSql = GetSQL_CustomerOrderChangeLog(typConnection, sSearchClause)
            ' Populate is called with its default row 0, so when the clause matches several rows
            ' only the first is returned. No match gives a blank entity.
            typCustomerOrderChangeLog = Populate_CustomerOrderChangeLog(typConnection.dbcConnector.GetDataSet(sSql), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCustomerOrderChangeLog
    End Function

    Public Shared Function SaveCustomerOrderChangeLog(ByVal lstChangeLog As List(Of cls_CustomerOrderChangeLog), ByVal typConnection As IConnectionVars) As DataSet
        Try
            ' Each entry is inserted in its own transaction. InsertCustomerOrderChangeLog reports
            ' its own failures and returns false, so a failed entry does not stop the entries
            ' after it.
            For Each cChangeLog As cls_CustomerOrderChangeLog In lstChangeLog
                InsertCustomerOrderChangeLog(cChangeLog, typConnection)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetCustomerOrderChangeLogReasons(ByVal lstChangedFields As List(Of cls_CustomerOrderChangeLog), ByVal typConnection As IConnectionVars) As DataSet
        Dim dtsCustomerOrderChangeLogReasons As New DataSet
        Try
            Dim sSql As String = ""
            Dim sConditionChangeField As String = ""
            ' Builds a quoted, comma-separated list of field names with single quotes doubled. The
            ' names DeliveryDate and Qty give 'DeliveryDate' , 'Qty'.
            For Each cChangeLog As cls_CustomerOrderChangeLog In lstChangedFields
                If sConditionChangeField <> "" Then
                    sConditionChangeField += ","
                End If
                sConditionChangeField += " '" & Replace(cChangeLog._ChangedFieldName, "'", "''") & "' "
            Next
            ' PRM.Numfield1 holds the reason parameter ID, Numfield2 the field parameter ID and
            ' Numfield3 the principal, the same layout the other queries in this class join on.
            sSql = "SELECT PRM.*, FLD.Code as FieldName, RSN.ID as ReasonID, PRM.Numfield3 as PrincipalID, RSN.Code as ReasonCode, RSN.Description as ReasonDescription"
            sSql &= " FROM Param PRM"
            sSql &= " JOIN Param RSN on RSN.ID = PRM.Numfield1 "
            sSql &= " JOIN Param FLD on FLD.ID = PRM.Numfield2 "
            sSql &= " WHERE PRM.Param = 'CUSTOMER_ORDER_CHANGE_LOG_REASON_FIELD' AND PRM.ACTIVE = 1 "
            ' An empty list adds no filter, so every active reason-field parameter row is
            ' returned.
            If sConditionChangeField.Trim <> "" Then
                sSql &= " AND FLD.Code in (" & sConditionChangeField & ")"
            End If
            dtsCustomerOrderChangeLogReasons = typConnection.dbcConnector.GetDataSet(sSql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsCustomerOrderChangeLogReasons
    End Function

    Public Shared Function GetLstChangedFields_ToLog(ByVal typOriginalObject As cls_CustomerOrder, ByVal typNewObject As cls_CustomerOrder, ByVal typConnection As IConnectionVars) As List(Of cls_CustomerOrderChangeLog)
        Dim lstLogedFields As New List(Of cls_CustomerOrderChangeLog)
        Try
            Dim iPrincipalID As Long = typNewObject.PrincipalID

            Dim propOriginal As System.Reflection.PropertyInfo
            Dim propNew As System.Reflection.PropertyInfo
            Dim lFieldID As Long = 0
            Dim sFieldName As String = ""

            Dim typCustomerOrderChangeLog As New cls_CustomerOrderChangeLog


            ' Walks every public member of the new object, not only its properties, and sends one
            ' database query per member name through CheckIfNeedToLogThisFieldName. That call also
            ' sets the shared reason fields that are read further down for this same member.
            For Each typMember As System.Reflection.MemberInfo In typNewObject.GetType.GetMembers()
                sFieldName = typMember.Name

                Try
                    lFieldID = CheckIfNeedToLogThisFieldName(sFieldName, typNewObject.PrincipalID, typConnection)

                    ' A field ID above 0 means the name is an active log field for the new
                    ' object's principal with at least one active reason.
                    If lFieldID > 0 Then
                        Try
                            ' Members that are not properties fail this cast. The empty Catch
                            ' below then skips them.
                            propOriginal = DirectCast(typOriginalObject.GetType().GetMember(typMember.Name)(0), System.Reflection.PropertyInfo)
                            propNew = DirectCast(typNewObject.GetType().GetMember(typMember.Name)(0), System.Reflection.PropertyInfo)

                            ' Values are compared as text, so two values with the same string form
                            ' count as unchanged, and a null and an empty string compare equal.
                            If Convert.ToString(propOriginal.GetValue(typOriginalObject)) <> Convert.ToString(propNew.GetValue(typNewObject)) Then
                                clsCommonFunctions.DebugWriteline(typMember.Name & " " & Convert.ToString(propOriginal.GetValue(typOriginalObject)) & " " & Convert.ToString(propNew.GetValue(typNewObject)))

                                'Dont Log DeliveryDate when empty
                                If sFieldName = "DeliveryDate" Then
                                    ' When the original date is the default value (year 1) the
                                    ' change is skipped, so a delivery date set for the first time
                                    ' leaves no entry. If the property does not hold a Date, this
                                    ' assignment throws and the member is skipped by the empty
                                    ' Catch.
                                    Dim dDate As Date = propOriginal.GetValue(typOriginalObject)
                                    If dDate.Year = 1 Then
                                        Continue For
                                    End If
                                End If

                                typCustomerOrderChangeLog = New cls_CustomerOrderChangeLog
                                With typCustomerOrderChangeLog
                                    ' ID 0 marks an unsaved entry, and the insert text does not
                                    ' use it.
                                    .ID = 0
                                    ' The reason comes from the check call made for this member.
                                    ' It is the single configured reason, or 0 with an empty code
                                    ' when several reasons are configured for the field.
                                    .ReasonID = _lOneReasonID
                                    .ChangedFieldID = lFieldID
                                    .CustomerOrderID = typNewObject.ID
                                    .ValueBefore = Convert.ToString(propOriginal.GetValue(typOriginalObject))
                                    ' A default Date rendered in this text form is stored as an
                                    ' empty string, so an unset date is logged as blank rather
                                    ' than as year 1.
                                    If .ValueBefore = "1/01/0001 12:00:00 AM" Then .ValueBefore = ""
                                    .ValueAfter = Convert.ToString(propNew.GetValue(typNewObject))
                                    If .ValueAfter = "1/01/0001 12:00:00 AM" Then .ValueAfter = ""
                                    ._PrincipalID = typNewObject.PrincipalID
                                    ._ChangedFieldName = typMember.Name
                                    ._ReasonCode = _sOneReasonCode

                                End With

                                ' Entries are only collected here, and nothing is written to the
                                ' database.
                                lstLogedFields.Add(typCustomerOrderChangeLog)
                            End If
                        Catch exmsg As Exception
                        End Try
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstLogedFields
    End Function

    Public Shared Function CheckIfNeedToLogThisFieldName(ByVal sFieldName As String, ByVal lPrincipalID As Long, ByVal typConnection As IConnectionVars) As Long
        Dim lReturnValue As Long = 0
        ' Reset before the query, so a failure or a field that does not match leaves no reason
        ' from the previous call in the shared fields.
        _lOneReasonID = 0
        _sOneReasonCode = ""
        Try
            Dim sSql As String = ""

            sSql = "SELECT FLD.ID, RSN.ID as RSNID, RSN.Code as RSNCode  "
            sSql &= " FROM Param FLD "
            ' Joins the field definition to its reason-field links for this principal and then to
            ' each linked active reason, so one row comes back per reason configured for the
            ' field.
            sSql &= " JOIN Param RSNFLD ON RSNFLD.NumField2 = FLD.ID and RSNFLD.Param =  'CUSTOMER_ORDER_CHANGE_LOG_REASON_FIELD' AND RSNFLD.Active = 1 AND RSNFLD.Numfield3 = " & lPrincipalID
            sSql &= " JOIN Param RSN ON RSN.ID = RSNFLD.NumField1 and RSN.Param =  'CUSTOMER_ORDER_CHANGE_LOG_REASON' AND RSN.Active = 1 "
            sSql &= " WHERE FLD.Param = 'CUSTOMER_ORDER_CHANGE_LOG_FIELD'  AND FLD.Active = 1  "
            sSql &= " AND FLD.Code = '" & Replace(sFieldName, "'", "''") & "'"

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSql)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return lReturnValue
            ElseIf typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) <> TrueFalseErrorType.False Then
                Return lReturnValue
            End If
            ' The returned field ID is read from the first row.
            lReturnValue = dtsDataset.Tables(0).Rows(0).Item("ID")

            ' A reason is stored only when exactly one is configured. For example, two linked
            ' reasons give two rows: the field ID is still returned, but the shared reason stays 0
            ' and empty.
            If dtsDataset.Tables(0).Rows.Count = 1 Then
                _lOneReasonID = dtsDataset.Tables(0).Rows(0).Item("RSNID")
                _sOneReasonCode = dtsDataset.Tables(0).Rows(0).Item("RSNCode")
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            lReturnValue = 0
        End Try
        Return lReturnValue
    End Function

End Class
