' Loads, saves and builds SQL for consignment change-log records, moving each database row into a
' cls_TMS_ConsignmentChangeLog object and back. Reads go from GetTMS_ConsignmentChangeLog to
' GetSQL_TMS_ConsignmentChangeLog, which builds the SELECT, and then to
' Populate_TMS_ConsignmentChangeLog, which fills the object from the first row. When the joined
' reason lookup finds no code, Populate falls back to GetDebtorReasonCode, which runs a looser
' query. Writes build INSERT or UPDATE text and run it in a transaction on the connector. Errors
' go to the connection's handler, and the methods return defaults rather than throwing.
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary

''' <summary>
''' Every member is Shared and works only through the passed connection: dbcConnector runs SQL and
''' transactions, and chlHandler reports errors. No state is kept between calls.
''' </summary>
Public Class clsTMS_ConsignmentChangeLog

    ''' <summary>
    ''' Fills a new object from row iRow of the first table. The underscore columns must be present,
    ''' which holds for datasets built from GetSQL_TMS_ConsignmentChangeLog. On an error, an empty
    ''' dataset or an exception, the caller still gets an object, holding only the fields filled so
    ''' far.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentChangeLog(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TMS_ConsignmentChangeLog

        Dim typTMS_ConsignmentChangeLog As New cls_TMS_ConsignmentChangeLog
        Try

            ' Only Better_Error and False are handled. Any other result leaves the new object at
            ' its defaults, with no error reported.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case LANTAVIA.Enums.TrueFalseErrorType.Better_Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.False

                    With dtsDataset.Tables(0).Rows(iRow)


                        typTMS_ConsignmentChangeLog.ID = .Item("ID")
                        typTMS_ConsignmentChangeLog.ConsignmentID = .Item("ConsignmentID")
                        ' A NULL date is skipped, so the property keeps the value a new object
                        ' starts with.
                        If Not IsDBNull(.Item("DateUpdated")) Then typTMS_ConsignmentChangeLog.DateUpdated = .Item("DateUpdated")
                        typTMS_ConsignmentChangeLog.StatusID = .Item("StatusID")
                        typTMS_ConsignmentChangeLog.UserID = .Item("UserID")
                        typTMS_ConsignmentChangeLog.ReasonID = .Item("ReasonID")
                        If Not IsDBNull(.Item("DateSent")) Then typTMS_ConsignmentChangeLog.DateSent = .Item("DateSent")
                        typTMS_ConsignmentChangeLog.NotSent = .Item("NotSent")
                        typTMS_ConsignmentChangeLog.ManifestID = .Item("ManifestID")
                        typTMS_ConsignmentChangeLog.ConsignmentStatusID = .Item("ConsignmentStatusID")
                        ' The underscore fields come from the computed lookup columns of the
                        ' SELECT. Insert and update never write them back.
                        typTMS_ConsignmentChangeLog._ChangedFieldID = .Item("_ChangedFieldID")
                        typTMS_ConsignmentChangeLog._ChangedFieldName = .Item("_ChangedFieldName")
                        typTMS_ConsignmentChangeLog._ChangedFieldValue = .Item("_ChangedFieldValue")
                        typTMS_ConsignmentChangeLog._PDAReasonCode = .Item("_PDAReasonCode")
                        typTMS_ConsignmentChangeLog._DebtorID = .Item("_DebtorID")
                        typTMS_ConsignmentChangeLog._ReasonCode = .Item("_ReasonCode")
                        typTMS_ConsignmentChangeLog._EventCode = .Item("_EventCode")


                        ' The SELECT matches a reason row only on an exact reason code and an
                        ' exact debtor. A blank result, from no match or from an empty TextField3,
                        ' triggers the looser lookup that also accepts generic rows.
                        If typTMS_ConsignmentChangeLog._ReasonCode = "" Then
                            Call GetDebtorReasonCode(typTMS_ConsignmentChangeLog, typConnection)
                        End If

                    End With
            End Select

        Catch ex As Exception
            ' Reports the exception and then still returns the partly filled object.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ConsignmentChangeLog

    End Function
    ''' <summary>
    ''' Returns True only when the statement runs and the commit succeeds. Every failure rolls back
    ''' and is reported, so False means nothing was kept.
    ''' </summary>
    Public Shared Function UpdateTMS_ConsignmentChangeLog(ByVal typTMS_ConsignmentChangeLog As cls_TMS_ConsignmentChangeLog, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        UpdateTMS_ConsignmentChangeLog = False

        Try

            Dim strSQL As String = ""

            ' The transaction must be open before ExecTransaction, and it is closed by exactly one
            ' of CommitTransaction or RollbackTransaction below.
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Update_TMS_ConsignmentChangeLog(typTMS_ConsignmentChangeLog, typConnection)

            UpdateTMS_ConsignmentChangeLog = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' The commit is attempted only after the statement succeeded. A failed commit also
            ' falls into the rollback branch.
            If UpdateTMS_ConsignmentChangeLog Then UpdateTMS_ConsignmentChangeLog = typConnection.dbcConnector.CommitTransaction()

            ' This covers both a failed statement and a failed commit. The connector's stored
            ' exception is what gets reported.
            If Not UpdateTMS_ConsignmentChangeLog Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same transaction pattern as UpdateTMS_ConsignmentChangeLog. The difference is that the
    ''' connector's stored error is cleared after reporting, so a later call does not report it
    ''' again.
    ''' </summary>
    Public Shared Function InsertTMS_ConsignmentChangeLog(ByVal typTMS_ConsignmentChangeLog As cls_TMS_ConsignmentChangeLog, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        InsertTMS_ConsignmentChangeLog = False

        Try

            Dim strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Insert_TMS_ConsignmentChangeLog(typTMS_ConsignmentChangeLog, typConnection)

            InsertTMS_ConsignmentChangeLog = typConnection.dbcConnector.ExecTransaction(strSQL)

            If InsertTMS_ConsignmentChangeLog Then InsertTMS_ConsignmentChangeLog = typConnection.dbcConnector.CommitTransaction()

            If Not InsertTMS_ConsignmentChangeLog Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Without this, the stale exception would stay on the shared connector after the
                ' failure.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the INSERT as literal text. Dates pass through Date2SQL, and every other value is
    ''' concatenated as-is.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentChangeLog(ByVal typTMS_ConsignmentChangeLog As cls_TMS_ConsignmentChangeLog, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetSQL_Insert_TMS_ConsignmentChangeLog = ""

        Try
            With typTMS_ConsignmentChangeLog

                GetSQL_Insert_TMS_ConsignmentChangeLog = " INSERT INTO [TMS_ConsignmentChangeLog] "
                GetSQL_Insert_TMS_ConsignmentChangeLog += " ( "
                ' ID is not in the column list, so the table supplies it. The underscore lookup
                ' fields are also left out because they are not columns of this table.
                GetSQL_Insert_TMS_ConsignmentChangeLog += "  [ConsignmentID] "
                GetSQL_Insert_TMS_ConsignmentChangeLog += ", [DateUpdated] "
                GetSQL_Insert_TMS_ConsignmentChangeLog += ", [StatusID] "
                GetSQL_Insert_TMS_ConsignmentChangeLog += ", [UserID] "
                GetSQL_Insert_TMS_ConsignmentChangeLog += ", [ReasonID] "
                GetSQL_Insert_TMS_ConsignmentChangeLog += ", [DateSent] "
                GetSQL_Insert_TMS_ConsignmentChangeLog += ", [NotSent] "
                GetSQL_Insert_TMS_ConsignmentChangeLog += ", [ManifestID] "
                GetSQL_Insert_TMS_ConsignmentChangeLog += ", [ConsignmentStatusID] "
                GetSQL_Insert_TMS_ConsignmentChangeLog += " ) "
                GetSQL_Insert_TMS_ConsignmentChangeLog += " VALUES "
                GetSQL_Insert_TMS_ConsignmentChangeLog += " ( "
                GetSQL_Insert_TMS_ConsignmentChangeLog += "  " & .ConsignmentID
                ' Both dates are always written, including a date that was NULL when loaded and so
                ' kept its default.
                GetSQL_Insert_TMS_ConsignmentChangeLog += ", " & typConnection.dbcConnector.Date2SQL(.DateUpdated)
                GetSQL_Insert_TMS_ConsignmentChangeLog += ", " & .StatusID
                GetSQL_Insert_TMS_ConsignmentChangeLog += ", " & .UserID
                GetSQL_Insert_TMS_ConsignmentChangeLog += ", " & .ReasonID
                GetSQL_Insert_TMS_ConsignmentChangeLog += ", " & typConnection.dbcConnector.Date2SQL(.DateSent)
                GetSQL_Insert_TMS_ConsignmentChangeLog += ", " & .NotSent
                GetSQL_Insert_TMS_ConsignmentChangeLog += ", " & .ManifestID
                GetSQL_Insert_TMS_ConsignmentChangeLog += ", " & .ConsignmentStatusID
                GetSQL_Insert_TMS_ConsignmentChangeLog += " ) "
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' On failure the caller receives an empty string, and Update passes it straight to
            ' ExecTransaction.
            GetSQL_Insert_TMS_ConsignmentChangeLog = ""
        End Try

    End Function
    ''' <summary>
    ''' Overwrites every stored column of the row whose ID matches the object's ID. For example,
    ''' with ID 17 the text ends in "WHERE [ID] = 17".
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentChangeLog(ByVal typTMS_ConsignmentChangeLog As cls_TMS_ConsignmentChangeLog, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetSQL_Update_TMS_ConsignmentChangeLog = ""

        Try
            With typTMS_ConsignmentChangeLog

                GetSQL_Update_TMS_ConsignmentChangeLog = " UPDATE [TMS_ConsignmentChangeLog] "
                GetSQL_Update_TMS_ConsignmentChangeLog += " SET "
                GetSQL_Update_TMS_ConsignmentChangeLog += "  [ConsignmentID] = " & .ConsignmentID
                GetSQL_Update_TMS_ConsignmentChangeLog += ", [DateUpdated] = " & typConnection.dbcConnector.Date2SQL(.DateUpdated)
                GetSQL_Update_TMS_ConsignmentChangeLog += ", [StatusID] = " & .StatusID
                GetSQL_Update_TMS_ConsignmentChangeLog += ", [UserID] = " & .UserID
                GetSQL_Update_TMS_ConsignmentChangeLog += ", [ReasonID]  = " & .ReasonID
                GetSQL_Update_TMS_ConsignmentChangeLog += ", [DateSent] = " & typConnection.dbcConnector.Date2SQL(.DateSent)
                GetSQL_Update_TMS_ConsignmentChangeLog += ", [NotSent] = " & .NotSent
                GetSQL_Update_TMS_ConsignmentChangeLog += ", [ManifestID] = " & .ManifestID
                GetSQL_Update_TMS_ConsignmentChangeLog += ", [ConsignmentStatusID] = " & .ConsignmentStatusID
                GetSQL_Update_TMS_ConsignmentChangeLog += " WHERE "
                GetSQL_Update_TMS_ConsignmentChangeLog += " [ID] "
                GetSQL_Update_TMS_ConsignmentChangeLog += " = "
                ' CStr gives the bare number, so the ID is matched as a numeric literal.
                GetSQL_Update_TMS_ConsignmentChangeLog += CStr(.ID)
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Update_TMS_ConsignmentChangeLog = ""
        End Try

    End Function

    ''' <summary>
    ''' Only returns the DELETE text for the object's ID. Running it, and any transaction around it,
    ''' is up to the caller.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentChangeLog(ByVal typTMS_ConsignmentChangeLog As cls_TMS_ConsignmentChangeLog, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetSQL_Delete_TMS_ConsignmentChangeLog = ""

        Try
            GetSQL_Delete_TMS_ConsignmentChangeLog = " DELETE [TMS_ConsignmentChangeLog] "
            GetSQL_Delete_TMS_ConsignmentChangeLog += " WHERE "
            GetSQL_Delete_TMS_ConsignmentChangeLog += " [ID] = " & typTMS_ConsignmentChangeLog.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Delete_TMS_ConsignmentChangeLog = ""
        End Try

    End Function
    ''' <summary>
    ''' sCondition is appended after the last join, so it must begin with its own keyword and may
    ''' refer to the alias CLG, e.g. " WHERE CLG.ID = 5".
    ''' </summary>
    Public Shared Function GetSQL_TMS_ConsignmentChangeLog(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_TMS_ConsignmentChangeLog = ""

        Try

            GetSQL_TMS_ConsignmentChangeLog = " SELECT "
            GetSQL_TMS_ConsignmentChangeLog += "  CLG.[ID] "
            GetSQL_TMS_ConsignmentChangeLog += ", CLG.[ConsignmentID] "
            GetSQL_TMS_ConsignmentChangeLog += ", CLG.[DateUpdated] "
            GetSQL_TMS_ConsignmentChangeLog += ", CLG.[StatusID] "
            GetSQL_TMS_ConsignmentChangeLog += ", CLG.[UserID] "
            GetSQL_TMS_ConsignmentChangeLog += ", CLG.[ReasonID]  "
            GetSQL_TMS_ConsignmentChangeLog += ", CLG.[DateSent] "
            GetSQL_TMS_ConsignmentChangeLog += ", CLG.[NotSent] "
            GetSQL_TMS_ConsignmentChangeLog += ", CLG.[ManifestID] "
            GetSQL_TMS_ConsignmentChangeLog += ", CLG.[ConsignmentStatusID] "
            ' PFN is a single fixed Param row: the 'Status' entry of CONSIGNMENT_CHANGE_LOG_FIELD.
            ' Its ID identifies which field the reason rows describe.
            GetSQL_TMS_ConsignmentChangeLog += ", ISNull(PFN.ID, 0) as _ChangedFieldID "
            GetSQL_TMS_ConsignmentChangeLog += ", ISNull(PFN.Code, '') as _ChangedFieldName "
            ' The status value is the Code of the Param row that CLG.StatusID points to. The PDA
            ' reason code below is found the same way through ReasonID.
            GetSQL_TMS_ConsignmentChangeLog += ", isNull(TRKSTS.Code, '') as _ChangedFieldValue "
            GetSQL_TMS_ConsignmentChangeLog += ", isnull(PRSN.Code, '') as _PDAReasonCode "
            ' ISNULL turns a missing consignment into debtor 0, which the reason join and
            ' GetDebtorReasonCode both treat as no debtor.
            GetSQL_TMS_ConsignmentChangeLog += ", isnull(CNS.DebtorID, 0) as _DebtorID "
            GetSQL_TMS_ConsignmentChangeLog += ", IsNull(PRSF.TextField3,'') as _ReasonCode "
            GetSQL_TMS_ConsignmentChangeLog += ", IsNull(PRSF.TextField4,'') as _EventCode "
            GetSQL_TMS_ConsignmentChangeLog += " FROM [TMS_ConsignmentChangeLog] as CLG "
            GetSQL_TMS_ConsignmentChangeLog += " LEFT JOIN TMS_Consignment as CNS On CNS.ID = CLG.ConsignmentID "
            GetSQL_TMS_ConsignmentChangeLog += " LEFT JOIN Param as PFN On PFN.Code = 'Status' AND PFN.PARAM = 'CONSIGNMENT_CHANGE_LOG_FIELD' "
            GetSQL_TMS_ConsignmentChangeLog += " LEFT JOIN Param as TRKSTS On TRKSTS.ID = CLG.StatusID "
            GetSQL_TMS_ConsignmentChangeLog += " LEFT JOIN Param as PRSN On PRSN.ID = CLG.ReasonID "
            ' The reason row must match the field, the status code, the PDA reason code and the
            ' debtor all at once. If any part differs, the join yields NULLs and _ReasonCode and
            ' _EventCode become ''.
            GetSQL_TMS_ConsignmentChangeLog += " LEFT JOIN Param as PRSF On PRSF.Numfield1 = PFN.ID "
            GetSQL_TMS_ConsignmentChangeLog += " AND PRSF.TextField1 = TRKSTS.Code    "
            GetSQL_TMS_ConsignmentChangeLog += " AND PRSF.TextField2 = PRSN.Code    "
            GetSQL_TMS_ConsignmentChangeLog += " AND PRSF.Numfield3 = isnull(CNS.DebtorID,0) "
            GetSQL_TMS_ConsignmentChangeLog += " AND PRSF.Param = 'CONSIGNMENT_CHANGE_LOG_REASON_FIELD' AND PRSF.Active = 1 "
            GetSQL_TMS_ConsignmentChangeLog += sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_TMS_ConsignmentChangeLog = ""
        End Try

    End Function

    ''' <summary>
    ''' Finds the best reason and event codes for the object and writes them into it by reference.
    ''' Unlike the exact join, it also accepts rows with an empty PDA code or debtor 0. Returns True
    ''' only when a row was found.
    ''' </summary>
    Public Shared Function GetDebtorReasonCode(ByRef typConsignmentChangeLog As cls_TMS_ConsignmentChangeLog, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim strSQL As String = ""
        Dim dtsTMS_ConsignmentChangeLog As DataSet
        Try

            strSQL = "SELECT PRSF.TextField3 as ReasonCode, PRSF.TextField4 as EventCode " & vbNewLine
            strSQL += " FROM Param as PRSF WHERE PRSF.Numfield1 = " & typConsignmentChangeLog._ChangedFieldID & vbNewLine
            strSQL += " AND PRSF.TextField1 = " & typConnection.dbcConnector.Str2SQL(typConsignmentChangeLog._ChangedFieldValue) & vbNewLine
            ' An empty TextField2 marks a row that applies to any PDA reason. A specific code is
            ' added only when the object has one.
            strSQL += " AND (PRSF.TextField2 =  '' "
            If typConsignmentChangeLog._PDAReasonCode.Trim <> "" Then
                strSQL += " OR TextField2 = " & typConnection.dbcConnector.Str2SQL(typConsignmentChangeLog._PDAReasonCode)
            End If
            strSQL += ")" & vbNewLine
            ' Numfield3 = 0 marks a row for any debtor. The object's debtor is added only when it
            ' is positive.
            strSQL += " AND (PRSF.Numfield3 = 0 "
            If typConsignmentChangeLog._DebtorID > 0 Then
                strSQL += " OR Numfield3 = " & typConsignmentChangeLog._DebtorID
            End If
            strSQL += ")" & vbNewLine
            strSQL += " AND PRSF.Param = 'CONSIGNMENT_CHANGE_LOG_REASON_FIELD' AND PRSF.Active = 1 " & vbNewLine
            ' Descending order puts specific rows before generic ones. For example, with PDA code
            ' 'ABC' and debtor 42, a row ('ABC', 42) sorts before ('ABC', 0), which sorts before
            ' ('', 42), and row 0 is taken.
            strSQL += " ORDER BY TextField2 DESC, NumField3 DESC" & vbNewLine

            dtsTMS_ConsignmentChangeLog = typConnection.dbcConnector.GetDataSet(strSQL)

            ' A connector error is reported. Any other non-False result, such as no rows, quietly
            ' returns False and leaves the codes blank.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsTMS_ConsignmentChangeLog) = LANTAVIA.Enums.TrueFalseErrorType.Better_Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            ElseIf typConnection.dbcConnector.DatasetIsEmpty(dtsTMS_ConsignmentChangeLog) <> LANTAVIA.Enums.TrueFalseErrorType.False Then
                Return False
            End If

            If dtsTMS_ConsignmentChangeLog.Tables(0).Rows.Count >= 1 Then

                ' Only the top row after the sort is used, and any further candidates are ignored.
                typConsignmentChangeLog._ReasonCode = dtsTMS_ConsignmentChangeLog.Tables(0).Rows(0).Item("ReasonCode")
                typConsignmentChangeLog._EventCode = dtsTMS_ConsignmentChangeLog.Tables(0).Rows(0).Item("EventCode")

                Return True

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached after an exception, or when the table has no rows.
        Return False

    End Function

    ''' <summary>
    ''' Fetches one record by ID by passing a WHERE clause on alias CLG to the string overload.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentChangeLog(ByVal lTMS_ConsignmentChangeLogID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TMS_ConsignmentChangeLog

        Dim typTMS_ConsignmentChangeLog As New cls_TMS_ConsignmentChangeLog

        Try
            typTMS_ConsignmentChangeLog = GetTMS_ConsignmentChangeLog(" WHERE CLG.ID = " & lTMS_ConsignmentChangeLogID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ConsignmentChangeLog

    End Function

    ''' <summary>
    ''' The clause is placed directly after the joins. Only the first returned row is used, because
    ''' Populate is called with the default iRow of 0.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentChangeLog(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TMS_ConsignmentChangeLog

        Dim typTMS_ConsignmentChangeLog As New cls_TMS_ConsignmentChangeLog
        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_TMS_ConsignmentChangeLog(typConnection, sSearchClause)

            typTMS_ConsignmentChangeLog = Populate_TMS_ConsignmentChangeLog(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ConsignmentChangeLog

    End Function

End Class
