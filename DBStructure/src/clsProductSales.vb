' Totals the shipped quantity and line value of one product for one principal over a GL period or
' a whole GL year. Only sales orders in the invoiced financial status that have a non-cancelled
' sales-order invoice in that span are counted. GetProductSalesToDate is the entry point: it gets
' the T-SQL batch from GetSQL_ProductSalesToDate, runs it through the connection's connector and
' copies the first row into a cls_ProductSales. Failures go to the connection's error handler
' instead of being thrown, so callers get back a cls_ProductSales either way.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Data.SqlClient

Public Class clsProductSales

    Public Sub New()
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Shared, so it is built from the connection of the first call and then kept for every later
    ''' call.
    ''' </summary>
    Private Shared _typFinancialStatus As clsSalesOrderFinancialStatusVariables

#End Region

#Region "Shared"
#Region "Queries"

    ''' <summary>
    ''' Builds a single batch that declares T-SQL variables, sets them from the arguments as literal
    ''' text, then selects the totals, so the caller runs it as one command.
    ''' </summary>
    Private Shared Function GetSQL_ProductSalesToDate(ByVal lProductID As Long, _
                                                      ByVal lPrincipalID As Long, _
                                                      ByVal lWarehouseID As Long, _
                                                      ByVal typGLPeriod As cls_FMS_GL_Calendar, _
                                                      ByVal eType As LANTAVIA.Enums.EnumProductSalesToDateType, _
                                                      ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try
            If _typFinancialStatus Is Nothing Then
                _typFinancialStatus = New clsSalesOrderFinancialStatusVariables(typConnection)
            End If


            strSQL &= " DECLARE @YTD			AS BIGINT"
            strSQL &= " DECLARE @LangID 		AS BIGINT"
            strSQL &= " DECLARE @PrincipalID 	AS BIGINT"
            strSQL &= " DECLARE @ProductID	AS BIGINT"
            strSQL &= " DECLARE @WarehouseID	AS BIGINT"
            strSQL &= " DECLARE @SalesOrderRunType AS BIGINT"
            strSQL &= " DECLARE @CancelInvStatusID AS BIGINT"
            strSQL &= " DECLARE @GLYearID		AS BIGINT"
            strSQL &= " DECLARE @GLPeriodID	AS DATETIME"
            strSQL &= " DECLARE @FinancialStatusID_Invoiced			    AS BIGINT"



            ' Any type other than PTD sets this flag to 1.
            If eType = LANTAVIA.Enums.EnumProductSalesToDateType.PTD Then
                strSQL &= " SET @YTD = 0"
            Else
                strSQL &= " SET @YTD = 1"
            End If


            strSQL &= " SET @ProductID	= " & lProductID
            strSQL &= " SET @PrincipalID	= " & lPrincipalID
            strSQL &= " SET @WarehouseID 	= " & lWarehouseID
            strSQL &= " SET @LangID 		= " & typConnection.chlHandler.Language.CurrentLanguageID


            strSQL &= " SET @GLPeriodID   = " & typGLPeriod.ID
            strSQL &= " SET @GLYearID	    = " & typGLPeriod.YearID

            ' The invoiced status ID comes from the financial-status helper, while the run type
            ' and cancelled status are looked up in Param at run time by their enum numbers.
            strSQL &= " SET @FinancialStatusID_Invoiced = " & clsSalesOrderFinancialStatusVariables.GetStatusID(eSalesOrdFinancialStatus.IsInvoiced, typConnection)
            strSQL &= " SET @SalesOrderRunType = (SELECT ID FROM Param WHERE Param = 'INVOICE_RUN_TYPE' AND NumField1 = " & eInvoiceRunType.SalesOrder & ") "
            strSQL &= " SET @CancelInvStatusID = (SELECT ID FROM Param WHERE Param = 'INVOICE_STATUS' AND NumField1 = " & eInvoiceStatus.Cancelled & ") "

            strSQL &= " SELECT "
            strSQL &= "   SOL.ProductID "
            strSQL &= " , SUM(SOL.SOHQtyShipped) AS [TotalSalesQty] "
            strSQL &= " , SUM(SOL.LineExtension) AS [TotalSalesPrice] "
            strSQL &= " FROM "
            strSQL &= " [SalesOrder] SO "
            ' These are LEFT JOINs, but the WHERE tests on SOL and FMS_InvoiceHeader columns drop
            ' any order without a matching line or invoice.
            strSQL &= " LEFT JOIN [SalesOrderLine] SOL ON SO.ID = SOL.SalesOrderID "
            strSQL &= " LEFT JOIN [Product] P ON SOL.ProductID = P.ID "
            strSQL &= " LEFT JOIN [Product_ML] P_ML ON (P.ID = P_ML.ProductID AND P_ML.LanguageID = @LangID) "

            ' An invoice is tied to its order through NumField1 = SO.ID and counts only if it is a
            ' sales-order run and not cancelled.
            strSQL &= " LEFT JOIN [FMS_InvoiceHeader] ON ([FMS_InvoiceHeader].NumField1 = SO.ID "
            strSQL &= " AND FMS_InvoiceHeader.Numfield10 = @SalesOrderRunType AND FMS_InvoiceHeader.StatusID <> @CancelInvStatusID) "

            ' Year-to-date needs the calendar row of the invoice's period to reach its YearID.
            If eType = LANTAVIA.Enums.EnumProductSalesToDateType.YTD Then
                strSQL &= " LEFT JOIN [FMS_GL_Calendar] ON [FMS_GL_Calendar].[ID] = FMS_InvoiceHeader.GLPeriodID "
            End If
            strSQL &= " WHERE "
            strSQL &= " PrincipalID = @PrincipalID "

            ' A warehouse ID of 0 or less leaves out the warehouse filter, so every warehouse is
            ' counted.
            If lWarehouseID > 0 Then
                strSQL &= " AND SO.[WarehouseID] = @WarehouseID "
            End If

            strSQL &= " AND SOL.[ProductID] = @ProductID "

            ' With a period of ID 14 in year 3, YTD keeps invoices whose period has YearID 3,
            ' while any other type keeps only invoices with GLPeriodID 14.
            If eType = LANTAVIA.Enums.EnumProductSalesToDateType.YTD Then
                strSQL &= " AND FMS_GL_Calendar.YearID = @GLYearID"
            Else
                strSQL &= " AND FMS_InvoiceHeader.GLPeriodID = @GLPeriodID "
            End If


            strSQL &= " AND SO.[FinancialStatusID] = @FinancialStatusID_Invoiced "

            ' Only one product passes the filter, so the result has at most one row.
            strSQL &= " GROUP BY SOL.ProductID "


        Catch ex As Exception
            ' On failure the returned text becomes a LogCriticalError call carrying the method
            ' name, so the caller runs that instead of the query.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    Public Shared Function GetProductSalesToDate(ByVal lProductID As Long, _
                                                      ByVal lPrincipalID As Long, _
                                                      ByVal lWarehouseID As Long, _
                                                      ByVal typGLPeriod As cls_FMS_GL_Calendar, _
                                                      ByVal eType As LANTAVIA.Enums.EnumProductSalesToDateType, _
                                                      ByVal typConnection As IConnectionVars) As cls_ProductSales

        Dim typProductSales As New cls_ProductSales

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_ProductSalesToDate(lProductID, lPrincipalID, lWarehouseID, typGLPeriod, eType, typConnection)
            ' The batch text is run as built, and no SQL parameters are passed.
            Dim dsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' The connector's check gives three outcomes: rows found, no rows, or a failed query.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataSet)
                Case LANTAVIA.Enums.TrueFalseErrorType.No
                    Dim dtDataTable As DataTable = dsDataSet.Tables(0)
                    ' Val turns the column text into a number, and text that is empty or not
                    ' numeric gives 0.
                    typProductSales.TotalSalesQty = Val(dtDataTable.Rows(0)("TotalSalesQty").ToString)
                    typProductSales.TotalSalesPrice = Val(dtDataTable.Rows(0)("TotalSalesPrice").ToString)
                    dtDataTable = Nothing

                ' No invoiced sales matched, so the object is returned as it was constructed.
                Case LANTAVIA.Enums.TrueFalseErrorType.Yes

                Case LANTAVIA.Enums.TrueFalseErrorType.TrueFalseErrorTypeError
                    ' The connector holds the exception from the failed query, and it is passed on
                    ' to the handler here.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProductSales

    End Function


#End Region
#End Region

End Class
