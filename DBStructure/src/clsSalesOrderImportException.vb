' Maps rows of the SalesOrderImportExceptions table to and from cls_SalesOrderImportExceptions
' entities. The GetSQL_ functions only build SQL text. Insert, Update, Get and PopulateAll run
' that text through typConnection.dbcConnector and pass the returned DataSet to
' Populate_SalesOrderImportExceptions. SaveSalesOrderImportExceptions stamps the parent order's ID
' on each child and then inserts it, so the order must already have its ID. Errors go to
' typConnection.chlHandler.Err_Handler and are never rethrown, so callers get a default entity,
' False or True instead of an exception.
Imports CentralHandlerLibrary
Imports LANTAVIA

Public Class clsSalesOrderImportException
#Region " Constructors "

#End Region

#Region " Populate From DB "

    ''' <summary>
    ''' Reads row lRow of the first table into a new entity. If the DataSet is empty or its check
    ''' fails, the entity comes back with default values. If a cast throws, the handler is called
    ''' and the partly filled entity is still returned.
    ''' </summary>
    Public Shared Function Populate_SalesOrderImportExceptions(dtsDataset As DataSet, typConnection As Interfaces.IConnectionVars,
                                                   Optional lRow As Long = 0) As Entities.cls_SalesOrderImportExceptions
        Dim typNew = New Entities.cls_SalesOrderImportExceptions
        Try
            Dim enmIsEmpty As Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case enmIsEmpty
                Case Enums.TrueFalseErrorType.Failure
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Enums.TrueFalseErrorType.True
                Case Enums.TrueFalseErrorType.False
                    ' The caller must keep lRow within the first table's row count. An index past
                    ' the end throws and is caught below.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typNew.ID = .Item("ID")
                        typNew.SalesOrderID = .Item("SalesOrderID")
                        ' The text columns use ToString, so a DBNull becomes an empty string. ID,
                        ' SalesOrderID, the type ID and IsExceptionCleared are assigned directly
                        ' and throw on DBNull.
                        typNew.RawDataLine = .Item("RawDataLine").ToString
                        typNew.ErrorMessage = .Item("ErrorMessage").ToString
                        typNew.FileName = .Item("FileName").ToString
                        typNew.SalesOrderImportExceptionTypeID = .Item("SalesOrderImportExceptionTypeID")

                        ' A NULL LogWhen leaves the entity's LogWhen at its default value rather
                        ' than failing.
                        If IsDBNull(.Item("LogWhen")) = False Then
                            typNew.LogWhen = CDate(.Item("LogWhen"))
                        End If
                        typNew.IsExceptionCleared = .Item("IsExceptionCleared")
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typNew
    End Function

#End Region ' Populate From DB

#Region " Update Functions "

    ''' <summary>
    ''' Runs the UPDATE text from GetSQL_Update_SalesOrderImportExceptions, matched on the entity's
    ''' ID. The result is False if ExecSQL fails or anything throws, because ok starts as False.
    ''' </summary>
    Public Shared Function UpdateSalesOrderImportExceptions(typSalesOrderImportException As Entities.cls_SalesOrderImportExceptions, typConnection As Interfaces.IConnectionVars) As Boolean
        Dim ok As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_SalesOrderImportExceptions(typSalesOrderImportException, typConnection)
            ok = typConnection.dbcConnector.ExecSQL(sSQL)
            If ok = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ok
    End Function

    ''' <summary>
    ''' Inserts one entity as a new row and returns ExecSQL's result. It returns False on an error
    ''' that is caught.
    ''' </summary>
    Public Shared Function InsertSalesOrderImportExceptions(typSalesOrderImportExceptions As Entities.cls_SalesOrderImportExceptions, typConnection As Interfaces.IConnectionVars) As Boolean
        Dim ok As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_SalesOrderImportExceptions(typSalesOrderImportExceptions, typConnection)
            ok = typConnection.dbcConnector.ExecSQL(sSQL)
            If ok = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ok
    End Function


    ''' <summary>
    ''' The column list leaves out [ID], so the entity's ID is never written by the insert. Strings
    ''' go through Str2SQL and LogWhen through Date2SQL. The numeric and flag values are
    ''' concatenated as they stand.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SalesOrderImportExceptions(
                                                  typSalesOrderImportExceptions As Entities.cls_SalesOrderImportExceptions,
                                                  typConnection As Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typSalesOrderImportExceptions
                sSQL = " INSERT INTO [SalesOrderImportExceptions] "
                sSQL &= " ( "
                sSQL &= "  [SalesOrderID] "
                sSQL &= ", [RawDataLine] "
                sSQL &= ", [ErrorMessage] "
                sSQL &= ", [FileName] "
                sSQL &= ", [LogWhen] "
                sSQL &= ", [SalesOrderImportExceptionTypeID] "
                sSQL &= ", [IsExceptionCleared] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .SalesOrderID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.RawDataLine)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FileName)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LogWhen)
                sSQL &= ", " & .SalesOrderImportExceptionTypeID
                sSQL &= ", " & .IsExceptionCleared
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' If building the statement throws, the caller receives an EXEC LogCriticalError
            ' statement naming this method instead of the INSERT. ExecSQL then runs that statement
            ' rather than empty text.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Writes every column except ID, with WHERE [ID] = entity ID. An entity with ID 7 updates only
    ''' the row whose [ID] is 7.
    ''' </summary>
    Public Shared Function GetSQL_Update_SalesOrderImportExceptions(
                                                  typSalesOrderImportExceptions As Entities.cls_SalesOrderImportExceptions,
                                                  typConnection As Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typSalesOrderImportExceptions
                sSQL = " UPDATE [SalesOrderImportExceptions] "
                sSQL &= " SET "
                sSQL &= "  [SalesOrderID] = " & .SalesOrderID
                sSQL &= ", [RawDataLine] = " & typConnection.dbcConnector.Str2SQL(.RawDataLine)
                sSQL &= ", [ErrorMessage] = " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
                sSQL &= ", [FileName] = " & typConnection.dbcConnector.Str2SQL(.FileName)
                sSQL &= ", [LogWhen] = " & typConnection.dbcConnector.Date2SQL(.LogWhen)
                sSQL &= ", [SalesOrderImportExceptionTypeID] = " & .SalesOrderImportExceptionTypeID
                sSQL &= ", [IsExceptionCleared] = " & .IsExceptionCleared
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the DELETE text; nothing in this class executes it. The result has the form "
    ''' DELETE [SalesOrderImportExceptions]  WHERE  [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_Delete_SalesOrderImportExceptions(typSalesOrderImportExceptions As Entities.cls_SalesOrderImportExceptions,
                                                typConnection As Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [SalesOrderImportExceptions] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typSalesOrderImportExceptions.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must begin with a space or a
    ''' leading " WHERE". With the default empty condition, every row of the table is selected.
    ''' </summary>
    Public Shared Function GetSQL_SalesOrderImportExceptions(typConnection As Interfaces.IConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [SalesOrderID] "
            sSQL &= ", [RawDataLine] "
            sSQL &= ", [ErrorMessage] "
            sSQL &= ", [FileName] "
            sSQL &= ", [LogWhen] "
            sSQL &= ", [SalesOrderImportExceptionTypeID] "
            sSQL &= ", [IsExceptionCleared] "
            sSQL &= " FROM [SalesOrderImportExceptions] "
            ' For example, " WHERE [ID] = 5" gives "... FROM [SalesOrderImportExceptions]  WHERE
            ' [ID] = 5". The column order matches what Populate_SalesOrderImportExceptions reads
            ' by name.
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds text that marks every exception of one sales order as cleared in a single statement.
    ''' For lSalesOrderID 42 it yields " UPDATE [SalesOrderImportExceptions]  SET
    ''' [IsExceptionCleared] = 1 WHERE  [SalesOrderID]  = 42". The caller must execute it.
    ''' </summary>
    Public Shared Function GetSQL_Update_SalesOrderImportExceptions_ClearAllBySalesOrderID(lSalesOrderID As Long, typConnection As Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE [SalesOrderImportExceptions] "
            sSQL &= " SET "
            sSQL &= " [IsExceptionCleared] = " & 1
            sSQL &= " WHERE "
            sSQL &= " [SalesOrderID] "
            sSQL &= " = "
            sSQL &= lSalesOrderID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region ' Update Functions

#Region " Get Single "

    ''' <summary>
    ''' Turns the ID into a WHERE clause and delegates to the string overload.
    ''' </summary>
    Public Shared Function GetSalesOrderImportExceptions(ByVal lSalesOrderImportExceptionsID As Long, ByVal typConnection As Interfaces.IConnectionVars) As Entities.cls_SalesOrderImportExceptions
        Dim typSalesOrderImportException As New Entities.cls_SalesOrderImportExceptions
        Try
            typSalesOrderImportException = GetSalesOrderImportExceptions(" WHERE [ID] = " & lSalesOrderImportExceptionsID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSalesOrderImportException
    End Function

    ''' <summary>
    ''' Only row 0 of the result is mapped. If the clause matches several rows, the first one
    ''' returned wins; if none match, a default entity comes back.
    ''' </summary>
    Public Shared Function GetSalesOrderImportExceptions(ByVal sSearchClause As String, ByVal typConnection As Interfaces.IConnectionVars) As Entities.cls_SalesOrderImportExceptions
        Dim typSalesOrderImportException As New Entities.cls_SalesOrderImportExceptions
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_SalesOrderImportExceptions(typConnection, sSearchClause)
            typSalesOrderImportException = Populate_SalesOrderImportExceptions(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSalesOrderImportException
    End Function

    ''' <summary>
    ''' Each child's SalesOrderID is overwritten with the parent's ID before its insert. A zero or
    ''' unsaved parent ID is written to every child as it is.
    ''' </summary>
    Public Shared Sub SaveSalesOrderImportExceptions(typSalesOrder As Entities.cls_SalesOrder, typConnection As Interfaces.IConnectionVars)
        Try
            For Each typImportException As Entities.cls_SalesOrderImportExceptions In typSalesOrder.SalesOrderImportExceptions
                typImportException.SalesOrderID = typSalesOrder.ID
                ' The Boolean result is ignored, so a failed insert only reaches the handler and
                ' the loop goes on. An exception, however, ends the loop, and the remaining
                ' children are not inserted.
                InsertSalesOrderImportExceptions(typImportException, typConnection)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Queries CustomerOrderImportExceptions for any row of this CustomerOrderID whose
    ''' IsExceptionCleared is 0. TOP 1 is enough because only existence matters.
    ''' </summary>
    Public Shared Function IsExistExceptions(lCustomerOrderID As Long, typConnection As Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT TOP 1 ID FROM CustomerOrderImportExceptions "
            sSQL &= " WHERE CustomerOrderID = " & lCustomerOrderID
            sSQL &= " AND IsExceptionCleared = " & 0

            Dim dtsDataset As DataSet
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim enmIsEmpty As Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' DatasetIsEmpty returning False means a row was found, so the method answers True;
            ' True means none were found, so it answers False.
            Select Case enmIsEmpty
                Case Enums.TrueFalseErrorType.Failure
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Enums.TrueFalseErrorType.False
                    Return True
                Case Enums.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached after a failed emptiness check or a caught exception, so any error reports that
        ' exceptions exist.
        Return True
    End Function

    ''' <summary>
    ''' Works like IsExistExceptions but only counts uncleared rows of the receiver-address
    ''' exception type. It also returns True on any error.
    ''' </summary>
    Public Shared Function IsExistAddressExceptions(lCustomerOrderID As Long, typConnection As Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            ' The type ID is looked up by code through clsParamVar and converted with Val. A
            ' non-numeric or missing value becomes 0, and the query then filters on type 0.
            Dim lExceptionTypeID As Long = Val(clsParamVar.GetValue(typConnection, "CUSTOMER_ORDER_IMPORT_EXCEPTION_TYPE", Enums.ReturnTypes.Code, "RECEIVER_ADDRESS_EXCEPTION", Enums.ReturnTypes.ID, False, False))
            sSQL = "SELECT TOP 1 ID FROM CustomerOrderImportExceptions "
            sSQL &= " WHERE CustomerOrderID = " & lCustomerOrderID
            sSQL &= " AND CustomerOrderImportExceptionTypeID = " & lExceptionTypeID
            sSQL &= " AND IsExceptionCleared = " & 0

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim enmIsEmpty As Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case enmIsEmpty
                Case Enums.TrueFalseErrorType.Failure
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Enums.TrueFalseErrorType.False
                    Return True
                Case Enums.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Loads every exception row of typSalesOrder.ID and appends each one to the order's
    ''' collection. The collection is not cleared first, so calling this twice adds the same rows
    ''' twice.
    ''' </summary>
    Public Shared Sub PopulateAllSalesOrderImportExceptions(typConnection As Interfaces.IConnectionVars, typSalesOrder As Entities.cls_SalesOrder)
        Try
            Dim sSQL = ""
            sSQL = GetSQL_SalesOrderImportExceptions(typConnection, " WHERE SalesOrderID = " & typSalesOrder.ID)

            Dim dtsDataset As DataSet
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim enmIsEmpty As Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case enmIsEmpty
                Case Enums.TrueFalseErrorType.Failure
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' On failure the handler is called and nothing is added to the collection.
                    Exit Sub

                ' The empty case shares the row loop, which adds nothing when the first table has
                ' no rows.
                Case Else
                    Dim iRow As Integer
                    For iRow = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        ' The same DataSet is passed with each row index. Populate re-checks
                        ' emptiness on every call and maps only the row at iRow.
                        typSalesOrder.SalesOrderImportExceptions.Add(Populate_SalesOrderImportExceptions(dtsDataset, typConnection, iRow))
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region
End Class
