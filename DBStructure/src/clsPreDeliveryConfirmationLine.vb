''' <summary>
''' Maps rows of the TMS_PreDeliveryConfirmationLine table to entity objects and back, building SQL
''' text by concatenation and running it through the connector held by the connection object. Reads
''' flow from GetSQL_TMS_PreDeliveryConfirmationLine, which appends a caller-supplied clause to a
''' fixed SELECT, into Populate_TMS_PreDeliveryConfirmationLine, which copies one row into a new
''' entity; GetLines repeats that for every row. Writes build INSERT or UPDATE text with the GetSQL_
''' helpers and execute it in a transaction that the method opens and commits itself unless the
''' caller reports one already open. Every method catches its own exceptions and reports them to the
''' handler, returning a default entity, a partial or empty list, False, or a logging statement
''' instead of throwing.
''' </summary>
Public Class clsPreDeliveryConfirmationLine

    ''' <summary>
    ''' populates the object with the value stored in DB
    ''' </summary>
    ''' <param name="dtsDataset">dataset with data</param>
    ''' <param name="typConnection">ClsConnectionVars</param>
    ''' <param name="iRow">row number in data set</param>
    ''' <returns>the populated class</returns>
    Public Shared Function Populate_TMS_PreDeliveryConfirmationLine(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal iRow As Integer = 0) As LANTAVIA.Entities.cls_TMS_PreDeliveryConfirmationLine

        Dim booResult As Boolean = False
        ' Created before the Try so that a default entity is still returned when the dataset is
        ' empty, an error is reported, or a column conversion throws part way through.
        Dim typETPreDeliveryConfirmationLine As New LANTAVIA.Entities.cls_TMS_PreDeliveryConfirmationLine
        Try

            ' DatasetIsEmpty yields three states: ErrorOccurred is reported with the connector's
            ' stored exception, NoErrorOrTrue fills the entity, and any other state (no rows)
            ' returns the default entity without any report.
            Dim eError As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eError <> LANTAVIA.Enums.TrueFalseErrorType.ErrorOccurred Then
                If eError = LANTAVIA.Enums.TrueFalseErrorType.NoErrorOrTrue Then
                    ' Only the first table is read, and iRow must be a valid row index; an
                    ' out-of-range index throws, is caught, and the default entity is returned.
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' CType throws on DBNull, so these columns must hold values; if one is
                        ' null, the properties assigned before it stay set and that partially
                        ' filled entity is returned after the error is reported.
                        typETPreDeliveryConfirmationLine.ID = CType(.Item("ID"), Int64)
                        typETPreDeliveryConfirmationLine.PreDeliveryConfirmationID = CType(.Item("PreDeliveryConfirmationID"), Int64)
                        typETPreDeliveryConfirmationLine.ReferenceTableTypeID = CType(.Item("ReferenceTableTypeID"), Int64)
                        typETPreDeliveryConfirmationLine.ReferenceTableID = CType(.Item("ReferenceTableID"), Int64)
                        typETPreDeliveryConfirmationLine.ConfirmResultID = CType(.Item("ConfirmResultID"), Int64)
                        typETPreDeliveryConfirmationLine.AttemptNumber = CType(.Item("AttemptNumber"), Integer)
                        ' ToString turns a DBNull Notes value into an empty string rather than
                        ' throwing.
                        typETPreDeliveryConfirmationLine.Notes = .Item("Notes").ToString
                        ' Null dates are skipped rather than converted, so the entity keeps its
                        ' own default for ConfirmedDeliveryDate and DateCreated.
                        If Not IsDBNull(.Item("ConfirmedDeliveryDate")) Then typETPreDeliveryConfirmationLine.ConfirmedDeliveryDate = CType(.Item("ConfirmedDeliveryDate"), Date)
                        If Not IsDBNull(.Item("DateCreated")) Then typETPreDeliveryConfirmationLine.DateCreated = CType(.Item("DateCreated"), Date)
                        typETPreDeliveryConfirmationLine.CreatedByID = CType(.Item("CreatedByID"), Int64)
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typETPreDeliveryConfirmationLine

    End Function

    ''' <summary>
    '''     UPDATES THE PreDeliveryConfirmationLine LINE TABLE
    ''' </summary>
    ''' <param name="typTMS_PreDeliveryConfirmationLine">Typed Entity ClsTcnst_PreDeliveryConfirmationLine</param>
    ''' <param name="typConnection">My Typed ClsConnectionVars</param>
    ''' <param name="IsInTransaction">Use FALSE to only let the function handle all Tansactions</param>
    ''' <returns>Boolean showing success</returns>
    Public Shared Function UpdateTMS_PreDeliveryConfirmationLine(ByVal typTMS_PreDeliveryConfirmationLine As LANTAVIA.Entities.cls_TMS_PreDeliveryConfirmationLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal IsInTransaction As Boolean) As Boolean

        Dim sSQL As String = ""
        Dim booResult As Boolean = False

        Try

            sSQL = ""
            ' With IsInTransaction True the caller owns begin and commit, and this method only
            ' executes the statement.
            If IsInTransaction = False Then typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_TMS_PreDeliveryConfirmationLine(typTMS_PreDeliveryConfirmationLine, typConnection)

            ' The SQL comes from GetSQL_Update, so if building it failed this executes the
            ' LogCriticalError statement instead.
            booResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If IsInTransaction = False Then
                ' Commit is attempted only after a successful execute, and a failed commit turns
                ' the result to False.
                If booResult = True Then booResult = typConnection.dbcConnector.CommitTransaction()
            End If

            ' A False result from either the execute or the commit rolls back, reports the
            ' connector's stored exception, and then clears it so a later failure does not report
            ' the same exception again.
            If booResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception

            ' On an exception the rollback happens only when this method opened the transaction.
            If IsInTransaction = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return booResult

    End Function

    ''' <summary>
    '''     INSERTS IN THE DB THE ENTITY OBJECT
    ''' </summary>
    ''' <param name="typTMS_PreDeliveryConfirmationLine">THE TENTITY.PreDeliveryConfirmationLine OBJECT</param>
    ''' <param name="typConnection">The ClsConnection object</param>
    ''' <param name="IsInTransaction">Use FALSE to let the function handle all Transactions</param>
    ''' <returns>SUCCESS=TRUE/FAIL=FALSE VALUE</returns>
    Public Shared Function InsertTMS_PreDeliveryConfirmationLine(ByVal typTMS_PreDeliveryConfirmationLine As LANTAVIA.Entities.cls_TMS_PreDeliveryConfirmationLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal IsInTransaction As Boolean) As Boolean

        Dim sSQL As String = ""
        Dim booResult As Boolean = False

        Try

            sSQL = ""
            If IsInTransaction = False Then typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_TMS_PreDeliveryConfirmationLine(typTMS_PreDeliveryConfirmationLine, typConnection)

            booResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The identity value is read right after execution and before the commit, on the same
            ' connector, and is written into the entity's ID.
            typTMS_PreDeliveryConfirmationLine.ID = typConnection.dbcConnector.Identity()
            If IsInTransaction = False Then
                ' Commit is attempted only when the insert succeeded, and its result replaces
                ' booResult.
                If booResult = True Then booResult = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Same failure path as the update: roll back, report the connector's stored exception,
            ' then clear it.
            If booResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            If IsInTransaction = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return booResult

    End Function

    ''' <summary>
    '''     THIS FUNCTION gets the SQL STRING that INSERTS IN THE DB
    '''     THE ENTITY OBJECT
    ''' </summary>
    ''' <param name="typTMS_PreDeliveryConfirmationLine">The Typed TENTITY.PreDeliveryConfirmationLine Object</param>
    ''' <param name="typConnection">The ClsConnectionvar object</param>
    ''' <returns>The SQL INSERT String</returns>
    Public Shared Function GetSQL_Insert_TMS_PreDeliveryConfirmationLine(ByVal typTMS_PreDeliveryConfirmationLine As LANTAVIA.Entities.cls_TMS_PreDeliveryConfirmationLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""
        Try

            With typTMS_PreDeliveryConfirmationLine
                ' ID is left out of the column list, so the database assigns it and
                ' InsertTMS_PreDeliveryConfirmationLine reads it back afterwards.
                sSQL = " INSERT INTO [TMS_PreDeliveryConfirmationLine] "
                sSQL += " ( "
                sSQL += "  [PreDeliveryConfirmationID] "
                sSQL += ", [ReferenceTableTypeID] "
                sSQL += ", [ReferenceTableID] "
                sSQL += ", [ConfirmResultID] "
                sSQL += ", [AttemptNumber] "
                sSQL += ", [Notes] "
                sSQL += ", [ConfirmedDeliveryDate] "
                sSQL += ", [DateCreated] "
                sSQL += ", [CreatedByID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' Numeric values are inserted as literals via CStr. For example,
                ' PreDeliveryConfirmationID 12, ReferenceTableTypeID 3, ReferenceTableID 450,
                ' ConfirmResultID 2 and AttemptNumber 1 produce "VALUES ( 12, 3, 450, 2, 1, ..."
                ' followed by the text, date, GETDATE() and user parts.
                sSQL += "  " & CStr(.PreDeliveryConfirmationID)
                sSQL += ", " & CStr(.ReferenceTableTypeID)
                sSQL += ", " & CStr(.ReferenceTableID)
                sSQL += ", " & CStr(.ConfirmResultID)
                sSQL += ", " & CStr(.AttemptNumber)
                ' Text and dates are formatted by the connector's Str2SQL and Date2SQL, not by
                ' this class.
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.ConfirmedDeliveryDate)
                ' DateCreated is set by the server clock, and CreatedByID comes from the handler's
                ' current UserID; the entity's own DateCreated and CreatedByID are ignored.
                sSQL += ", GETDATE() "
                sSQL += ", " & typConnection.chlHandler.UserID
                sSQL += " ) "
            End With

        Catch ex As Exception
            ' On any error the caller receives an EXEC LogCriticalError statement naming this
            ' method instead of a partly built INSERT, so executing the result logs the failure
            ' rather than running half a statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    '''     THIS FUNCTION gets the SQL STRING that UPDATES IN THE DB
    '''     THE ENTITY OBJECT
    ''' </summary>
    ''' <param name="typTMS_PreDeliveryConfirmationLine">The Typed TENTITY.PreDeliveryConfirmationLine Object</param>
    ''' <param name="typConnection">The ClsConnectionvar object</param>
    ''' <returns>The SQL UPDATE String</returns>
    Public Shared Function GetSQL_Update_TMS_PreDeliveryConfirmationLine(ByVal typTMS_PreDeliveryConfirmationLine As LANTAVIA.Entities.cls_TMS_PreDeliveryConfirmationLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""
        Try

            With typTMS_PreDeliveryConfirmationLine
                ' Every column is rewritten except DateCreated and CreatedByID, which keep the
                ' values stored when the row was inserted, whatever the entity holds.
                sSQL = " UPDATE [TMS_PreDeliveryConfirmationLine] "
                sSQL += " SET "
                sSQL += "  [PreDeliveryConfirmationID] = " & CStr(.PreDeliveryConfirmationID)
                sSQL += ", [ReferenceTableTypeID] = " & CStr(.ReferenceTableTypeID)
                sSQL += ", [ReferenceTableID] = " & CStr(.ReferenceTableID)
                sSQL += ", [ConfirmResultID] = " & CStr(.ConfirmResultID)
                sSQL += ", [AttemptNumber] = " & CStr(.AttemptNumber)
                sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", [ConfirmedDeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.ConfirmedDeliveryDate)
                ' The row is chosen only by the entity's ID, so an entity that was never inserted
                ' or loaded matches whatever row has its default ID value, usually none.
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)
            End With

        Catch ex As Exception
            ' As with the insert, a failure yields the logging statement in place of the UPDATE
            ' text.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    '''     DELETES THE ENTITY OBJECT IN THE DB
    ''' </summary>
    ''' <param name="typTMS_PreDeliveryConfirmationLine">The Typed TMS_PreDeliveryConfirmationLine Object</param>
    ''' <param name="typConnection">The CLsConnectionVars connection object</param>
    ''' <returns>The SQL DELETE STring</returns>
    Public Shared Function GetSQL_Delete_TMS_PreDeliveryConfirmationLine(ByVal typTMS_PreDeliveryConfirmationLine As LANTAVIA.Entities.cls_TMS_PreDeliveryConfirmationLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""
        Try

            ' This only builds the DELETE text for a single ID; the caller must execute it.
            sSQL = " DELETE [TMS_PreDeliveryConfirmationLine] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & CStr(typTMS_PreDeliveryConfirmationLine.ID)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds the SELECT used by the read methods; the column list matches the names that
    ''' Populate_TMS_PreDeliveryConfirmationLine reads.
    ''' </summary>
    Public Shared Function GetSQL_TMS_PreDeliveryConfirmationLine(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [PreDeliveryConfirmationID] "
            sSQL += ", [ReferenceTableTypeID] "
            sSQL += ", [ReferenceTableID] "
            sSQL += ", [ConfirmResultID] "
            sSQL += ", [AttemptNumber] "
            sSQL += ", [Notes] "
            sSQL += ", [ConfirmedDeliveryDate] "
            sSQL += ", [DateCreated] "
            sSQL += ", [CreatedByID] "
            sSQL += " FROM [TMS_PreDeliveryConfirmationLine] "
            ' sCondition is appended verbatim with no separator, so it must begin with a space and
            ' a keyword, such as " WHERE [ID] = 7"; an empty string selects every row.
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    Public Shared Function GetTMS_PreDeliveryConfirmationLine(ByVal lTMS_PreDeliveryConfirmationLineID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_PreDeliveryConfirmationLine

        Dim typETMS_PreDeliveryConfirmationLine As New LANTAVIA.Entities.cls_TMS_PreDeliveryConfirmationLine
        Try

            ' The ID becomes a clause, for example 42 gives " WHERE [ID] = 42", and the string
            ' overload below does the query.
            typETMS_PreDeliveryConfirmationLine = GetTMS_PreDeliveryConfirmationLine(" WHERE [ID] = " & CStr(lTMS_PreDeliveryConfirmationLineID), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typETMS_PreDeliveryConfirmationLine

    End Function

    Public Shared Function GetTMS_PreDeliveryConfirmationLine(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_PreDeliveryConfirmationLine

        Dim typETMS_PreDeliveryConfirmationLine As New LANTAVIA.Entities.cls_TMS_PreDeliveryConfirmationLine
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_PreDeliveryConfirmationLine(typConnection, sSearchClause)
            ' Only row 0 of the result is mapped, so a clause that matches several rows returns
            ' just the first, and one that matches none returns a default entity.
            typETMS_PreDeliveryConfirmationLine = Populate_TMS_PreDeliveryConfirmationLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typETMS_PreDeliveryConfirmationLine

    End Function

    Public Shared Function GetLines(ByVal lPreDeliveryConfirmationID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_TMS_PreDeliveryConfirmationLine)

        Dim lstTMS_PreDeliveryConfirmationLine As New List(Of LANTAVIA.Entities.cls_TMS_PreDeliveryConfirmationLine)
        Try

            ' Example: 15 becomes " WHERE PreDeliveryConfirmationID = 15", giving every line of
            ' that confirmation.
            lstTMS_PreDeliveryConfirmationLine = GetLines(" WHERE PreDeliveryConfirmationID = " & CStr(lPreDeliveryConfirmationID), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return lstTMS_PreDeliveryConfirmationLine

    End Function

    ''' <summary>
    ''' Runs one query and maps every row into its own entity, in the order the database returns
    ''' them.
    ''' </summary>
    Public Shared Function GetLines(ByVal sWhere As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_TMS_PreDeliveryConfirmationLine)

        Dim lstTMS_PreDeliveryConfirmationLine As New List(Of LANTAVIA.Entities.cls_TMS_PreDeliveryConfirmationLine)
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_PreDeliveryConfirmationLine(typConnection, sWhere)
            Dim dtsETMS_PreDeliveryConfirmation As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' An empty result has zero rows, so the loop is skipped and an empty list is returned.
            ' If a row fails inside Populate, that row's default or partial entity is still added
            ' to the list.
            For iRow As Integer = 0 To dtsETMS_PreDeliveryConfirmation.Tables(0).Rows.Count - 1
                Dim typETMS_PreDeliveryConfirmationLine As LANTAVIA.Entities.cls_TMS_PreDeliveryConfirmationLine = Populate_TMS_PreDeliveryConfirmationLine(dtsETMS_PreDeliveryConfirmation, typConnection, iRow)
                lstTMS_PreDeliveryConfirmationLine.Add(typETMS_PreDeliveryConfirmationLine)
            Next

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return lstTMS_PreDeliveryConfirmationLine

    End Function

    ''' <summary>
    ''' Returns the highest attempt number recorded for one referenced record and passes that
    ''' attempt's ConfirmedDeliveryDate back through dteConfirmedDeliveryDate.
    ''' </summary>
    Public Shared Function GetPreDeliveryAttempts(ByVal lTableTypeID As Long, ByVal lReferenceTableID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByRef dteConfirmedDeliveryDate As Date) As Integer

        ' Starts at 1, so when there are no rows, or the query reports an error, the result is 1
        ' and dteConfirmedDeliveryDate keeps whatever the caller passed in.
        Dim iAttemptNumber As Integer = 1

        Try

            Dim sSql As String = ""
            ' ISNULL maps a null AttemptNumber to 0, so such a row can return 0.
            sSql = "SELECT ISNULL(AttemptNumber,0) as AttemptNumber, ConfirmedDeliveryDate FROM TMS_PreDeliveryConfirmationLine WHERE "
            sSql += " ReferenceTableTypeID = " & CStr(lTableTypeID)
            sSql += " AND ReferenceTableID = " & CStr(lReferenceTableID)
            ' The descending order puts the highest attempt in row 0. For example, attempts 1, 2
            ' and 3 return 3 together with attempt 3's date.
            sSql += " ORDER BY AttemptNumber DESC"

            Dim dtsAttempt As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSql)
            Dim eError As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsAttempt)
            ' Only NoErrorOrTrue reads the row; an ErrorOccurred state is not passed to the
            ' handler here and simply leaves the default.
            If eError = LANTAVIA.Enums.TrueFalseErrorType.NoErrorOrTrue Then

                iAttemptNumber = CInt(dtsAttempt.Tables(0).Rows(0).Item("AttemptNumber"))
                ' CDate throws on a null date; the attempt number is already assigned by then, so
                ' it is still returned while the ByRef date keeps its incoming value and the error
                ' is reported.
                dteConfirmedDeliveryDate = CDate(dtsAttempt.Tables(0).Rows(0).Item("ConfirmedDeliveryDate"))

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return iAttemptNumber

    End Function


End Class
