' Reads and writes TMS_ConsignmentPlanning tracking rows. It can also split a consignment into one
' TMS_CNItemLine per item, with its planning and manifest rows copied per item, and it can remove
' those item lines again. It also groups split rows back together for display and derives a short
' tracking description. The GetSQL_ functions only build SQL text. The Insert, Update and Get
' functions pass that text to the connector on the IConnectionVars argument and map results
' through Populate_TMS_ConsignmentPlanning. SplitConsignment checks that no item lines exist,
' creates them, then calls SplitTrackingRecords, which copies planning and manifest rows per item
' before deleting the unsplit ones, all in one transaction. Caught errors go to the connection's
' handler, and the function then returns False, an empty string, an empty list or a default
' object.
Imports CommonLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary

''' <summary>
''' All members are Shared and keep no state of their own. Every call takes the IConnectionVars
''' whose connector runs SQL and whose handler reports errors, so any open transaction belongs to
''' that connector, not to this class.
''' </summary>
Public Class clsConsignmentPlanning

    ''' <summary>
    ''' Maps row lRow (default 0) of the first table of dtsDataset into a new planning object. An
    ''' empty dataset yields the object with its default values. A connector error is reported and
    ''' also yields defaults. The lRow argument lets GetConsignmentPlanning reuse this method for
    ''' every row of one dataset.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentPlanning(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_ConsignmentPlanning
        Dim typTMS_ConsignmentPlanning As New cls_TMS_ConsignmentPlanning

        Try
            ' DatasetIsEmpty gives a three-way answer: True for no rows, Error when the connector
            ' failed, and the Else branch means at least one row exists.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                    'No records found
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    ' Only LastMovementDate and ActualArrivalTime are checked for DBNull below.
                    ' The other columns are read directly, so the query feeding this method must
                    ' return values for them.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typTMS_ConsignmentPlanning.ID = .Item("ID")
                        typTMS_ConsignmentPlanning.ConsignmentID = .Item("ConsignmentID")
                        typTMS_ConsignmentPlanning.StatusID = .Item("StatusID")
                        typTMS_ConsignmentPlanning.LocationReferenceTypeID = .Item("LocationReferenceTypeID")
                        typTMS_ConsignmentPlanning.LocationReferenceID = .Item("LocationReferenceID")
                        typTMS_ConsignmentPlanning.InProposedFlag = .Item("InProposedFlag")
                        typTMS_ConsignmentPlanning.OutProposedFlag = .Item("OutProposedFlag")
                        typTMS_ConsignmentPlanning.InActualFlag = .Item("InActualFlag")
                        typTMS_ConsignmentPlanning.OutActualFlag = .Item("OutActualFlag")
                        ' When the date is null the property keeps the value it has on a new
                        ' object.
                        If Not IsDBNull(.Item("LastMovementDate")) Then typTMS_ConsignmentPlanning.LastMovementDate = .Item("LastMovementDate")
                        typTMS_ConsignmentPlanning.CNItemLineID = .Item("CNItemLineID")
                        If Not IsDBNull(.Item("ActualArrivalTime")) Then typTMS_ConsignmentPlanning.ActualArrivalTime = .Item("ActualArrivalTime")
                        typTMS_ConsignmentPlanning.TransportPackageID = .Item("TransportPackageID")
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ConsignmentPlanning
    End Function

    ''' <summary>
    ''' Builds the UPDATE with GetSQL_Update_TMS_ConsignmentPlanning, without passing its optional
    ''' flag, so LastMovementDate is always stamped with the server time. Runs it with ExecSQL and
    ''' returns the connector's result; on False the connector's stored exception is sent to the
    ''' handler.
    ''' </summary>
    Public Shared Function UpdateTMS_ConsignmentPlanning(ByVal typTMS_ConsignmentPlanning As cls_TMS_ConsignmentPlanning, ByVal typConnection As IConnectionVars) As Boolean
        UpdateTMS_ConsignmentPlanning = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_TMS_ConsignmentPlanning(typTMS_ConsignmentPlanning, typConnection)

            UpdateTMS_ConsignmentPlanning = typConnection.dbcConnector.ExecSQL(sSQL)
            If UpdateTMS_ConsignmentPlanning = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the update: builds the INSERT text and runs it with ExecSQL rather than
    ''' ExecTransaction, unlike the split code further down. Returns False when execution fails or
    ''' an exception is caught.
    ''' </summary>
    Public Shared Function InsertTMS_ConsignmentPlanning(ByVal typTMS_ConsignmentPlanning As cls_TMS_ConsignmentPlanning, ByVal typConnection As IConnectionVars) As Boolean
        InsertTMS_ConsignmentPlanning = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TMS_ConsignmentPlanning(typTMS_ConsignmentPlanning, typConnection)

            InsertTMS_ConsignmentPlanning = typConnection.dbcConnector.ExecSQL(sSQL)
            If InsertTMS_ConsignmentPlanning = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds one INSERT for a planning object, without an ID column. Values are appended in the
    ''' same order as the column list, so both lists must be changed together when a column is added
    ''' or moved.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentPlanning(ByVal typTMS_ConsignmentPlanning As cls_TMS_ConsignmentPlanning, ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_TMS_ConsignmentPlanning = ""
        Try
            With typTMS_ConsignmentPlanning
                GetSQL_Insert_TMS_ConsignmentPlanning = " INSERT INTO [TMS_ConsignmentPlanning] "
                GetSQL_Insert_TMS_ConsignmentPlanning &= " ( "
                GetSQL_Insert_TMS_ConsignmentPlanning &= "  [ConsignmentID] "
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", [StatusID] "
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", [LocationReferenceTypeID] "
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", [LocationReferenceID] "
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", [InProposedFlag] "
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", [OutProposedFlag] "
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", [InActualFlag] "
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", [OutActualFlag] "
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", [LastMovementDate] "
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", [CNItemLineID] "
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", [ActualArrivalTime] "
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", [TransportPackageID] "
                GetSQL_Insert_TMS_ConsignmentPlanning &= " ) "
                GetSQL_Insert_TMS_ConsignmentPlanning &= " VALUES "
                GetSQL_Insert_TMS_ConsignmentPlanning &= " ( "
                ' A non-empty _SQL_ConsignmentID is appended verbatim in place of the numeric
                ' ConsignmentID. This lets a caller supply an SQL expression for the consignment
                ' key instead of a known number.
                If ._SQL_ConsignmentID <> "" Then
                    GetSQL_Insert_TMS_ConsignmentPlanning &= " " & ._SQL_ConsignmentID
                Else
                    GetSQL_Insert_TMS_ConsignmentPlanning &= "  " & .ConsignmentID
                End If
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", " & .StatusID
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", " & .LocationReferenceTypeID
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", " & .LocationReferenceID
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", " & .InProposedFlag
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", " & .OutProposedFlag
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", " & .InActualFlag
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", " & .OutActualFlag
                ' LastMovementDate is always the server's GetDate() at insert time; the object's
                ' own LastMovementDate is not used here.
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", GetDate() "
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", " & .CNItemLineID
                ' Date2SQL on the connector formats the arrival time as an SQL literal for the
                ' statement text.
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", " & typConnection.dbcConnector.Date2SQL(.ActualArrivalTime)
                GetSQL_Insert_TMS_ConsignmentPlanning &= ", " & .TransportPackageID
                GetSQL_Insert_TMS_ConsignmentPlanning &= " ) "

            End With
        Catch ex As Exception
            ' On any exception the builder returns an EXEC LogCriticalError call naming this
            ' method. A caller that executes the returned text then runs that procedure instead of
            ' a partial INSERT. The other GetSQL_ builders below return text of this form in the
            ' same case.
            GetSQL_Insert_TMS_ConsignmentPlanning = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an INSERT ... SELECT that copies every unsplit planning row (CNItemLineID = 0) of
    ''' lConsignmentID once for each TMS_CNItemLine under that consignment's lines, stamping each
    ''' copy with that item line's ID. Example: two unsplit planning rows and five item lines join
    ''' to ten new rows. The source rows are left in place; SplitTrackingRecords deletes them
    ''' afterwards.
    ''' </summary>
    Public Shared Function GetSQL_SplitInsertPlanning(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars, Optional ByVal lLocationReferenceTypeID As Long = -1, Optional ByVal lLocationReferenceID As Long = -1) As String
        GetSQL_SplitInsertPlanning = ""
        Try
            GetSQL_SplitInsertPlanning = " INSERT INTO [TMS_ConsignmentPlanning] "
            GetSQL_SplitInsertPlanning &= " ( "
            GetSQL_SplitInsertPlanning &= "  [ConsignmentID] "
            GetSQL_SplitInsertPlanning &= ", [LocationReferenceTypeID] "
            GetSQL_SplitInsertPlanning &= ", [LocationReferenceID] "
            GetSQL_SplitInsertPlanning &= ", [InProposedFlag] "
            GetSQL_SplitInsertPlanning &= ", [OutProposedFlag] "
            GetSQL_SplitInsertPlanning &= ", [InActualFlag] "
            GetSQL_SplitInsertPlanning &= ", [OutActualFlag] "
            GetSQL_SplitInsertPlanning &= ", [StatusID] "
            GetSQL_SplitInsertPlanning &= ", [LastMovementDate] "
            GetSQL_SplitInsertPlanning &= ", [CNItemLineID] "
            GetSQL_SplitInsertPlanning &= ", [ActualArrivalTime] "
            GetSQL_SplitInsertPlanning &= ", [TransportPackageID] "
            GetSQL_SplitInsertPlanning &= " )  " & vbNewLine
            ' The SELECT list must follow the column order above. Because the joins are inner
            ' joins, a planning row produces no copies when the consignment has no item lines.
            GetSQL_SplitInsertPlanning &= " SELECT "
            GetSQL_SplitInsertPlanning &= "  TMS_ConsignmentLine.[ConsignmentID] "
            GetSQL_SplitInsertPlanning &= ", TMS_ConsignmentPlanning.[LocationReferenceTypeID] "
            GetSQL_SplitInsertPlanning &= ", TMS_ConsignmentPlanning.[LocationReferenceID] "
            GetSQL_SplitInsertPlanning &= ", TMS_ConsignmentPlanning.[InProposedFlag] " & vbNewLine
            GetSQL_SplitInsertPlanning &= ", TMS_ConsignmentPlanning.[OutProposedFlag] " & vbNewLine
            GetSQL_SplitInsertPlanning &= ", TMS_ConsignmentPlanning.[InActualFlag] " & vbNewLine
            GetSQL_SplitInsertPlanning &= ", TMS_ConsignmentPlanning.[OutActualFlag] " & vbNewLine
            GetSQL_SplitInsertPlanning &= ", TMS_ConsignmentPlanning.[StatusID] "
            GetSQL_SplitInsertPlanning &= ", TMS_ConsignmentPlanning.[LastMovementDate] "
            GetSQL_SplitInsertPlanning &= ", TMS_CNItemLine.ID AS [CNItemLineID] "
            GetSQL_SplitInsertPlanning &= ", TMS_ConsignmentPlanning.[ActualArrivalTime] "
            GetSQL_SplitInsertPlanning &= ", TMS_ConsignmentPlanning.[TransportPackageID] "
            GetSQL_SplitInsertPlanning &= " FROM TMS_ConsignmentPlanning " & vbNewLine
            GetSQL_SplitInsertPlanning &= " INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ConsignmentID = TMS_ConsignmentPlanning.ConsignmentID " & vbNewLine
            GetSQL_SplitInsertPlanning &= " INNER JOIN TMS_CNItemLine ON TMS_CNItemLine.ConsignmentLineID = TMS_ConsignmentLine.ID " & vbNewLine
            GetSQL_SplitInsertPlanning &= " WHERE TMS_ConsignmentPlanning.ConsignmentID = " & lConsignmentID & vbNewLine
            ' The optional filters default to -1 and are added only when greater than zero, so the
            ' defaults copy rows at every location.
            If lLocationReferenceTypeID > 0 Then
                GetSQL_SplitInsertPlanning &= " AND LocationReferenceTypeID = " & lLocationReferenceTypeID
            End If
            If lLocationReferenceID > 0 Then
                GetSQL_SplitInsertPlanning &= " AND LocationReferenceID = " & lLocationReferenceID
            End If
            ' Restricting the source to CNItemLineID = 0 keeps rows that were already split from
            ' being copied again.
            GetSQL_SplitInsertPlanning &= " AND TMS_ConsignmentPlanning.CNItemLineID = 0 "
        Catch ex As Exception
            GetSQL_SplitInsertPlanning = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites every column except ID from the object, keyed on its ID.
    ''' With bDoNotUpdateMovementDate True the LastMovementDate assignment is left out of the SET
    ''' list, so the stored date stays. Otherwise the date is set to the server's GetDate(). Only
    ''' the first SET item has no leading comma, so the optional item must never be moved to the
    ''' front.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentPlanning(ByVal typTMS_ConsignmentPlanning As cls_TMS_ConsignmentPlanning, ByVal typConnection As IConnectionVars, Optional bDoNotUpdateMovementDate As Boolean = False) As String
        GetSQL_Update_TMS_ConsignmentPlanning = ""
        Try
            With typTMS_ConsignmentPlanning
                GetSQL_Update_TMS_ConsignmentPlanning = " UPDATE [TMS_ConsignmentPlanning] "
                GetSQL_Update_TMS_ConsignmentPlanning &= " SET "
                GetSQL_Update_TMS_ConsignmentPlanning &= "  [ConsignmentID] = " & .ConsignmentID
                GetSQL_Update_TMS_ConsignmentPlanning &= ", [StatusID] = " & .StatusID
                GetSQL_Update_TMS_ConsignmentPlanning &= ", [LocationReferenceTypeID] = " & .LocationReferenceTypeID
                GetSQL_Update_TMS_ConsignmentPlanning &= ", [LocationReferenceID] = " & .LocationReferenceID
                GetSQL_Update_TMS_ConsignmentPlanning &= ", [InProposedFlag] = " & .InProposedFlag
                GetSQL_Update_TMS_ConsignmentPlanning &= ", [OutProposedFlag] = " & .OutProposedFlag
                GetSQL_Update_TMS_ConsignmentPlanning &= ", [InActualFlag] = " & .InActualFlag
                GetSQL_Update_TMS_ConsignmentPlanning &= ", [OutActualFlag] = " & .OutActualFlag
                If Not bDoNotUpdateMovementDate Then GetSQL_Update_TMS_ConsignmentPlanning &= ", [LastMovementDate] = GetDate() "
                GetSQL_Update_TMS_ConsignmentPlanning &= ", [CNItemLineID] = " & .CNItemLineID
                GetSQL_Update_TMS_ConsignmentPlanning &= ", [ActualArrivalTime] = " & typConnection.dbcConnector.Date2SQL(.ActualArrivalTime)
                GetSQL_Update_TMS_ConsignmentPlanning &= ", [TransportPackageID] = " & .TransportPackageID
                GetSQL_Update_TMS_ConsignmentPlanning &= " WHERE "
                GetSQL_Update_TMS_ConsignmentPlanning &= " [ID] "
                GetSQL_Update_TMS_ConsignmentPlanning &= " = "
                ' Only rows whose ID equals the object's ID are updated; no other column is used
                ' as a key.
                GetSQL_Update_TMS_ConsignmentPlanning &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_TMS_ConsignmentPlanning = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a DELETE keyed only on the object's ID; no other property of the object is read.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentPlanning(ByVal typTMS_ConsignmentPlanning As cls_TMS_ConsignmentPlanning, ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_TMS_ConsignmentPlanning = ""
        Try
            GetSQL_Delete_TMS_ConsignmentPlanning = " DELETE [TMS_ConsignmentPlanning] "
            GetSQL_Delete_TMS_ConsignmentPlanning &= " WHERE "
            GetSQL_Delete_TMS_ConsignmentPlanning &= " [ID] = " & typTMS_ConsignmentPlanning.ID

        Catch ex As Exception
            GetSQL_Delete_TMS_ConsignmentPlanning = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the standard SELECT of all planning columns and appends sCondition unchanged. The
    ''' caller's text must therefore begin with its own keyword, such as WHERE or ORDER BY, and a
    ''' leading space.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ConsignmentPlanning(ByVal sCondition As String, ByVal typConnection As IConnectionVars, Optional bExcludeBackOrders As Boolean = False) As String
        GetSQL_TMS_ConsignmentPlanning = ""
        Try
            ' With bExcludeBackOrders the SELECT becomes a derived table aliased back to
            ' TMS_ConsignmentPlanning. Conditions written against [TMS_ConsignmentPlanning].column
            ' therefore stay valid in both forms.
            If bExcludeBackOrders Then GetSQL_TMS_ConsignmentPlanning &= " SELECT * FROM ("
            GetSQL_TMS_ConsignmentPlanning &= " SELECT "
            GetSQL_TMS_ConsignmentPlanning &= "  [TMS_ConsignmentPlanning].[ID] "
            GetSQL_TMS_ConsignmentPlanning &= ", [TMS_ConsignmentPlanning].[ConsignmentID] "
            GetSQL_TMS_ConsignmentPlanning &= ", [TMS_ConsignmentPlanning].[StatusID] "
            GetSQL_TMS_ConsignmentPlanning &= ", [TMS_ConsignmentPlanning].[LocationReferenceTypeID] "
            GetSQL_TMS_ConsignmentPlanning &= ", [TMS_ConsignmentPlanning].[LocationReferenceID] "
            GetSQL_TMS_ConsignmentPlanning &= ", [TMS_ConsignmentPlanning].[InProposedFlag] "
            GetSQL_TMS_ConsignmentPlanning &= ", [TMS_ConsignmentPlanning].[OutProposedFlag] "
            GetSQL_TMS_ConsignmentPlanning &= ", [TMS_ConsignmentPlanning].[InActualFlag] "
            GetSQL_TMS_ConsignmentPlanning &= ", [TMS_ConsignmentPlanning].[OutActualFlag] "
            GetSQL_TMS_ConsignmentPlanning &= ", [TMS_ConsignmentPlanning].[LastMovementDate] "
            GetSQL_TMS_ConsignmentPlanning &= ", [TMS_ConsignmentPlanning].[CNItemLineID] "
            GetSQL_TMS_ConsignmentPlanning &= ", [TMS_ConsignmentPlanning].[ActualArrivalTime] "
            GetSQL_TMS_ConsignmentPlanning &= ", [TMS_ConsignmentPlanning].[TransportPackageID] "
            GetSQL_TMS_ConsignmentPlanning &= " FROM [TMS_ConsignmentPlanning] " & vbNewLine
            ' The LEFT JOIN chain reaches the customer order through the item line. Rows with no
            ' item line or no order have a NULL BackOrderNo, which ISNULL turns into '00'. Such
            ' rows are kept alongside rows whose order has BackOrderNo '00'.
            If bExcludeBackOrders Then
                GetSQL_TMS_ConsignmentPlanning &= " LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TMS_ConsignmentPlanning.CNItemLineID " & vbNewLine
                GetSQL_TMS_ConsignmentPlanning &= " LEFT JOIN CustomerOrderLine ON CustomerOrderLine.ID = TMS_CNItemLine.CustomerOrderLineID " & vbNewLine
                GetSQL_TMS_ConsignmentPlanning &= " LEFT JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID " & vbNewLine
                GetSQL_TMS_ConsignmentPlanning &= " WHERE ISNULL(CustomerOrder.BackOrderNo, '00') = '00' " & vbNewLine
                GetSQL_TMS_ConsignmentPlanning &= " ) AS TMS_ConsignmentPlanning " & vbNewLine
            End If

            ' When backorders are excluded, the condition is applied outside the derived table, so
            ' a WHERE here filters the already reduced set.
            GetSQL_TMS_ConsignmentPlanning &= sCondition

        Catch ex As Exception
            GetSQL_TMS_ConsignmentPlanning = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Fetches one planning row by key by delegating to the search-clause overload with " WHERE
    ''' [ID] = n". An ID with no row yields a new object with default values.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentPlanning(ByVal lTMS_ConsignmentPlanningID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_ConsignmentPlanning
        GetTMS_ConsignmentPlanning = New cls_TMS_ConsignmentPlanning
        Try

            GetTMS_ConsignmentPlanning = GetTMS_ConsignmentPlanning(" WHERE [ID] = " & lTMS_ConsignmentPlanningID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs GetSQL_TMS_ConsignmentPlanning with the clause and maps only the first returned row. A
    ''' clause that matches several rows therefore returns the one the database lists first;
    ''' GetConsignmentPlanning returns all of them.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentPlanning(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_ConsignmentPlanning
        GetTMS_ConsignmentPlanning = New cls_TMS_ConsignmentPlanning
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_ConsignmentPlanning(sSearchClause, typConnection)

            GetTMS_ConsignmentPlanning = Populate_TMS_ConsignmentPlanning(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns one object per row matched by sSearchClause, in the order the database returns them,
    ''' optionally leaving out rows tied to backorders. An empty result and a connector error both
    ''' give an empty list; the error is also reported.
    ''' </summary>
    Public Shared Function GetConsignmentPlanning(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars, Optional bExcludeBackOrders As Boolean = False) As List(Of cls_TMS_ConsignmentPlanning)
        GetConsignmentPlanning = New List(Of cls_TMS_ConsignmentPlanning)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_ConsignmentPlanning(sSearchClause, typConnection, bExcludeBackOrders)

            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For l As Integer = 0 To dts.Tables(0).Rows.Count - 1
                        ' The same dataset is passed on every pass and only the row index changes.
                        Dim typConsignmentPlanning As cls_TMS_ConsignmentPlanning = Populate_TMS_ConsignmentPlanning(dts, typConnection, l)
                        GetConsignmentPlanning.Add(typConsignmentPlanning)
                    Next
                Case TrueFalseErrorType.True
                    'No records found
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    '============================================================================================================
    ' Name: SplitConsignment
    ' Desc: Splits the consignment, creating a new item line for each item in every line of the Consignment
    '       The last item of each line takes the remaining weight, cubic and pallet spaces
    '============================================================================================================
    Public Shared Function SplitConsignment(ByVal lConsignmentID As Long,
                                            ByVal bUseTransaction As Boolean,
                                            ByVal typConnection As IConnectionVars,
                                            Optional typConsignment As cls_TMS_Consignment = Nothing) As Boolean
        ' The result starts as False, so every exit without an explicit Return reports failure.
        ' bUseTransaction True means the caller already holds a transaction, and this method then
        ' neither begins, commits nor rolls back. With False it begins a transaction further down
        ' and ends it itself.
        SplitConsignment = False
        Try
            Dim sSQL As String = ""

            'Check to see whether there are existing ConNotes
            'If there are then the consignment has already been split
            '-------------------------------------------------------------------------------
            Dim dtsItems As DataSet
            ' Any TMS_CNItemLine under this consignment's lines means the split has already
            ' happened. The method then returns True without changing anything, so a second call
            ' leaves the data as it is.
            sSQL = " SELECT TOP 1 ID "
            sSQL &= " FROM TMS_CNItemLine "
            sSQL &= " WHERE ConsignmentLineID IN ( "
            sSQL &= "    SELECT ID FROM TMS_ConsignmentLine WHERE ConsignmentID  = " & lConsignmentID & ")"

            dtsItems = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsItems)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    'No connotes found... continue
                Case Else
                    Return True
            End Select


            'Get the consignment
            'Get the lines
            'Get the existing subcontractor consignment label print formatid 
            '--------------------------------------------------------------------
            If typConsignment Is Nothing Then typConsignment = clsConsignment.GetConsignment(lConsignmentID, typConnection, False, False)
            ' The consignment is loaded just above only when the caller passed none. Splitting is
            ' refused with a message once the physical status is Delivering, Delivered or PODDone.
            ' This check runs before any transaction is opened, so there is nothing to roll back.
            Select Case clsConsignmentStatusVar.GetEnumValue(typConsignment.PhysicalStatusID, typConnection)
                Case eConsignOperStatus.Delivering, eConsignOperStatus.Delivered, eConsignOperStatus.PODDone
                    typConnection.chlHandler.MLMsg_Handler("clsTMS_Tracking_1", MsgBoxStyle.Exclamation)
                    Return False
            End Select

            Dim bIsContainerType As Boolean = False
            Dim typContainers As New List(Of cls_TMS_ConsignmentContainer)
            Dim bIsFleetType As Boolean = False
            Dim typFleetLines As New List(Of cls_TMS_ConsignmentFleet)

            ' Two FREIGHT_TYPE flags, read from NumField13 and NumField37 of the row whose
            ' NumField6 matches the freight type, mark container and fleet bookings. For those
            ' bookings, each new item line is later linked to one free container or fleet row.
            If clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ReturnTypes.NumField6, typConsignment.FreightTypeID, ReturnTypes.NumField13, False) Then
                bIsContainerType = True
                If typConsignment IsNot Nothing Then
                    typContainers = typConsignment.ContainerLines
                Else
                    typContainers = clsConsignmentContainer.GetTMS_ConsignmentContainerList("WHERE ConsignmentID = " & lConsignmentID, typConnection)
                End If
            End If
            If clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ReturnTypes.NumField6, typConsignment.FreightTypeID, ReturnTypes.NumField37, False) Then
                bIsFleetType = True
                If typConsignment IsNot Nothing Then
                    typFleetLines = typConsignment.FleetLines
                Else
                    typFleetLines = clsConsignmentFleet.GetTMS_ConsignmentFleetList("WHERE ConsignmentID = " & lConsignmentID, typConnection)
                End If
            End If

            Dim arrlines() As cls_TMS_ConsignmentLine
            ' Lines already on the consignment object are reused; otherwise they are loaded and
            ' stored back on it. Later steps and the caller then work on the same array that
            ' receives the new item lines.
            If typConsignment.ConsignmentLines Is Nothing OrElse typConsignment.ConsignmentLines.Length = 0 Then
                arrlines = clsConsignmentLine.GetConsignmentLines(lConsignmentID, typConnection, EnumConsignmentLineTable.ConsignmentLine, False)
                typConsignment.ConsignmentLines = arrlines
            Else
                arrlines = typConsignment.ConsignmentLines
            End If

            'Start a transaction if one has not already been started
            '--------------------------------------------------------
            If Not bUseTransaction Then
                ' The transaction is opened only after the read-only lookups above. If it cannot
                ' be started, the method returns False before any write.
                If Not typConnection.dbcConnector.BeginTransaction() Then Return False
            End If

            'Get the CN ItemDetails for Manual Barcodes
            '----------------------------------------------
            sSQL = " SELECT ConsignmentID, ItemNo, BarCode, ConsignmentLineID"
            sSQL &= " FROM TMS_CNItemDetail "
            sSQL &= " WHERE ConsignmentID = " & lConsignmentID
            ' Manually entered barcodes are keyed by ItemNo across the whole consignment. They are
            ' matched later against the running item number, not the per-line index.
            Dim dtbItemDetails As DataTable = typConnection.dbcConnector.GetDataTable(sSQL)

            ' With no lines the loop below never runs and bSuccess stays False. After this logged
            ' message the method still rolls back its own transaction and returns False.
            If arrlines.Length = 0 Then
                typConnection.chlHandler.LogError(System.Reflection.MethodInfo.GetCurrentMethod().Name, "Consignment number " & typConsignment.Consignment_Number & " could not be split. It does not contain any lines.")
            End If


            'Get the Existing Subcontractor ConsignmentLabelPrintForm
            '----------------------------------------------------------
            Dim enmSubbieLabelFormat As enumConsignmentBarcodeFormat = enumConsignmentBarcodeFormat.Normal
            ' A positive print form ID switches every item to the subcontractor barcode format,
            ' instead of stored manual barcodes or merge-format barcodes.
            Dim lSubbieLabelPrintFormID As Long = clsConsignment.GetConsignmentSubcontractorConsignmentLabelPrintFormID(typConsignment.ID, typConnection, enmSubbieLabelFormat, "", False)
            Dim bUseSubbieLabelFormat As Boolean = False
            If lSubbieLabelPrintFormID > 0 Then bUseSubbieLabelFormat = True

            Dim typCNItemLine As New cls_TMS_CNItemLine
            Dim lQty As Integer
            ' lItemRec numbers items across all lines, not per line. A first line of two items
            ' gives ItemNo 1 and 2, and a second line of three gives 3, 4 and 5.
            Dim lItemRec As Integer = 0
            Dim sExtraMessage As String = ""
            Dim dtrBarcodeRows() As DataRow
            Dim dTotalWeight As Decimal
            Dim dTotalCubic As Decimal
            Dim dTotalPalletSpaces As Decimal
            Dim dTotalDGWeightValue As Decimal
            Dim lDGQty As Integer

            Dim hshParams As New Hashtable
            Dim typContainerLine As cls_TMS_ConsignmentContainer = Nothing
            Dim typFleetLine As cls_TMS_ConsignmentFleet = Nothing
            Dim lstmrCloned As New List(Of cls_MeterReading)

            ' bSuccess is set only by the writes inside the loop, so a split that creates no item
            ' line at all ends as a failure.
            Dim bSuccess As Boolean = False
            ' Cached so the BarcodeImage column check runs at most once per call.
            Dim bBarcodeImageFieldExists As Boolean = False

            'Run the SQL to cut the Lines
            '-------------------------------
            For l As Integer = 0 To arrlines.Length - 1
                ' Cloned readings are collected per line, so the list is emptied before each line.
                lstmrCloned.Clear()
                ' Partial counts round up and are added together. Items 2.5 with Pallets 0 gives 3
                ' item lines; Items 2 with Pallets 1 also gives 3.
                lQty = Math.Ceiling(arrlines(l).Items) + Math.Ceiling(arrlines(l).Pallets)

                ' For freight types with the NumField36 flag, the whole consignment becomes a
                ' single item line: the first line gets one item and every later line gets none.
                If clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ReturnTypes.NumField6, typConsignment.FreightTypeID, ReturnTypes.NumField36, False) Then
                    lQty = 1
                    ' If not the first line then don't put items on this line
                    If l > 0 Then lQty = 0
                End If

                ' These totals hold what earlier items of this line already received. The last
                ' item takes the line total minus these, so rounding never adds or loses weight,
                ' cubic or pallet spaces.
                dTotalWeight = 0 : dTotalCubic = 0 : dTotalPalletSpaces = 0 : dTotalDGWeightValue = 0 : lDGQty = 0

                'If the DG Weight Value is a part of the line weight value ask user to how many of the
                'items and weight value is DG
                '------------------------------------------------------------------------------------------
                If arrlines(l).DGWeightValue > 0 And lQty > 1 Then
                    ' When a line with dangerous goods weight splits into several items, lDGQty
                    ' sets how many of them share that weight. Suppressed messages or the
                    ' ASSUME_ALL_ITEMS_ARE_DG preference make every item DG; otherwise the user is
                    ' asked.
                    Dim chlHandler As CentralHandlerLibrary.Handler = CType(typConnection.chlHandler, CentralHandlerLibrary.Handler)
                    With arrlines(l)
                        If chlHandler.SuppressMessages OrElse clsClientPreferences.GetClientPrefYesNo("ASSUME_ALL_ITEMS_ARE_DG", typConnection, YesNoType.no) = YesNoType.yes Then
                            lDGQty = .Items + .Pallets
                        Else
                            Dim lQtyItems As Integer = .Items + .Pallets
                            If lQtyItems > 1 Then
                                sExtraMessage = chlHandler.GetMLMessage("clsTMS_Tracking_SplitDGQuestion", New String() {.Description, .LineNumber, typConnection.mlpProcessor.FormatNumber(.DGWeightValue, "Decimal"), .DGWeightType, lQtyItems, typConnection.mlpProcessor.FormatNumber(.Weight, "Decimal")})
                                ' Val turns a blank, cancelled or non-numeric reply into 0. That
                                ' value is warned about and then treated as 1, so in this branch
                                ' at least one item carries the DG weight.
                                lDGQty = Val(InputBox(sExtraMessage, "DG Summary Details"))
                                If lDGQty = 0 Then chlHandler.MLMsg_Handler("clsTMS_Tracking_2", MsgBoxStyle.Exclamation)
                                If lDGQty = 0 Then lDGQty = 1
                            Else
                                lDGQty = lQtyItems
                            End If
                        End If
                    End With
                End If
                ' A single-item line puts the whole DG weight on its one item.
                If arrlines(l).DGWeightValue > 0 And lQty = 1 Then lDGQty = 1

                'Create a new lines for every qty on that line
                For iItem As Integer = 0 To lQty - 1
                    ' Each pass builds one item line that copies the line's keys and dimensions.
                    ' Exactly one of Pallets or Items is set to 1, depending on whether the source
                    ' line has pallets.
                    lItemRec += 1
                    typCNItemLine = New cls_TMS_CNItemLine
                    typCNItemLine.ConsignmentLineID = arrlines(l).ID
                    typCNItemLine.CustomerOrderLineID = arrlines(l).CustomerOrderLineID
                    typCNItemLine.StockOrderLineID = arrlines(l).StockOrderLineID
                    typCNItemLine.ItemNo = lItemRec
                    typCNItemLine.Width = arrlines(l).Width
                    typCNItemLine.Length = arrlines(l).Length
                    typCNItemLine.Height = arrlines(l).Height
                    typCNItemLine.ConsignmentID = typConsignment.ID
                    If arrlines(l).Pallets > 0 Then
                        typCNItemLine.Pallets = 1
                    Else
                        typCNItemLine.Items = 1
                    End If

                    ' Every item but the last gets an even share, rounded to 6 places, or 2 places
                    ' for pallet spaces; the last gets the remainder. Example: weight 10 over 3
                    ' items gives 3.333333, 3.333333 and 3.333334. Pallet spaces 1 gives 0.33,
                    ' 0.33 and 0.34.
                    If iItem < lQty - 1 Then
                        typCNItemLine.Weight = gcmlFunction.RoundNumber((arrlines(l).Weight / lQty), 6)
                        ' DG weight is spread over the first lDGQty items, and the item at index
                        ' lDGQty-1 takes the DG remainder. Example: DG 5, lDGQty 2, lQty 3 gives
                        ' 2.5 and 2.5, then 5 - 5 = 0 for the last item.
                        If lDGQty > 0 And iItem < lDGQty Then
                            If iItem = lDGQty - 1 Then
                                typCNItemLine.DGWeightValue = CDbl(arrlines(l).DGWeightValue - dTotalDGWeightValue)
                            Else
                                typCNItemLine.DGWeightValue = gcmlFunction.RoundNumber((arrlines(l).DGWeightValue / lDGQty), 6)
                            End If
                        Else
                            typCNItemLine.DGWeightValue = 0
                        End If
                        typCNItemLine.PalletSpaces = gcmlFunction.RoundNumber((arrlines(l).PalletSpaces / lQty), 2)
                        typCNItemLine.Cubic = gcmlFunction.RoundNumber((arrlines(l).Cubic / lQty), 6)
                        dTotalWeight += CDbl(typCNItemLine.Weight)
                        dTotalCubic += CDbl(typCNItemLine.Cubic)
                        dTotalPalletSpaces += CDbl(typCNItemLine.PalletSpaces)
                        dTotalDGWeightValue += CDbl(typCNItemLine.DGWeightValue)
                    Else
                        ' The last item also takes the DG remainder. This covers the case where
                        ' every item is DG and the last index equals lDGQty-1.
                        typCNItemLine.Weight = arrlines(l).Weight - dTotalWeight
                        typCNItemLine.Cubic = arrlines(l).Cubic - dTotalCubic
                        typCNItemLine.PalletSpaces = (arrlines(l).PalletSpaces - dTotalPalletSpaces)
                        typCNItemLine.DGWeightValue = (arrlines(l).DGWeightValue - dTotalDGWeightValue)
                    End If

                    ' In subcontractor format, the subcontractor and its customer identifier are
                    ' set on the consignment before each barcode is generated. The identifier is
                    ' read from SUBCONTRACTOR_CHARGE_ACCOUNTS for the customer order's charge
                    ' account.
                    If bUseSubbieLabelFormat Then
                        clsConsignment.PopulateSubcontractor(typConsignment, typConnection)
                        Dim typCustomerOrder As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(typConsignment.CustomerOrderID, typConnection, True)
                        typConsignment._SubContractor._CustomerIdentifier = clsParamVar.GetValue(typConnection, "SUBCONTRACTOR_CHARGE_ACCOUNTS", ReturnTypes.NumField6, typCustomerOrder.SubcontractorChargeAccountID, ReturnTypes.NumField16, False, False)
                        typCNItemLine.Barcode = clsConsignmentBarcode.GenerateBarcode(typConsignment, typCNItemLine, lItemRec, typConnection, enmSubbieLabelFormat, typCNItemLine.ArticleNumber, typCNItemLine.Barcode2D)
                    Else
                        'Otherwise get the barcodes as normal
                        dtrBarcodeRows = dtbItemDetails.Select("ItemNo=" & lItemRec)
                        ' A stored manual barcode with this ItemNo is used first. Without one, the
                        ' barcode is built from the consignment's merge format.
                        If dtrBarcodeRows.Length > 0 Then
                            typCNItemLine.Barcode = dtrBarcodeRows(0).Item("Barcode")
                        Else
                            typCNItemLine.Barcode = clsConsignmentLabel.GetItemBarcodeUsingMergeFormat(typConsignment, lItemRec, typCNItemLine.ConsignmentLineID, typConnection)
                        End If
                    End If

                    If bIsContainerType Then
                        ' The first container not yet linked to an item line is picked. Its
                        ' CNItemLineID is set further down, so the next item picks the following
                        ' container. Once every container is linked, typContainerLine is Nothing
                        ' and no link is made.
                        typContainerLine = typContainers.FirstOrDefault(Function(typContainer) typContainer.CNItemLineID = 0)
                    End If

                    sSQL = clsCNItemLine.GetSQL_Insert_TMS_CNItemLine(typCNItemLine, typConnection)
                    ' ExecTransaction runs inside the open transaction. Identity then reads back
                    ' the new row's ID, which the barcode image, container, fleet and meter
                    ' reading links below all need.
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bSuccess Then typCNItemLine.ID = typConnection.dbcConnector.Identity

                    If bSuccess And typCNItemLine.BarcodeImage IsNot Nothing Then
                        If Not bBarcodeImageFieldExists Then
                            ' Check if the field has not yet been created on this server, probably because the client hasn't done an upgrade yet.
                            ' If the field does not exist, setting bSuccess to False will rollback the transaction, because the next sSQL would otherwise fail
                            dtsItems = typConnection.dbcConnector.GetDataSet("SELECT ISNULL(COL_LENGTH('TMS_CNItemLine','BarcodeImage'),0) AS FieldExists")
                            ' COL_LENGTH gives NULL for an unknown column, which ISNULL turns into
                            ' 0, so FieldExists greater than 0 means the column is present.
                            If typConnection.dbcConnector.DatasetIsEmpty(dtsItems) = TrueFalseErrorType.False AndAlso dtsItems.Tables(0).Rows(0)("FieldExists") > 0 Then
                                bBarcodeImageFieldExists = True
                            Else
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, "Barcode image field needed for AusPost barcodes not found.", MsgBoxStyle.Critical)
                                bSuccess = False
                            End If
                        End If

                        If bSuccess Then
                            ' The image bytes go in through the @Parameter1 entry of hshParams
                            ' rather than in the SQL text. hshParams is reused for every item, and
                            ' the entry is overwritten each time.
                            sSQL = "UPDATE TMS_CNItemLine SET BarcodeImage = @Parameter1 WHERE ID = " & typCNItemLine.ID
                            hshParams.Item("@Parameter1") = clsImages.ImageToBytes(typCNItemLine.BarcodeImage, EImageDocType.ConsignmentBarcodeImage, typConnection)
                            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL, hshParams)
                        End If
                    End If

                    ' A failed link sets bSuccess to False just as a failed insert does. The item
                    ' is still added to the line's collection below before the loop exits.
                    If bSuccess AndAlso bIsContainerType AndAlso typContainerLine IsNot Nothing Then
                        typContainerLine.CNItemLineID = typCNItemLine.ID
                        bSuccess = typConnection.dbcConnector.ExecTransaction(clsConsignmentContainer.GetSQL_Update_TMS_ConsignmentContainer(typContainerLine, typConnection))
                    End If

                    If bSuccess AndAlso bIsFleetType Then
                        ' Fleet rows are matched the same way as containers: the first one without
                        ' an item line yet.
                        typFleetLine = typFleetLines.FirstOrDefault(Function(x) x.CNItemLineID = 0)
                        If typFleetLine IsNot Nothing Then
                            typFleetLine.CNItemLineID = typCNItemLine.ID
                            bSuccess = typConnection.dbcConnector.ExecTransaction(clsConsignmentFleet.GetSQL_Update_TMS_ConsignmentFleet(typFleetLine, typConnection))
                        End If
                    End If

                    ' Added in memory so the caller's consignment object holds the new item lines
                    ' with their database IDs.
                    arrlines(l).CNItemLines.Add(typCNItemLine)

                    'Duplicate any meter readings for the line then link the meterreadings to the cnitemline (if there is more than one item)
                    '-----------------------------------------------------------------------------------------------------------------------------
                    If arrlines(l).MeterReadings.Count > 0 Then
                        ' The first item takes over the line's existing readings by pointing them
                        ' at its ID. Every further item gets clones with ID 0 that point at it.
                        ' Example: two readings on a line of three items leave the two originals
                        ' on item 1 and four clones for items 2 and 3.
                        For Each cmrExisting As cls_MeterReading In arrlines(l).MeterReadings
                            If iItem = 0 Then
                                cmrExisting.ReferenceLineID = typCNItemLine.ID
                            Else
                                Dim cmrNew As cls_MeterReading = cmrExisting.Clone
                                cmrNew.ID = 0
                                cmrNew.ReferenceLineID = typCNItemLine.ID
                                lstmrCloned.Add(cmrNew)
                            End If
                        Next
                    End If

                    If Not bSuccess Then Exit For
                Next

                ' Clones are added only after the item loop, because adding to MeterReadings while
                ' a For Each over it is running would break that enumeration.
                arrlines(l).MeterReadings.AddRange(lstmrCloned)

                ' One failed item stops all remaining lines, and bSuccess stays False for the
                ' rollback below.
                If Not bSuccess Then Exit For

            Next


            'Run the SQL to copy the items for each Plannig record of the ConNote
            '------------------------------------------------------------------------
            If bSuccess Then bSuccess = SplitTrackingRecords(lConsignmentID, typConnection)

            'If it is a container based booking then insert a line into the consignmentplanning 
            'for all containers in the change depot
            '---------------------------------------------------------------------------------
            If bSuccess And bIsContainerType Then
                ' GetSQL_InsertInitialPlanning builds these rows from the consignment's
                ' ContainerLines and a line object that carries only the consignment ID.
                If typConsignment Is Nothing Then
                    typConsignment = clsConsignment.GetConsignment(lConsignmentID, typConnection, False, False)
                    typConsignment.ContainerLines = typContainers
                End If
                Dim typConsignmentLineArg As New cls_TMS_ConsignmentLine
                typConsignmentLineArg.ConsignmentID = lConsignmentID
                sSQL = clsConsignmentLine.GetSQL_InsertInitialPlanning(typConsignment, typConsignmentLineArg, typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            End If

            ' Only a transaction begun by this method is committed. A failed commit turns bSuccess
            ' to False and leads into the rollback.
            If Not bUseTransaction Then
                If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction
            End If
            ' When the method owns the transaction, a failure rolls it back, and the connector's
            ' stored error is reported and then cleared so a later check on the same connector
            ' does not report it again. Inside a caller's transaction the method just returns
            ' False and leaves the rollback to the caller.
            If Not bSuccess And Not bUseTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If
                Return False
            End If

            Return bSuccess

        Catch ex As Exception
            ' An unexpected exception rolls back only a transaction this method started.
            If Not bUseTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    '============================================================================================================
    ' Name: SplitTrackingRecords
    ' Desc: Splits the ManifestLine and ConsignmentPlanning records
    '============================================================================================================
    Private Shared Function SplitTrackingRecords(ByVal lConsignmentID As Long,
                                                 ByVal typConnection As IConnectionVars) As Boolean
        ' Runs the planning copy and the manifest line copy as one batch, then deletes the unsplit
        ' originals. The delete must come second because the copies are selected from those
        ' CNItemLineID = 0 rows. Without it, the consignment would keep both the unsplit rows and
        ' the per-item rows. This runs inside the caller's transaction and never begins or commits
        ' one itself.
        Try
            'Split the ConsignmentPlanning and ManifestLine
            '----------------------------------------------
            Dim sSQL As String = ""
            sSQL = clsConsignmentPlanning.GetSQL_SplitInsertPlanning(lConsignmentID, typConnection)
            sSQL &= clsManifestLine.GetSQL_SplitInsertManifestLine(lConsignmentID, typConnection)
            Dim bSuccess As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)

            'Delete Remaining ManifestLine and Consignment Planning
            '-------------------------------------------------------
            If bSuccess Then
                ' The two DELETE statements are sent as one batch, separated only by a space.
                sSQL = "DELETE FROM TMS_ManifestLine WHERE ConsignmentID = " & lConsignmentID & " AND CNItemLineID = 0 "
                sSQL &= "DELETE FROM TMS_ConsignmentPlanning WHERE ConsignmentID = " & lConsignmentID & " AND CNItemLineID = 0 "
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    '===========================================================================================
    ' Name: ConsolidateConsignment
    ' Desc: Removes the item lines of the consignment
    '===========================================================================================
    Public Shared Function ConsolidateConsignment(ByVal lConsignmentID As Long, _
                                                 ByVal bUseTransaction As Boolean, _
                                                 ByVal typConnection As IConnectionVars) As Boolean
        ' Deletes every TMS_CNItemLine under the consignment's lines, the reverse of the item
        ' creation in SplitConsignment; only item lines are deleted here. bUseTransaction follows
        ' the same rule as in SplitConsignment: with False this method begins, commits or rolls
        ' back its own transaction.
        Try
            Dim sSQL As String = ""

            'Start a transaction if one has not already been started
            '--------------------------------------------------------
            If Not bUseTransaction Then
                If Not typConnection.dbcConnector.BeginTransaction() Then Return False
            End If


            'Delete the existing item lines
            '----------------------------------
            sSQL = "DELETE TMS_CNItemLine FROM TMS_CNItemLine " & _
            "INNER JOIN TMS_ConsignmentLine ON TMS_CNItemLine.ConsignmentLineID = TMS_ConsignmentLine.ID " & _
            "WHERE ConsignmentID = " & lConsignmentID

            Dim bSuccess As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)


            If Not bUseTransaction Then
                If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bSuccess And Not bUseTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If
                Return False
            End If

            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Regroups split tracking rows for display. A run of consecutive rows that have a CNItemLineID
    ''' and share a location and transport package collapses into one parent row with summed
    ''' quantities. All rows of that run are copied into a child table linked by HeaderID through a
    ''' DataRelation named sRelationName. The view's table gains HeaderID and Deleted columns, so a
    ''' view must not be passed through here twice.
    ''' </summary>
    Public Shared Sub ProcessSplitRecords(dtvLines As DataView, sRelationName As String, ByVal typConnection As IConnectionVars)
        Try
            ' Populate the ID of the item/tracking records using the parent when there are more
            ' than one tracking record of the same line.  Also mark each tracking record that
            ' has been linked to the parent using the HeaderID field
            ' (TMS_CNItemLine records which have the same consignmentlineid)
            '-----------------------------------------------------------------------------
            Dim dtbSplitData As DataTable
            Dim drvLine As DataRowView
            Dim lMaxHeaderID As Long
            Dim lRow As Integer

            'Add a HeaderID field to the dataview and an empty table with 
            'just the HeaderID fields - to be used for the datarelations
            '-----------------------------------------------------------
            dtvLines.Table.Columns.Add(New System.Data.DataColumn("HeaderID", GetType(System.Int64)))
            ' The clone is taken after HeaderID is added but before Deleted, so the child table
            ' gets its own Deleted column separately further down.
            dtbSplitData = dtvLines.Table.Clone
            dtbSplitData.TableName = "Table0"
            ' A second table left in the DataSet is removed along with the first relation.
            ' AddTrackingToItemsTable, which imports into Tables(1), then writes into the new
            ' child table.
            If dtvLines.Table.DataSet.Tables.Count > 1 Then
                If dtvLines.Table.DataSet.Relations.Count > 0 Then dtvLines.Table.DataSet.Relations.RemoveAt(0)
                dtvLines.Table.DataSet.Tables.RemoveAt(1)
            End If
            dtvLines.Table.DataSet.Tables.Add(dtbSplitData)
            dtvLines.Table.Columns.Add(New DataColumn("Deleted", GetType(Integer)))
            dtvLines.Table.AcceptChanges()

            dtbSplitData.Columns.Add(New DataColumn("Deleted", GetType(Integer)))

            ' Only split rows take part in grouping; rows with CNItemLineID 0 keep their values.
            ' lRow counts positions in this filtered view, matching the index
            ' AddTrackingToItemsTable uses in its own copy of the view.
            dtvLines.RowFilter = "CNItemLineID > 0 "

            For Each drvLine In dtvLines
                ' Rows already absorbed into an earlier group have Deleted set and are skipped.
                ' Example: filtered rows A, B and C at one location and D at another give group 1,
                ' with parent A holding the A+B+C totals and children A, B and C. Then comes group
                ' 2, with parent D and child D; B and C are removed below.
                If Val(drvLine("Deleted").ToString) = 0 Then
                    AddTrackingToItemsTable(drvLine, dtvLines, lMaxHeaderID, lRow, typConnection)
                End If
                lRow += 1
            Next
            dtvLines.Table.AcceptChanges()

            'Actually delete the duplicate line row
            '-------------------------------------
            Dim rowLinesToDelete() As DataRow = dtvLines.Table.Select("Deleted = " & YesNoType.yes)
            Dim l As Integer
            For l = 0 To rowLinesToDelete.Length - 1
                ' Each group's parent was reset to not deleted, so only the absorbed rows are
                ' removed here.
                rowLinesToDelete(l).Delete()
            Next
            dtvLines.Table.AcceptChanges()

            'Remove the CNItemLineID from the dataview
            '------------------------------------------
            dtvLines.RowFilter = ""
            ' CNItemLineID is set to 0 on every remaining row, so grouped and ungrouped rows end
            ' up with the same value.
            For Each drvLine In dtvLines
                drvLine("CNItemLineID") = 0
            Next

            'If any rows have a non-zero HeaderID then establish a relationship between the Parent 
            'and the children of the parent (all under the same TableID
            '--------------------------------------------------------------------------------------
            If lMaxHeaderID > 0 Then
                ' The relation is created without constraints (last argument False), so neither
                ' column needs unique or matching values. It is added only when at least one group
                ' was formed.
                dtvLines.Table.DataSet.Relations.Add(New DataRelation(sRelationName, dtvLines.Table.Columns("HeaderID"), dtbSplitData.Columns("HeaderID"), False))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one group starting at rowSource, which sits at iStartingPos in the filtered view.
    ''' lMaxHeaderID is ByRef and goes up once per call, giving each group a new HeaderID. A
    ''' separate DataView with the same table, filter, sort and row state is used so its indexes
    ''' match the caller's positions while the caller's view is being enumerated.
    ''' </summary>
    Private Shared Sub AddTrackingToItemsTable(rowSource As DataRowView, dtvLines As DataView, ByRef lMaxHeaderID As Long, iStartingPos As Integer, ByVal typConnection As IConnectionVars)
        Try
            Dim drvLines As DataRowView
            Dim rowItems As DataRow
            Dim l As Integer

            Dim dtvLineClone As New DataView(dtvLines.Table, dtvLines.RowFilter, dtvLines.Sort, dtvLines.RowStateFilter)
            Dim sLineStatus As String = ""
            Dim lInitialStatusID As Long
            lMaxHeaderID += 1

            ' Replace null values with zeros to enable expected calculation
            If IsDBNull(rowSource("Items")) Then rowSource("Items") = 0
            If IsDBNull(rowSource("Pallets")) Then rowSource("Pallets") = 0
            If IsDBNull(rowSource("PalletSpaces")) Then rowSource("PalletSpaces") = 0
            If IsDBNull(rowSource("Weight")) Then rowSource("Weight") = 0
            If IsDBNull(rowSource("Cubic")) Then rowSource("Cubic") = 0

            ' Store the initial location reference
            Dim lInitialLocationRefTypeID As Long = rowSource("LocationReferenceTypeID")
            ' A null LocationReferenceID is read as 0, the same mapping used for each candidate
            ' row below, so null and 0 count as the same location. TransportPackageID takes part
            ' in the match only when the column exists; otherwise both sides stay 0.
            Dim lInitialLocationRefID As Long
            If IsDBNull(rowSource("LocationReferenceID")) Then
                lInitialLocationRefID = 0
            Else
                lInitialLocationRefID = rowSource("LocationReferenceID")
            End If
            Dim lInitialTransportPackageID As Long
            If dtvLines.Table.Columns.Contains("TransportPackageID") Then
                If Not IsDBNull(rowSource("TransportPackageID")) Then lInitialTransportPackageID = rowSource("TransportPackageID")
            End If

            ' Scanning starts at the source row itself, so the parent is imported as its own first
            ' child. The scan stops at the first row whose location type, location or transport
            ' package differs, so only an unbroken run of rows is grouped.
            For l = iStartingPos To dtvLineClone.Count - 1
                drvLines = dtvLineClone(l)
                Dim lLocationReferenceTypeID As Long
                If IsDBNull(drvLines("LocationReferenceTypeID")) Then
                    lLocationReferenceTypeID = 0
                Else
                    lLocationReferenceTypeID = drvLines("LocationReferenceTypeID")
                End If
                Dim lLocationReferenceID As Long
                If IsDBNull(drvLines("LocationReferenceID")) Then
                    lLocationReferenceID = 0
                Else
                    lLocationReferenceID = drvLines("LocationReferenceID")
                End If
                Dim lTransportPackageID As Long = 0
                If dtvLines.Table.Columns.Contains("TransportPackageID") Then
                    If Not IsDBNull(drvLines("TransportPackageID")) Then lTransportPackageID = drvLines("TransportPackageID")
                End If
                If lLocationReferenceTypeID <> lInitialLocationRefTypeID Or lLocationReferenceID <> lInitialLocationRefID Or lTransportPackageID <> lInitialTransportPackageID Then
                    Exit For
                Else
                    ' The imported copy is the last row of Tables(1) and receives this group's
                    ' HeaderID. The original row is marked Deleted so the caller skips it and
                    ' later removes it.
                    dtvLines.Table.DataSet.Tables(1).ImportRow(drvLines.Row)
                    rowItems = dtvLines.Table.DataSet.Tables(1).Rows(dtvLines.Table.DataSet.Tables(1).Rows.Count - 1)
                    rowItems("HeaderID") = lMaxHeaderID
                    drvLines("Deleted") = YesNoType.yes
                    ' Only add Items to Row Source if NOT the parent record!
                    If drvLines("ID") <> rowSource("ID") Then
                        ' Accumulate the values if changed because of location
                        rowSource("Items") += rowItems("Items")
                        rowSource("Pallets") += rowItems("Pallets")
                        rowSource("PalletSpaces") += rowItems("PalletSpaces")
                        rowSource("Weight") += rowItems("Weight")
                        rowSource("Cubic") += rowItems("Cubic")
                    End If
                    ' lInitialStatusID 0 means not yet set. The first matched row fixes the status
                    ' and takes the parent's LineStatus or StatusDesc text. A later row with a
                    ' different StatusID sets it to -1 and blanks the text, so a group with mixed
                    ' statuses shows an empty status.
                    If lInitialStatusID = 0 Then
                        lInitialStatusID = drvLines("StatusID")
                        If dtvLines.Table.Columns.Contains("LineStatus") Then
                            sLineStatus = rowSource("LineStatus")
                        ElseIf dtvLines.Table.Columns.Contains("StatusDesc") Then
                            sLineStatus = rowSource("StatusDesc")
                        End If
                    Else
                        If lInitialStatusID <> drvLines("StatusID") Then
                            lInitialStatusID = -1
                            sLineStatus = ""
                        End If
                    End If
                End If
            Next
            ' The parent is reset to not deleted here, because the loop marked it Deleted when it
            ' imported itself.
            rowSource("Deleted") = YesNoType.no
            rowSource("HeaderID") = lMaxHeaderID
            If dtvLines.Table.Columns.Contains("LineStatus") Then
                rowSource("LineStatus") = sLineStatus
            ElseIf dtvLines.Table.Columns.Contains("StatusDesc") Then
                rowSource("StatusDesc") = sLineStatus
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a short text for a consignment's current position, or an empty string. Open
    ''' in-transit manifest lines are checked first, both direct ones and those through a transport
    ''' package. Only when there are none are the current planning rows inspected.
    ''' </summary>
    Public Shared Function GetConsignmentCurrentTrackingDescription(ByVal lConsignmentID As Long, ByVal typConnection As IConnectionVars) As String
        Try
            Dim sSQL As String = ""
            ' The consignment ID is placed into a DECLARE, and @InTransitStatus is compared with
            ' NumField1 of the Param row for each manifest line's status.
            sSQL = " DECLARE @ConsignmentID BIGINT = " & lConsignmentID & vbNewLine
            sSQL &= " DECLARE @InTransitStatus INT = 5 " & vbNewLine
            sSQL &= " SELECT TMS_Manifest.ID, TMS_Manifest.FromDepotID, TMS_Manifest.ToDepotID, TMS_Depot.Name AS Depot from TMS_ManifestLine " & vbNewLine
            sSQL &= " LEFT JOIN Param pTrackingStatus ON pTrackingStatus.ID = TMS_ManifestLine.LineStatusID " & vbNewLine
            sSQL &= " LEFT JOIN TMS_Manifest ON TMS_Manifest.ID = TMS_ManifestLine.ManifestID " & vbNewLine
            sSQL &= " LEFT JOIN TMS_Depot ON TMS_Depot.ID = TMS_Manifest.ToDepotID " & vbNewLine
            sSQL &= " WHERE pTrackingStatus.NumField1 = @InTransitStatus AND ConsignmentID=@ConsignmentID " & vbNewLine
            sSQL &= " UNION ALL " & vbNewLine
            sSQL &= " SELECT TMS_TransportPackageManifestLine.ManifestID AS ID, TMS_Manifest.FromDepotID, TMS_Manifest.ToDepotID, TMS_Depot.Name AS Depot " & vbNewLine
            sSQL &= " FROM TMS_TransportPackageManifestLine " & vbNewLine
            sSQL &= " LEFT JOIN TMS_ManifestLine ON TMS_ManifestLine.ID = TMS_TransportPackageManifestLine.ManifestLineID " & vbNewLine
            sSQL &= " LEFT JOIN Param pTrackingStatus ON pTrackingStatus.ID = TMS_ManifestLine.LineStatusID " & vbNewLine
            sSQL &= " LEFT JOIN TMS_Manifest ON TMS_Manifest.ID=TMS_TransportPackageManifestLine.ManifestID " & vbNewLine
            sSQL &= " LEFT JOIN TMS_Depot ON TMS_Depot.ID = TMS_Manifest.ToDepotID " & vbNewLine
            sSQL &= " WHERE pTrackingStatus.NumField1 = @InTransitStatus AND TMS_TransportPackageManifestLine.ConsignmentID=@ConsignmentID " & vbNewLine
            ' ORDER BY applies to the whole UNION, so row 0 is the line on the highest manifest ID
            ' from either source.
            sSQL &= " ORDER BY ID DESC " & vbNewLine

            Dim dtsManifest As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsManifest)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return ""

                Case TrueFalseErrorType.False
                    ' A manifest whose from and to depots are equal gives the local in-transit
                    ' message with an empty argument. Otherwise the destination depot name is
                    ' passed in proper case, for example 'NORTH YARD' becomes 'North Yard'.
                    If dtsManifest.Tables(0).Rows(0).Item("FromDepotID") = dtsManifest.Tables(0).Rows(0).Item("ToDepotID") Then
                        Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_InTransit_Local", New String() {""})

                    Else
                        Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_InTransit", New String() {StrConv(dtsManifest.Tables(0).Rows(0).Item("Depot"), VbStrConv.ProperCase)})

                    End If

                Case TrueFalseErrorType.True
                    ' Search for delivery status
                    sSQL = " DECLARE @ConsignmentID BIGINT = " & lConsignmentID & vbNewLine
                    ' Takes planning rows that are currently in (InActualFlag 1, OutActualFlag 0)
                    ' for the consignment itself. The second half of the UNION adds rows for any
                    ' transport package holding it; those planning rows carry ConsignmentID 0 and
                    ' are found through TransportPackageID.
                    sSQL &= " SELECT " & vbNewLine
                    sSQL &= " TMS_ConsignmentPlanning.ID " & vbNewLine
                    sSQL &= " , TMS_ConsignmentPlanning.ConsignmentID " & vbNewLine
                    sSQL &= " , TMS_ConsignmentPlanning.LocationReferenceTypeID " & vbNewLine
                    sSQL &= " , TMS_ConsignmentPlanning.LocationReferenceID " & vbNewLine
                    sSQL &= " , TMS_ConsignmentPlanning.StatusID " & vbNewLine
                    sSQL &= " , pStatus.NumField1 AS StatusEnum" & vbNewLine
                    ' Depot is filled only when the location type's NumField1 is 3; otherwise it
                    ' is NULL.
                    sSQL &= " , CASE WHEN pLocationReferenceType.NumField1 = 3 THEN TMS_Depot.Name END AS Depot " & vbNewLine
                    sSQL &= " FROM TMS_ConsignmentPlanning " & vbNewLine
                    sSQL &= " LEFT JOIN Param pStatus ON pStatus.ID = StatusID " & vbNewLine
                    sSQL &= " LEFT JOIN Param pLocationReferenceType ON pLocationReferenceType.ID = LocationReferenceTypeID " & vbNewLine
                    sSQL &= " LEFT JOIN TMS_Depot ON TMS_Depot.ID = LocationReferenceID " & vbNewLine
                    sSQL &= " WHERE InActualFlag = 1 and OutActualFlag=0 AND TMS_ConsignmentPlanning.ConsignmentID=@ConsignmentID " & vbNewLine
                    sSQL &= " UNION ALL " & vbNewLine
                    sSQL &= " SELECT " & vbNewLine
                    sSQL &= " TMS_ConsignmentPlanning.ID " & vbNewLine
                    sSQL &= " , TMS_TransportPackageLine.ConsignmentID " & vbNewLine
                    sSQL &= " , TMS_ConsignmentPlanning.LocationReferenceTypeID " & vbNewLine
                    sSQL &= " , TMS_ConsignmentPlanning.LocationReferenceID " & vbNewLine
                    sSQL &= " , TMS_ConsignmentPlanning.StatusID " & vbNewLine
                    sSQL &= " , pStatus.NumField1 AS StatusEnum " & vbNewLine
                    sSQL &= " , CASE WHEN pLocationReferenceType.NumField1 = 3 THEN TMS_Depot.Name END AS Depot " & vbNewLine
                    sSQL &= " FROM TMS_TransportPackageLine " & vbNewLine
                    sSQL &= " INNER JOIN TMS_ConsignmentPlanning ON " & vbNewLine
                    sSQL &= " TMS_ConsignmentPlanning.ConsignmentID = 0 " & vbNewLine
                    sSQL &= " AND TMS_ConsignmentPlanning.TransportPackageID = TMS_TransportPackageLine.TransportPackageID " & vbNewLine
                    sSQL &= " LEFT JOIN Param pStatus ON pStatus.ID = StatusID " & vbNewLine
                    sSQL &= " LEFT JOIN Param pLocationReferenceType ON pLocationReferenceType.ID = LocationReferenceTypeID " & vbNewLine
                    sSQL &= " LEFT JOIN TMS_Depot ON TMS_Depot.ID = LocationReferenceID " & vbNewLine
                    sSQL &= " WHERE InActualFlag=1 AND OutActualFlag=0 AND TMS_TransportPackageLine.ConsignmentID=@ConsignmentID " & vbNewLine
                    sSQL &= " ORDER BY ID DESC " & vbNewLine
                    dtsManifest = typConnection.dbcConnector.GetDataSet(sSQL)

                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsManifest)

                        Case TrueFalseErrorType.True
                            Return ""

                        Case TrueFalseErrorType.False
                            ' With one row the status maps straight to a message, and any status
                            ' not listed gives an empty string.
                            If dtsManifest.Tables(0).Rows.Count = 1 Then
                                Select Case CType(dtsManifest.Tables(0).Rows(0).Item("StatusEnum"), e_TrackingStatus)
                                    Case e_TrackingStatus.LinehaulArrival, e_TrackingStatus.LinehaulDeparture, e_TrackingStatus.ItemsReturnedToDepot, e_TrackingStatus.ItemsAwaitingReturnToDepot, e_TrackingStatus.InterstateManifest
                                        ' ' Depot' is appended unless the name already ends with
                                        ' DEPOT in any letter case. 'NORTH YARD' gives 'North Yard
                                        ' Depot', and 'north depot' gives 'North Depot'.
                                        If dtsManifest.Tables(0).Rows(0).Item("Depot").ToString.Trim.ToUpper.EndsWith("DEPOT") Then
                                            Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_Depot", New String() {StrConv(dtsManifest.Tables(0).Rows(0).Item("Depot").ToString, VbStrConv.ProperCase)})
                                        Else
                                            Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_Depot", New String() {StrConv(dtsManifest.Tables(0).Rows(0).Item("Depot").ToString, VbStrConv.ProperCase) & " Depot"})
                                        End If
                                    Case e_TrackingStatus.Delivered
                                        Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_Delivered")
                                    Case e_TrackingStatus.FollowThisIsCreated, e_TrackingStatus.FollowThisIsPrinted
                                        Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_AwaitingPickup")
                                    Case Else
                                        Return ""
                                End Select
                            Else
                                ' With several rows, any row whose StatusEnum is 6 gives the
                                ' delivered message first. Otherwise any depot-type status gives
                                ' the depot message, built from the Depot of row 0, the highest
                                ' planning ID. When neither applies, control reaches the empty
                                ' string returned after the outer Select.
                                Dim lCountDel As Integer = dtsManifest.Tables(0).Select("StatusEnum=" & 6).Count
                                If lCountDel > 0 Then
                                    Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_Delivered")
                                Else
                                    Dim lCountDep As Integer = dtsManifest.Tables(0).Select("StatusEnum IN (" & e_TrackingStatus.ItemsReturnedToDepot & "," & e_TrackingStatus.ItemsAwaitingReturnToDepot & "," & e_TrackingStatus.LinehaulArrival & "," & e_TrackingStatus.LinehaulDeparture & "," & e_TrackingStatus.InterstateManifest & ")").Count
                                    If lCountDep > 0 Then
                                        If dtsManifest.Tables(0).Rows(0).Item("Depot").ToString.Trim.ToUpper.EndsWith("DEPOT") Then
                                            Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_Depot", New String() {StrConv(dtsManifest.Tables(0).Rows(0).Item("Depot").ToString, VbStrConv.ProperCase)})
                                        Else
                                            Return typConnection.chlHandler.GetMLMessage("TrackAndTrace_Depot", New String() {StrConv(dtsManifest.Tables(0).Rows(0).Item("Depot").ToString, VbStrConv.ProperCase) & " Depot"})
                                        End If
                                    End If
                                End If
                            End If

                        Case TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Return ""
                    End Select

            End Select
            Return ""
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns a view of the consignment's planning rows at one kind of location that are in
    ''' (actual or proposed) and not yet out (neither actual nor proposed). The location kind
    ''' becomes a Param ID through the TRACKING_LOCATION rows matched on NumField4. On an exception
    ''' the empty DataView created first is returned.
    ''' </summary>
    Public Shared Function GetConsignmentPlanningForManifest(ByVal lConsignmentID As Long, ByVal sGridName As String, ByVal eLocRefType As e_LocationReferenceType, ByVal typConnection As IConnectionVars) As DataView
        GetConsignmentPlanningForManifest = New DataView
        Try
            Dim sSQL As String = ""


            sSQL = "SELECT TMS_ConsignmentPlanning.ID" & vbNewLine
            sSQL &= ", TMS_ConsignmentPlanning.StatusID " & vbNewLine
            sSQL &= ", TMS_ConsignmentPlanning.CNItemLineID " & vbNewLine
            sSQL &= ", TMS_ConsignmentPlanning.LocationReferenceTypeID " & vbNewLine
            ' sGridName is quoted by Str2SQL and returned as a constant GridName column, so every
            ' row carries the caller's grid name.
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(sGridName) & " AS GridName " & vbNewLine
            sSQL &= ", TMS_Consignment.DeliveryDepotID AS ConToDepotID" & vbNewLine
            sSQL &= ", TMS_Consignment.PickupDepotID AS ConFromDepotID" & vbNewLine
            sSQL &= ", TMS_Consignment.DebtorID " & vbNewLine
            sSQL &= " FROM TMS_ConsignmentPlanning " & vbNewLine
            sSQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ConsignmentPlanning.ConsignmentID " & vbNewLine
            sSQL &= " WHERE TMS_ConsignmentPlanning.ConsignmentID = " & lConsignmentID & vbNewLine
            sSQL &= " AND TMS_ConsignmentPlanning.LocationReferenceTypeID = " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", eLocRefType, ReturnTypes.NumField4, False) & vbNewLine
            sSQL &= " AND ((TMS_ConsignmentPlanning.InActualFlag = 1 OR TMS_ConsignmentPlanning.InProposedFlag = 1) "
            sSQL &= "  AND TMS_ConsignmentPlanning.OutActualFlag = 0 AND TMS_ConsignmentPlanning.OutProposedflag = 0) "

            GetConsignmentPlanningForManifest = typConnection.dbcConnector.GetDataView(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
