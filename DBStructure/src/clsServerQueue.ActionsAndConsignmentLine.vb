' Turns a staged new-line record held against a server queue entry into a real consignment line.
' CreateNewConsignmentLine reads the staged row and copies its fields onto a new line for the
' consignment the queue entry refers to. It then inserts the line using SQL built by
' clsConsignmentLine and hands the saved line back through its ByRef argument.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection
Imports LANTAVIA.Utilities
Imports System.Net.Mail
Imports System.Data

Partial Public Class clsServerQueue
    Private Enum eConsignmentAction
        RePrice = 1
        UpdateActuals = 2
    End Enum
    Private Enum eStockReceiptAction
        Receive = 1
        PartReceive = 2
    End Enum
    Private Enum eCustomerOrderBulkPickStockAction
        PickCustOrderBulk = 22
        PartPickCustOrderBulk = 23
    End Enum
    Private Enum eSalesOrderBulkPickStockAction
        PickSalesOrderBulk = 44
        PartPickSalesOrderBulk = 45
    End Enum


    ''' <summary>
    ''' Returns True only when the staged row was found and inserted. When no row matches, the
    ''' lookup reports an error, execution fails or an exception is thrown, it returns False and
    ''' leaves typCurrentLine untouched, so callers must check the result before using that
    ''' argument.
    ''' </summary>
    Private Shared Function CreateNewConsignmentLine(ByVal typServerQueue As cls_ServerQueue, ByVal lLineID As Long, ByVal typConnection As IConnectionVars, ByRef typCurrentLine As cls_TMS_ConsignmentLine) As Boolean
        Try
            Dim typLine As New cls_TMS_ConsignmentLine
            Dim dtsNewLine As DataSet
            Dim drwNewLine As DataRow
            Dim teError As TrueFalseErrorType
            Dim sSQL As String
            dtsNewLine = typConnection.dbcConnector.GetDataSet(String.Format("SELECT * FROM ServerConsignmentNewLine WHERE ServerQueueID = {0} AND ServerConsignmentLineID = {1}", typServerQueue.ID, lLineID))
            teError = typConnection.dbcConnector.DatasetIsEmpty(dtsNewLine)
            If teError <> TrueFalseErrorType.Error_ Then
                If teError = TrueFalseErrorType.True_ Then
                    ' No lines found
                    Return (False)
                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return (False)
            End If
            ' Only the first matching row is used; any further rows with the same queue and line
            ' IDs are ignored.
            drwNewLine = dtsNewLine.Tables(0).Rows(0)
            typLine.ConsignmentID = typServerQueue.ReferenceID
            ' Text columns go through ToString, so a null there becomes an empty string rather
            ' than raising an error.
            typLine.LineNumber = drwNewLine.Item("LineNumber").ToString
            typLine.Reference = drwNewLine.Item("Reference").ToString
            typLine.ProductID = drwNewLine.Item("ProductID")
            typLine.Description = drwNewLine.Item("Description").ToString
            typLine.CommodityID = drwNewLine.Item("CommodityID")
            typLine.FreightTypeID = drwNewLine.Item("FreightTypeID")
            typLine.ProdAltUOMID = drwNewLine.Item("ProdAltUOMID")
            typLine.UOMID = drwNewLine.Item("UOMID")
            ' The new row's ID is read from the connector's Identity immediately after the insert
            ' succeeds, before any other statement runs on that connector.
            sSQL = clsConsignmentLine.GetSQL_Insert_TMS_ConsignmentLine(typLine, typConnection, "")
            If typConnection.dbcConnector.ExecTransaction(sSQL) Then
                typLine.ID = typConnection.dbcConnector.Identity
                typCurrentLine = typLine
                Return (True)
            Else
                Return (False)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            Return (False)
        End Try
    End Function

End Class
