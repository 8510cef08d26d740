' Reads one bulk pick slip row into a cls_SalesOrderBulkSlip, optionally with the delivery runs
' linked to it, and counts a print of a slip. GetSalesOrderBulkSlip returns an object on every
' path: a blank slip with an empty DeliveryRuns list when the row is missing or the query fails,
' and errors go to the connection's handler instead of being thrown. IncrementPrintVersion works
' on its own, as a single UPDATE keyed by the slip ID.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Bulk pick slips of sales orders ([SalesOrderBulkSlip]) with the delivery runs each covers
''' ([SalesOrderBulkSlipDelivRun]).
''' </summary>
Public Class clsSalesOrderBulkSlip

    ''' <summary>
    ''' The slip with this ID (a blank slip when there is none); unless bHeaderOnly, its delivery
    ''' runs too, with their codes joined in _DeliveryRunCodes.
    ''' </summary>
    Public Shared Function GetSalesOrderBulkSlip(ByVal lBulkSlipID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_SalesOrderBulkSlip
        ' DeliveryRuns starts as an empty list so callers can loop over it when the slip is not
        ' found, bHeaderOnly is set or the slip has no runs.
        Dim typSlip As New cls_SalesOrderBulkSlip With {.DeliveryRuns = New List(Of cls_SalesOrderBulkSlipDelivRun)}
        Try
            Dim dtsSlip As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [SalesOrderBulkSlip] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lBulkSlipID}})
            ' DatasetIsEmpty has three outcomes: Error reports the connector's stored exception,
            ' True (no row) returns the blank slip quietly, and only False goes on to read row 0.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSlip)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return typSlip
                Case TrueFalseErrorType.True
                    Return typSlip
            End Select
            With dtsSlip.Tables(0).Rows(0)
                typSlip.ID = CLng(.Item("ID"))
                ' Only DateCreated and DateWanted are checked for DBNull; a NULL in any other
                ' column makes its conversion throw, and the catch below returns the slip with
                ' just the fields set before it.
                If Not IsDBNull(.Item("DateCreated")) Then typSlip.DateCreated = CDate(.Item("DateCreated"))
                typSlip.CreatedByID = CLng(.Item("CreatedByID"))
                typSlip.CustomerID = CLng(.Item("CustomerID"))
                If Not IsDBNull(.Item("DateWanted")) Then typSlip.DateWanted = CDate(.Item("DateWanted"))
                typSlip.WarehouseID = CLng(.Item("WarehouseID"))
                typSlip.ManifestID = CLng(.Item("ManifestID"))
                typSlip.PrintNumber = CInt(.Item("PrintNumber"))
                typSlip.PrintNeededFlag = CType(.Item("PrintNeededFlag"), YesNoType)
                typSlip.ManifestCounter = CInt(.Item("ManifestCounter"))
                typSlip.ShortPickFlag = CType(.Item("ShortPickFlag"), YesNoType)
                typSlip.LastUserID = CLng(.Item("LastUserID"))
                typSlip.WarehouseAreaID = CLng(.Item("WarehouseAreaID"))
                typSlip.ProductID = CLng(.Item("ProductID"))
                typSlip.CarrierID = CLng(.Item("CarrierID"))
                typSlip.LinesTypeID = CLng(.Item("LinesTypeID"))
                typSlip.AssignedToID = CLng(.Item("AssignedToID"))
                typSlip.StatusID = CLng(.Item("StatusID"))
                typSlip.SlipNumber = .Item("SlipNumber").ToString
            End With
            If Not bHeaderOnly Then
                ' The LEFT JOIN keeps a run whose DeliveryRun row is gone, and ordering by code
                ' makes _DeliveryRunCodes come out sorted.
                Dim dtsRuns As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [SalesOrderBulkSlipDelivRun].[ID], [SalesOrderBulkSlipDelivRun].[DeliveryRunID], [DeliveryRun].[Code] " &
                                                                               " FROM [SalesOrderBulkSlipDelivRun] LEFT JOIN [DeliveryRun] ON [DeliveryRun].[ID] = [SalesOrderBulkSlipDelivRun].[DeliveryRunID] " &
                                                                               " WHERE [SalesOrderBulkSlipDelivRun].[SalesOrderBulkSlipID] = @SlipID ORDER BY [DeliveryRun].[Code] ", "Table", New Hashtable From {{"@SlipID", typSlip.ID}})
                ' Only False adds runs; an error on this second query is not reported, so the slip
                ' comes back with its header but an empty run list.
                If typConnection.dbcConnector.DatasetIsEmpty(dtsRuns) = TrueFalseErrorType.False Then
                    Dim lstCodes As New List(Of String)
                    For Each rowRun As DataRow In dtsRuns.Tables(0).Rows
                        typSlip.DeliveryRuns.Add(New cls_SalesOrderBulkSlipDelivRun With {
                            .ID = CLng(rowRun("ID")), .SalesOrderBulkSlipID = typSlip.ID, .DeliveryRunID = CLng(rowRun("DeliveryRunID"))})
                        lstCodes.Add(rowRun("Code").ToString)
                    Next
                    ' For example, runs with codes A1 and B2 give "A1, B2".
                    typSlip._DeliveryRunCodes = String.Join(", ", lstCodes)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSlip
    End Function

    ''' <summary>Counts one more print of the slip (PrintNumber) and clears its PrintNeededFlag.</summary>
    Public Shared Function IncrementPrintVersion(ByVal lBulkSlipID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' The count goes up from the stored value inside the UPDATE, not from a value read
            ' earlier, so two prints in a row give two increments.
            Return typConnection.dbcConnector.ExecSQL("UPDATE [SalesOrderBulkSlip] SET [PrintNumber] = [PrintNumber] + 1, [PrintNeededFlag] = @No WHERE [ID] = @ID",
                                                      New Hashtable From {{"@No", CInt(YesNoType.No)}, {"@ID", lBulkSlipID}})
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, since the Try returns ExecSQL's own result.
        Return False
    End Function

End Class
