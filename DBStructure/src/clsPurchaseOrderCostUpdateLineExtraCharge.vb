' Maps rows of the PurchaseOrderCostUpdateLineExtraCharge table onto
' cls_PurchaseOrderCostUpdateLineExtraCharge objects and builds the SQL text used to read, insert,
' update and delete them. Saving a cost update rewrites its rows: every existing row of the update
' is deleted, then each in-memory line is inserted through the insert builder, each statement run
' by the connector's ExecTransaction. Two checks report whether purchase orders already appear in
' another cost update that is not cancelled. Each method passes exceptions to the connection's
' error handler, and the SQL builders then return a LogCriticalError call instead of the statement
' they were building.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary.Functions

Imports LANTAVIA
Imports LANTAVIA.Collections
Imports LANTAVIA.Connections
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Imports LANTAVIA.Structures
Imports DBStructure.InterfacesWin
Imports LANTAVIA.Utilities

Imports CentralHandlerLibrary
Imports Multilingual
Imports System.Data.OleDb
Imports LANTAVIA_DX_Controls
Imports AdvancedSearch

''' <summary>
''' Class covering the data-relevant functionality of the PurchaseOrderCostUpdateLineExtraCharge table.
''' </summary>
Public Class clsPurchaseOrderCostUpdateLineExtraCharge

    '*******************************************************************
    'FUNCTIONS
    '*******************************************************************

    'BO/DAL mapping
    Public Shared Function Populate_PurchaseOrderCostUpdateLineExtraCharge(rowLineExtraCharge As DataRowView, typConnection As IConnectionVars) As cls_PurchaseOrderCostUpdateLineExtraCharge

        ' The result object is created before the Try, so if a later assignment throws, the caller
        ' gets the object with the fields set so far rather than Nothing.
        Populate_PurchaseOrderCostUpdateLineExtraCharge = New cls_PurchaseOrderCostUpdateLineExtraCharge


        Try
            With rowLineExtraCharge

                ' Each column is copied only when the view contains it, so both the full select
                ' from GetSQL_PurchaseOrderCostUpdateLineExtraCharge and narrower views can be
                ' mapped; a missing column leaves that member at its default value.
                If rowLineExtraCharge.DataView.Table.Columns.Contains("ID") Then Populate_PurchaseOrderCostUpdateLineExtraCharge.ID = .Item("ID")
                If (rowLineExtraCharge.DataView.Table.Columns.Contains("PurchaseOrderCostUpdateID")) Then Populate_PurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderCostUpdateID = .Item("PurchaseOrderCostUpdateID")
                If (rowLineExtraCharge.DataView.Table.Columns.Contains("PurchaseOrderLineID")) Then Populate_PurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderLineID = .Item("PurchaseOrderLineID")
                If (rowLineExtraCharge.DataView.Table.Columns.Contains("PurchaseOrderID")) Then Populate_PurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderID = .Item("PurchaseOrderID")
                If rowLineExtraCharge.DataView.Table.Columns.Contains("ProductCost") Then Populate_PurchaseOrderCostUpdateLineExtraCharge.ProductCost = .Item("ProductCost")
                If (rowLineExtraCharge.DataView.Table.Columns.Contains("ExtraChargeID")) Then Populate_PurchaseOrderCostUpdateLineExtraCharge.ExtraChargeID = .Item("ExtraChargeID")
                If (rowLineExtraCharge.DataView.Table.Columns.Contains("ManualOverrideFlag")) Then Populate_PurchaseOrderCostUpdateLineExtraCharge.ManualOverrideFlag = .Item("ManualOverrideFlag")
                If (rowLineExtraCharge.DataView.Table.Columns.Contains("ProductCostPerc")) Then Populate_PurchaseOrderCostUpdateLineExtraCharge.ProductCostPerc = .Item("ProductCostPerc")
                ' ProductID and LocalExtendedCost are not columns of this table; they arrive from
                ' the LEFT JOIN to PurchaseOrderLine in the select builder and are written to the
                ' underscore members, not to the settable properties used above.
                If (rowLineExtraCharge.DataView.Table.Columns.Contains("ProductID")) Then Populate_PurchaseOrderCostUpdateLineExtraCharge._ProductID = .Item("ProductID")
                If (rowLineExtraCharge.DataView.Table.Columns.Contains("LocalExtendedCost")) Then Populate_PurchaseOrderCostUpdateLineExtraCharge._LocalExtendedCost = .Item("LocalExtendedCost")
            End With

            'CATCH ANY ERROR
        Catch excError As Exception
            ' After reporting, the function falls through and returns the partly filled object, so
            ' callers cannot tell from the result alone that mapping failed.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError)

        End Try

    End Function

    ''' <summary>
    ''' Replaces all extra charge rows of one cost update. Order matters: the delete must run first,
    ''' otherwise the inserts would add to the old rows. It stops and returns False at the first
    ''' statement that fails; how statements that already ran are treated is up to the connector.
    ''' </summary>
    Public Shared Function SavePurchaseOrderCostUpdateLineExtraCharges(typPurchaseOrderCostUpdate As cls_PurchaseOrderCostUpdate, typConnection As IConnectionVars) As Boolean
        Try
            'DELETE ALL EXTRA CHARGE LINES OF THE COST UPDATE
            Dim sSQL As String = ""
            sSQL = "DELETE FROM PurchaseOrderCostUpdateLineExtraCharge WHERE PurchaseOrderCostUpdateID = " & typPurchaseOrderCostUpdate.ID
            If (Not typConnection.dbcConnector.ExecTransaction(sSQL)) Then
                Return False
            End If

            'SAVE EXTRA CHARGE LINES OF THE COST UPDATE
            For Each lineExtraCharge In typPurchaseOrderCostUpdate.LineExtraCharges
                ' Each line is stamped with the parent's ID before its insert is built, so the
                ' parent cost update must already have its ID when this is called.
                lineExtraCharge.PurchaseOrderCostUpdateID = typPurchaseOrderCostUpdate.ID
                sSQL = GetSQL_Insert_PurchaseOrderCostUpdateLineExtraCharge(lineExtraCharge, typConnection)
                If (Not typConnection.dbcConnector.ExecTransaction(sSQL)) Then
                    Return False
                End If
            Next

            ' An empty LineExtraCharges collection still runs the delete and returns True, leaving
            ' the cost update with no extra charge rows.
            Return True
            'CATCH ANY ERROR
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when any extra charge row for the order belongs to a cost update other than
    ''' lExceptID whose status is not cancelled. TOP 1 is enough because only existence matters.
    ''' Both error paths fall through to the final Return True, so on failure the order is treated
    ''' as already taken.
    ''' </summary>
    Public Shared Function IsPurchaseOrderInCostUpdate(lPurchaseOrderID As Long, lExceptID As Long, typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT TOP 1 PurchaseOrderCostUpdateLineExtraCharge.ID FROM PurchaseOrderCostUpdateLineExtraCharge "
            sSQL &= " INNER JOIN PurchaseOrderCostUpdate ON PurchaseOrderCostUpdate.ID = PurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderCostUpdateID"
            sSQL &= " WHERE PurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderID = " & lPurchaseOrderID
            ' lExceptID lets the cost update being edited ignore its own rows; an ID that matches
            ' no cost update makes the check cover all of them.
            sSQL &= " AND PurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderCostUpdateID <> " & lExceptID
            ' The status value counted as cancelled is read through clsParamVar.GetID from the
            ' PURCHASE_COST_UPDATE_STATUS parameter rather than written into the SQL.
            sSQL &= " AND PurchaseOrderCostUpdate.StatusID <> " & clsParamVar.GetID(typConnection, "PURCHASE_COST_UPDATE_STATUS", ePurchaseOrderCostUpdateStatus.Cancelled, ReturnTypes.NumField1, False)
            Dim dstResults As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty is tri-state: False means rows were found, Error_Occured means the
            ' query failed, and True falls to Case Else.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstResults)
                Case TrueFalseErrorType.[False]
                    Return True
                Case TrueFalseErrorType.Error_Occured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                Case Else
                    Return False
            End Select
            'CATCH ANY ERROR
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' List version of the check, but with the opposite default: it returns True only when matches
    ''' are found and False both when none are found and on any error. Found order numbers are
    ''' appended to sOrdersFound, which is never cleared here, so the caller should pass it in
    ''' empty.
    ''' </summary>
    Public Shared Function ArePurchaseOrdersInCostUpdate(lstPurchaseOrders As List(Of Long), lExceptID As Long, typConnection As IConnectionVars, ByRef sOrdersFound As String) As Boolean
        Try
            Dim sSQL As String = ""
            ' Each order is shown as OrderNo-BackOrderNo, and DISTINCT makes an order with several
            ' charge rows appear only once.
            sSQL = "SELECT DISTINCT PurchaseOrder.OrderNo + '-' + PurchaseOrder.BackOrderNo AS OrderNo FROM PurchaseOrderCostUpdateLineExtraCharge "
            sSQL &= " INNER JOIN PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderID "
            sSQL &= " INNER JOIN PurchaseOrderCostUpdate ON PurchaseOrderCostUpdate.ID = PurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderCostUpdateID"
            sSQL &= " WHERE PurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderID IN (" & String.Join(",", lstPurchaseOrders) & ") "
            sSQL &= " AND PurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderCostUpdateID <> " & lExceptID
            sSQL &= " AND PurchaseOrderCostUpdate.StatusID <> " & clsParamVar.GetID(typConnection, "PURCHASE_COST_UPDATE_STATUS", ePurchaseOrderCostUpdateStatus.Cancelled, ReturnTypes.NumField1, False)
            Dim dstResults As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstResults)
                Case TrueFalseErrorType.[False]
                    Dim lLoop = 0
                    For Each drwRow As DataRow In dstResults.Tables(0).Rows
                        lLoop = lLoop + 1
                        sOrdersFound &= vbNewLine & drwRow.Item("OrderNo").ToString
                        ' The counter is tested after the number is appended, so up to six numbers
                        ' are listed. With eight matches, rows one to six are added, lLoop reaches
                        ' 6, "..." is appended and the loop ends.
                        If (lLoop > 5) Then
                            sOrdersFound &= vbNewLine & "..."
                            Exit For
                        End If
                    Next
                    Return True
                Case TrueFalseErrorType.Error_Occured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            End Select
            ' Reached when no rows were found or after an error has been reported.
            Return False
            'CATCH ANY ERROR
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError)
        End Try
        Return False
    End Function


#Region "CRUD Statements"

    ''' <summary>
    ''' Builds the insert without the ID column, so the new row's ID comes from the database. Values
    ''' are concatenated unquoted, so each property must turn into text the database accepts as a
    ''' literal.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PurchaseOrderCostUpdateLineExtraCharge(typPurchaseOrderCostUpdateLineExtraCharge As cls_PurchaseOrderCostUpdateLineExtraCharge, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""


        Try
            With typPurchaseOrderCostUpdateLineExtraCharge

                'SqlStatement
                sSQL = " INSERT INTO [PurchaseOrderCostUpdateLineExtraCharge] "
                sSQL &= " ( "
                sSQL &= "  [PurchaseOrderCostUpdateID] "
                sSQL &= ", [PurchaseOrderLineID] "
                sSQL &= ", [PurchaseOrderID] "
                sSQL &= ", [ProductCost] "
                sSQL &= ", [ExtraChargeID] "
                sSQL &= ", [ManualOverrideFlag] "
                sSQL &= ", [ProductCostPerc] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .PurchaseOrderCostUpdateID
                sSQL &= ", " & .PurchaseOrderLineID
                sSQL &= ", " & .PurchaseOrderID
                sSQL &= ", " & .ProductCost
                sSQL &= ", " & .ExtraChargeID
                sSQL &= ", " & .ManualOverrideFlag
                sSQL &= ", " & .ProductCostPerc
                sSQL &= " ) "


            End With

            'CATCH ANY ERROR
        Catch excError As Exception
            ' On failure the caller receives a call to LogCriticalError naming this method, so
            ' executing the returned text logs the problem instead of running a half-built
            ' statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError)

        End Try


        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites every stored column of the row matched by ID. ProductID and LocalExtendedCost are
    ''' not written because they come from PurchaseOrderLine.
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseOrderCostUpdateLineExtraCharge(typPurchaseOrderCostUpdateLineExtraCharge As cls_PurchaseOrderCostUpdateLineExtraCharge, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""


        Try
            With typPurchaseOrderCostUpdateLineExtraCharge

                'SqlStatement
                sSQL = " UPDATE [PurchaseOrderCostUpdateLineExtraCharge] "
                sSQL &= " SET "
                sSQL &= "  [PurchaseOrderCostUpdateID] = " & .PurchaseOrderCostUpdateID
                sSQL &= ", [PurchaseOrderLineID] = " & .PurchaseOrderLineID
                sSQL &= ", [PurchaseOrderID] = " & .PurchaseOrderID
                sSQL &= ", [ProductCost] = " & .ProductCost
                sSQL &= ", [ExtraChargeID] = " & .ExtraChargeID
                sSQL &= ", [ManualOverrideFlag] = " & .ManualOverrideFlag
                sSQL &= ", [ProductCostPerc] = " & .ProductCostPerc
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID


            End With

            'CATCH ANY ERROR
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError)

        End Try


        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes a single row by ID; the save routine above deletes by cost update ID instead.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseOrderCostUpdateLineExtraCharge(typPurchaseOrderCostUpdateLineExtraCharge As cls_PurchaseOrderCostUpdateLineExtraCharge, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            'SQL Statement
            sSQL = " DELETE [PurchaseOrderCostUpdateLineExtraCharge] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPurchaseOrderCostUpdateLineExtraCharge.ID


        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError)

        End Try


        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the join, so it must start with a space and its own
    ''' keyword, such as WHERE or ORDER BY; with the default empty string every row is returned. The
    ''' column list matches the names Populate_PurchaseOrderCostUpdateLineExtraCharge looks for.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseOrderCostUpdateLineExtraCharge(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""

        Try

            'SQL Statement
            sSQL = " SELECT "
            sSQL &= "  PurchaseOrderCostUpdateLineExtraCharge.[ID] "
            sSQL &= ", PurchaseOrderCostUpdateLineExtraCharge.[PurchaseOrderCostUpdateID] "
            sSQL &= ", PurchaseOrderCostUpdateLineExtraCharge.[PurchaseOrderLineID] "
            sSQL &= ", PurchaseOrderCostUpdateLineExtraCharge.[PurchaseOrderID] "
            sSQL &= ", PurchaseOrderCostUpdateLineExtraCharge.[ProductCost] "
            sSQL &= ", PurchaseOrderCostUpdateLineExtraCharge.[ExtraChargeID] "
            sSQL &= ", PurchaseOrderCostUpdateLineExtraCharge.[ManualOverrideFlag] "
            sSQL &= ", PurchaseOrderCostUpdateLineExtraCharge.[ProductCostPerc] "


            'NEW FOR S265 
            sSQL &= ", PurchaseOrderLine.ProductID "
            ' Because the join is a LEFT JOIN, a charge row whose purchase order line no longer
            ' exists is still returned, with null ProductID and LocalExtendedCost.
            sSQL &= ", PurchaseOrderLine.LocalExtendedCost "


            'FROM
            sSQL &= " FROM [PurchaseOrderCostUpdateLineExtraCharge] "


            'NEW FOR S265
            sSQL &= " LEFT JOIN PurchaseOrderLine ON PurchaseOrderLine.ID = [PurchaseOrderCostUpdateLineExtraCharge].PurchaseOrderLineID "


            ' Column names are qualified with the table name so that a condition referring to
            ' PurchaseOrderLine columns does not clash with this table's columns of the same name.
            sSQL &= sCondition

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError)

        End Try

        Return sSQL
    End Function
#End Region

End Class
