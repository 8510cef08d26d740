' Maps rows of the SupportIncidentDetail table to cls_SupportIncidentDetail objects and back,
' building every statement as concatenated SQL text. Reads go from GetSupportIncidentDetail by ID
' to GetSupportIncidentDetail by clause, then GetSQL_SupportIncidentDetail, then
' dbcConnector.GetDataSet, and end in Populate_SupportIncidentDetail. Writes go through
' InsertSupportIncidentDetail and UpdateSupportIncidentDetail, which take SQL from the GetSQL_
' builders and run it with ExecTransaction, opening and committing their own transaction unless
' bWithinTxn says the caller already holds one. Failures are passed to typConnection.chlHandler
' rather than rethrown, so callers see a default object, False, or a LogCriticalError statement.
' The delete builder only returns SQL; nothing here runs it.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports DBConnector
Imports CommonLibrary.CommonModule
Imports ClientSpecificInterface
''' <summary>
''' Every member is Shared and the class keeps no fields, so each call gets its connector and error
''' handler only through the IConnectionVars argument.
''' </summary>
Public Class clsSupportIncidentDetail


#Region "General CRUD"

#Region "Populate"
    ''' <summary>
    ''' Fills a new entity from row lRow of the first table; the default of 0 takes the first row.
    ''' DatasetIsEmpty is three-way and the True (empty) case has no branch, so an empty dataset
    ''' returns a blank entity without reporting anything.
    ''' </summary>
    Public Shared Function Populate_SupportIncidentDetail(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_SupportIncidentDetail
        Dim typNewEntry As New cls_SupportIncidentDetail
        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False

                    ' CInt turns the Long index into an Integer; an index past Int32 range or past
                    ' the last row throws, and the Catch below returns whatever was filled before
                    ' that point.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' Only the date columns are guarded with IsDBNull; string columns use
                        ' ToString, so a DBNull there becomes an empty string, and the other
                        ' columns are assigned as they come.
                        typNewEntry.ID = .Item("ID")
                        typNewEntry.SupportNotesID = .Item("SupportNotesID")
                        typNewEntry.ProductID = .Item("ProductID")
                        typNewEntry.Comp_ProductID = .Item("Comp_ProductID")
                        typNewEntry.BatchSerialID = .Item("BatchSerialID")
                        typNewEntry.BatchSerial = .Item("BatchSerial").ToString
                        typNewEntry.Comp_BatchSerialID = .Item("Comp_BatchSerialID")
                        typNewEntry.Comp_BatchSerial = .Item("Comp_BatchSerial").ToString
                        ' A null date leaves the property at whatever value a new
                        ' cls_SupportIncidentDetail starts with.
                        If Not IsDBNull(.Item("UseByDate")) Then typNewEntry.UseByDate = .Item("UseByDate")
                        If Not IsDBNull(.Item("Comp_UseByDate")) Then typNewEntry.Comp_UseByDate = .Item("Comp_UseByDate")
                        If Not IsDBNull(.Item("MFGDate")) Then typNewEntry.MFGDate = .Item("MFGDate")
                        If Not IsDBNull(.Item("Comp_MFGDate")) Then typNewEntry.Comp_MFGDate = .Item("Comp_MFGDate")
                        typNewEntry.Notes = .Item("Notes").ToString
                        typNewEntry.DetailHistory = .Item("DetailHistory").ToString
                        If Not IsDBNull(.Item("TimeReceived")) Then typNewEntry.TimeReceived = .Item("TimeReceived")
                        typNewEntry.IncidentNumber = .Item("IncidentNumber").ToString
                        typNewEntry.ProgressionStatusID = .Item("ProgressionStatusID")
                        typNewEntry.SupplierID = .Item("SupplierID")
                        ' The IssueTypeID property maps to the ClassID column, here and in the
                        ' insert and update builders.
                        typNewEntry.IssueTypeID = .Item("ClassID")
                        typNewEntry.IssueRelatedToEnum = .Item("IssueRelatedToEnum")
                        typNewEntry.ProductCode = .Item("ProductCode")
                        typNewEntry.ProductDesc = .Item("ProductDesc")
                        typNewEntry.Comp_ProductCode = .Item("Comp_ProductCode")
                        typNewEntry.Comp_ProductDesc = .Item("Comp_ProductDesc")

                    End With
            End Select


        Catch ex As Exception
            ' An exception partway through the With block leaves the earlier fields set, so the
            ' returned object can be partly filled.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typNewEntry

    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Returns True only when the statement runs and, if this call owns the transaction, the commit
    ''' also succeeds. With bWithinTxn True the caller must already have begun the transaction and
    ''' is left to commit or roll back.
    ''' </summary>
    Public Shared Function UpdateSupportIncidentDetail(ByVal typSupportIncidentDetail As cls_SupportIncidentDetail, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

        Dim bResult As Boolean = False

        Try
            Dim sSQL As String = ""

            'If the BeginTransaction fails, exit the function with a false return value
            If Not bWithinTxn AndAlso Not typConnection.dbcConnector.BeginTransaction() Then
                ' Exit Try skips straight to the Return with bResult still False; no error is
                ' reported in this case.
                Exit Try
            End If

            'Need to add the update statement into its own string for complex classes
            sSQL = GetSQL_Update_SupportIncidentDetail(typSupportIncidentDetail, typConnection)

            'Keep in mind that executing the ExecSQL here as opposed to tacking it onto the main SQL statement
            Dim bTxnResult As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Inside a caller's transaction nothing is committed or rolled back here, and a failed
            ' execution only comes back as False without a handler call.
            If Not bWithinTxn Then

                'Commit the change if the statement was successful
                If bTxnResult Then
                    ' The commit result replaces the execution result, so a failed commit falls
                    ' into the rollback branch below just like a failed statement.
                    bTxnResult = typConnection.dbcConnector.CommitTransaction()
                    'If the transaction failed, roll back and log an error
                End If

                ' Reached either when ExecTransaction failed or when CommitTransaction failed, and
                ' in both cases the error is taken from the connector rather than from an
                ' exception.
                If Not bTxnResult Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

            End If

            bResult = bTxnResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        'Return the results of the whole function.
        Return bResult

    End Function
#End Region

#Region "Insert"
    ''' <summary>
    ''' Same transaction handling as the update: it builds the INSERT, runs it, and commits or rolls
    ''' back only when bWithinTxn is False. The ID column is not in the insert, so no value is
    ''' supplied for it.
    ''' </summary>
    Public Shared Function InsertSupportIncidentDetail(ByVal typSupportIncidentDetail As cls_SupportIncidentDetail, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

        Dim bResult As Boolean = False

        Try
            Dim sSQL As String = ""

            'If the BeginTransaction fails, exit the function with a false return value
            If Not bWithinTxn AndAlso Not typConnection.dbcConnector.BeginTransaction() Then
                Exit Try
            End If

            'Need to add the insert statement into its own string for complex classes
            sSQL = GetSQL_Insert_SupportIncidentDetail(typSupportIncidentDetail, typConnection)

            'Keep in mind that executing the ExecSQL here as opposed to tacking it onto the main SQL statement
            Dim bTxnResult As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bWithinTxn Then
                'Commit the change if the statement was successful
                If bTxnResult Then
                    ' As in the update, a failed commit turns the result False and triggers the
                    ' rollback and error report below.
                    bTxnResult = typConnection.dbcConnector.CommitTransaction()
                    'If the transaction failed, roll back and log an error
                End If
                If Not bTxnResult Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

            bResult = bTxnResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        'Return the results of the whole function.
        Return bResult

    End Function
#End Region

#Region "SQL - Insert"
    ''' <summary>
    ''' Builds one INSERT whose 23 column names and 23 values must stay in the same order; adding a
    ''' field means adding it to both lists at matching positions.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SupportIncidentDetail(ByVal typSupportIncidentDetail As cls_SupportIncidentDetail, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typSupportIncidentDetail

                sSQL = " INSERT INTO [SupportIncidentDetail] "
                sSQL &= " ( "
                sSQL &= "  [SupportNotesID] "
                sSQL &= ", [ProductID] "
                sSQL &= ", [BatchSerialID]"
                sSQL &= ", [BatchSerial] "
                sSQL &= ", [UseByDate] "
                sSQL &= ", [MFGDate] "
                sSQL &= ", [Notes] "
                sSQL &= ", [DetailHistory] "
                sSQL &= ", [TimeReceived] "
                sSQL &= ", [IncidentNumber] "
                sSQL &= ", [ProgressionStatusID] "
                sSQL &= ", [SupplierID] "
                sSQL &= ", [ClassID] "
                sSQL &= ", [IssueRelatedToEnum] "
                sSQL &= ", [Comp_ProductID] "
                sSQL &= ", [Comp_BatchSerialID] "
                sSQL &= ", [Comp_BatchSerial] "
                sSQL &= ", [Comp_UseByDate] "
                sSQL &= ", [Comp_MFGDate] "
                sSQL &= ", [Comp_ProductCode] "
                sSQL &= ", [Comp_ProductDesc] "
                sSQL &= ", [ProductCode] "
                sSQL &= ", [ProductDesc] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Numeric fields are concatenated as bare text, while strings and dates are
                ' formatted by Str2SQL and Date2SQL. For SupportNotesID 42 and ProductID 7 the
                ' values list begins "  42, 7".
                sSQL &= "  " & .SupportNotesID
                sSQL &= ", " & .ProductID
                sSQL &= ", " & .BatchSerialID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BatchSerial)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.MFGDate)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DetailHistory)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TimeReceived)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.IncidentNumber)
                sSQL &= ", " & .ProgressionStatusID
                sSQL &= ", " & .SupplierID
                sSQL &= ", " & .IssueTypeID
                ' CInt stores the enum as its integer value, which Populate reads back from the
                ' IssueRelatedToEnum column.
                sSQL &= ", " & CInt(.IssueRelatedToEnum)
                sSQL &= ", " & .Comp_ProductID
                sSQL &= " , " & .Comp_BatchSerialID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Comp_BatchSerial)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.Comp_UseByDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.Comp_MFGDate)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Comp_ProductCode)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Comp_ProductDesc)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ProductCode)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
                sSQL &= " ) "

            End With

        Catch ex As Exception
            ' On failure the builder returns an EXEC LogCriticalError statement carrying its own
            ' method name instead of an empty string, so a caller that runs the result executes
            ' that call, for example "EXEC LogCriticalError
            ' 'GetSQL_Insert_SupportIncidentDetail'".
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
#End Region

#Region "SQL - Update"
    ''' <summary>
    ''' Builds an update keyed on SupportNotesID rather than ID, so every row sharing that
    ''' SupportNotesID receives the same values. The result can hold two UPDATE statements in one
    ''' batch.
    ''' </summary>
    Public Shared Function GetSQL_Update_SupportIncidentDetail(ByVal typSupportIncidentDetail As cls_SupportIncidentDetail, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typSupportIncidentDetail

                ' DetailHistory is written only by this separate statement and never by the main
                ' UPDATE, so a blank or whitespace-only history such as "  " leaves the stored
                ' history unchanged. A Nothing value makes Trim throw and sends control to the
                ' Catch.
                If .DetailHistory.Trim <> "" Then
                    sSQL &= " UPDATE SupportIncidentDetail SET DetailHistory = " & typConnection.dbcConnector.Str2SQL(.DetailHistory) & " WHERE [SupportNotesID] = " & .SupportNotesID
                End If

                ' No semicolon separates the two statements; the leading space on each fragment
                ' keeps them apart in the batch.
                sSQL &= " UPDATE [SupportIncidentDetail] "
                sSQL &= " SET "
                sSQL &= "  [ProductID] = " & .ProductID
                sSQL &= ", [BatchSerialID] = " & .BatchSerialID
                sSQL &= ", [BatchSerial] = " & typConnection.dbcConnector.Str2SQL(.BatchSerial)
                sSQL &= ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL &= ", [MFGDate] = " & typConnection.dbcConnector.Date2SQL(.MFGDate)
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [TimeReceived] = " & typConnection.dbcConnector.Date2SQL(.TimeReceived)
                sSQL &= ", [IncidentNumber] = " & typConnection.dbcConnector.Str2SQL(.IncidentNumber)
                sSQL &= ", [ProgressionStatusID] = " & .ProgressionStatusID
                sSQL &= ", [SupplierID] = " & .SupplierID
                sSQL &= ", [ClassID] = " & .IssueTypeID
                sSQL &= ", [IssueRelatedToEnum] = " & CInt(.IssueRelatedToEnum)
                sSQL &= ", [Comp_ProductID] = " & .Comp_ProductID
                sSQL &= ", [Comp_BatchSerialID] = " & .Comp_BatchSerialID
                sSQL &= ", [Comp_BatchSerial] = " & typConnection.dbcConnector.Str2SQL(.Comp_BatchSerial)
                sSQL &= ", [Comp_UseByDate] = " & typConnection.dbcConnector.Date2SQL(.Comp_UseByDate)
                sSQL &= ", [Comp_MFGDate] = " & typConnection.dbcConnector.Date2SQL(.Comp_MFGDate)
                sSQL &= ", [Comp_ProductCode] = " & typConnection.dbcConnector.Str2SQL(.Comp_ProductCode)
                sSQL &= ", [Comp_ProductDesc] = " & typConnection.dbcConnector.Str2SQL(.Comp_ProductDesc)
                sSQL &= ", [ProductCode] = " & typConnection.dbcConnector.Str2SQL(.ProductCode)
                sSQL &= ", [ProductDesc] = " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
                sSQL &= " WHERE "
                ' Same key as the DetailHistory statement above, so both statements touch the same
                ' set of rows.
                sSQL &= "  [SupportNotesID] = " & .SupportNotesID

            End With

        Catch ex As Exception
            ' Failure yields the LogCriticalError call in place of the update, and
            ' UpdateSupportIncidentDetail then executes that instead.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
#End Region

#Region "SQL - Delete"
    ''' <summary>
    ''' Unlike the update, the delete is keyed on ID, so it removes exactly the row the entity was
    ''' loaded from.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SupportIncidentDetail(ByVal typSupportIncidentDetail As cls_SupportIncidentDetail, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [SupportIncidentDetail] "
            sSQL &= " WHERE "
            ' ID is concatenated directly; for ID 15 the text is " DELETE [SupportIncidentDetail]
            ' WHERE  [ID] = 15".
            sSQL &= " [ID] = " & typSupportIncidentDetail.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region

#Region "SQL - GET"

    ''' <summary>
    ''' Selects the same columns Populate reads, including ID, which the insert does not write. Any
    ''' column Populate reads must appear in this list or the Item lookup there throws.
    ''' </summary>
    Public Shared Function GetSQL_SupportIncidentDetail(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [SupportNotesID] "
            sSQL &= ", [ProductID] "
            sSQL &= ", [BatchSerialID] "
            sSQL &= ", [BatchSerial] "
            sSQL &= ", [UseByDate] "
            sSQL &= ", [MFGDate] "
            sSQL &= ", [Notes] "
            sSQL &= ", [DetailHistory] "
            sSQL &= ", [TimeReceived] "
            sSQL &= ", [IncidentNumber] "
            sSQL &= ", [ProgressionStatusID] "
            sSQL &= ", [SupplierID] "
            sSQL &= ", [ClassID] "
            sSQL &= ", [IssueRelatedToEnum] "
            sSQL &= ", [Comp_ProductID] "
            sSQL &= ", [Comp_BatchSerialID]"
            sSQL &= ", [Comp_BatchSerial] "
            sSQL &= ", [Comp_UseByDate] "
            sSQL &= ", [Comp_MFGDate] "
            sSQL &= ", [Comp_ProductCode] "
            sSQL &= ", [Comp_ProductDesc] "
            sSQL &= ", [ProductCode] "
            sSQL &= ", [ProductDesc] "
            sSQL &= " FROM [SupportIncidentDetail] "

            'If we have search criteria, add it
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates; for ID 15 the clause is " WHERE [ID] = 15".
    ''' </summary>
    Public Shared Function GetSupportIncidentDetail(ByVal lSupportIncidentDetailID As Long, ByVal typConnection As IConnectionVars) As cls_SupportIncidentDetail

        Dim typNewEntry As New cls_SupportIncidentDetail
        Try

            typNewEntry = GetSupportIncidentDetail(" WHERE [ID] = " & lSupportIncidentDetailID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typNewEntry

    End Function

    ''' <summary>
    ''' Only the first returned row is used, because Populate is called with its default index 0;
    ''' extra matches are ignored and no match gives a blank entity.
    ''' </summary>
    Public Shared Function GetSupportIncidentDetail(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_SupportIncidentDetail

        Dim typNewEntry As New cls_SupportIncidentDetail
        Try
            Dim sSQL As String = ""

            'Get the records SQL select statement for the support incident detail
            sSQL = GetSQL_SupportIncidentDetail(typConnection, sSearchClause)

            'Use the dbconnector to obtain the support incident detail table
            typNewEntry = Populate_SupportIncidentDetail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            ' Reports the failure and returns the entity as it stood, which is the blank one
            ' unless Populate had already returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typNewEntry

    End Function
#End Region

#End Region


End Class
