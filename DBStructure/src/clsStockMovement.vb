' Loads, saves and posts stock movements, whose header columns are all driven by one shared column
' list. GetStockMovement reads the header through GetSQL_StockMovement and Populate_StockMovement,
' then the lines and the packages. InsertStockMovement and UpdateStockMovement write the header
' from GetParameters, then optionally the lines and packages (SaveDetails) and the stock postings
' (PostStock), in that order, inside one transaction they open themselves unless the caller's is
' already open. PostStock turns each batch line into a pair of stock transactions, out of the
' source bin and into the destination, and applies them to the stock levels.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Stock movements ([StockMovement]): stock moved between bins and warehouses (replenishments,
''' transfers), with their lines (clsStockMovementLine) and packages (clsStockMovementPackage).
''' Posting a movement writes its stock transactions (StockTransType.SMT) and moves the stock levels.
''' </summary>
Public Class clsStockMovement

    Private Shared ReadOnly _sColumns As String() = {"StockMovementNo", "StockMovementDate", "PrincipalID", "FromWarehouseID", "ToWarehouseID", "CreatedDateTime", "UserID",
        "StatusID", "Reference", "Notes", "LastUpdated", "FromWhsAreaID", "FromWorkCentreID", "ToWhsAreaID", "ToWorkCentreID", "AssignedToID", "ReplenishMethodID",
        "ProdReportGroupID", "StockMovementType", "KitProductID", "KitBinLocationID", "KitQuantity", "ConvertProduct", "MfgDate", "SellPrice", "ActualMovementDate",
        "PriorityOption", "IsReplenishmentFlag", "AllowMoveFromPackagesFlag"}

    ''' <summary>The SELECT of [StockMovement] rows; sCondition (its own WHERE / ORDER BY) is appended as it stands.</summary>
    Public Shared Function GetSQL_StockMovement(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        ' For example sCondition " WHERE [ID] = @ID" yields " SELECT [ID], [StockMovementNo], ...,
        ' [AllowMoveFromPackagesFlag] FROM [StockMovement]  WHERE [ID] = @ID"; the condition's
        ' parameters come from the caller's Hashtable.
        Return " SELECT [ID], [" & String.Join("], [", _sColumns) & "] FROM [StockMovement] " & sCondition
    End Function


    ''' <summary>
    ''' Date.MinValue is the unset value of a Date member, so it is written as NULL rather than as
    ''' that date; any other date is passed through.
    ''' </summary>
    Private Shared Function DateOrNull(ByVal dteValue As Date) As Object
        If dteValue = Date.MinValue Then Return DBNull.Value
        Return dteValue
    End Function

    ''' <summary>The movement of a row of GetSQL_StockMovement, header only.</summary>
    Public Shared Function Populate_StockMovement(ByVal rowMovement As DataRow, ByVal typConnection As IConnectionVars) As cls_StockMovement
        Dim typStockMovement As New cls_StockMovement
        ' A failed conversion is reported and the movement is returned with only the members set
        ' before the failing column; there is no separate failure result.
        Try
            With rowMovement
                typStockMovement.ID = CLng(.Item("ID"))
                typStockMovement.StockMovementNo = .Item("StockMovementNo").ToString
                typStockMovement.StockMovementDate = clsCommonFunctions.ColumnDate(.Item("StockMovementDate"))
                typStockMovement.PrincipalID = CLng(.Item("PrincipalID"))
                typStockMovement.FromWarehouseID = CLng(.Item("FromWarehouseID"))
                typStockMovement.ToWarehouseID = CLng(.Item("ToWarehouseID"))
                typStockMovement.CreatedDateTime = clsCommonFunctions.ColumnDate(.Item("CreatedDateTime"))
                typStockMovement.UserID = CLng(.Item("UserID"))
                typStockMovement.StatusID = CLng(.Item("StatusID"))
                typStockMovement.Reference = .Item("Reference").ToString
                typStockMovement.Notes = .Item("Notes").ToString
                typStockMovement.LastUpdated = clsCommonFunctions.ColumnDate(.Item("LastUpdated"))
                typStockMovement.FromWhsAreaID = CLng(.Item("FromWhsAreaID"))
                typStockMovement.FromWorkCentreID = CLng(.Item("FromWorkCentreID"))
                typStockMovement.ToWhsAreaID = CLng(.Item("ToWhsAreaID"))
                typStockMovement.ToWorkCentreID = CLng(.Item("ToWorkCentreID"))
                typStockMovement.AssignedToID = CLng(.Item("AssignedToID"))
                typStockMovement.ReplenishMethodID = CLng(.Item("ReplenishMethodID"))
                typStockMovement.ProdReportGroupID = CLng(.Item("ProdReportGroupID"))
                typStockMovement.StockMovementType = CInt(.Item("StockMovementType"))
                typStockMovement.KitProductID = CLng(.Item("KitProductID"))
                typStockMovement.KitBinLocationID = CLng(.Item("KitBinLocationID"))
                typStockMovement.KitQuantity = CDec(.Item("KitQuantity"))
                ' ConvertProduct and AllowMoveFromPackagesFlag are cast to YesNoType from the
                ' stored integer, and GetParameters casts them back with CInt.
                typStockMovement.ConvertProduct = CType(.Item("ConvertProduct"), YesNoType)
                typStockMovement.MfgDate = clsCommonFunctions.ColumnDate(.Item("MfgDate"))
                typStockMovement.SellPrice = CDec(.Item("SellPrice"))
                typStockMovement.ActualMovementDate = clsCommonFunctions.ColumnDate(.Item("ActualMovementDate"))
                typStockMovement.PriorityOption = CInt(.Item("PriorityOption"))
                typStockMovement.IsReplenishmentFlag = CInt(.Item("IsReplenishmentFlag"))
                typStockMovement.AllowMoveFromPackagesFlag = CType(.Item("AllowMoveFromPackagesFlag"), YesNoType)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStockMovement
    End Function

    ''' <summary>
    ''' The movement with this ID, with its lines (and their batch lines) and packages; a blank
    ''' movement (ID 0) when there is none.
    ''' </summary>
    Public Shared Function GetStockMovement(ByVal lStockMovementID As Long, ByVal typConnection As IConnectionVars) As cls_StockMovement
        ' Starts as a blank movement, which is what is returned when no row matches or the read
        ' fails.
        Dim typStockMovement As New cls_StockMovement
        Try
            Dim dtsMovement As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_StockMovement(typConnection, " WHERE [ID] = @ID"), "Table", New Hashtable From {{"@ID", lStockMovementID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsMovement)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    typStockMovement = Populate_StockMovement(dtsMovement.Tables(0).Rows(0), typConnection)
                    ' Lines come from clsStockMovementLine; the package read below runs only once
                    ' a header row was found.
                    typStockMovement.StockMovementLines = clsStockMovementLine.GetStockMovementLineList(typStockMovement.ID, typConnection).ToArray
                    Dim dtsPackages As DataSet = typConnection.dbcConnector.GetDataSet(clsStockMovementPackage.GetSQL_StockMovementPackage(typConnection, " WHERE [StockMovementID] = @StockMovementID"), "Table", New Hashtable From {{"@StockMovementID", typStockMovement.ID}})
                    ' The package list is created even when there are no packages, so a loaded
                    ' movement has a non-Nothing, possibly empty, StockMovementPackages; an Error
                    ' from the package read also leaves it empty without a report.
                    typStockMovement.StockMovementPackages = New List(Of cls_StockMovementPackage)
                    If typConnection.dbcConnector.DatasetIsEmpty(dtsPackages) = TrueFalseErrorType.False Then
                        Dim dtvPackages As New DataView(dtsPackages.Tables(0))
                        ' Populate_StockMovementPackage takes the view and a row index, so rows
                        ' are walked by position from 0 to Count - 1.
                        For iRow As Integer = 0 To dtvPackages.Count - 1
                            typStockMovement.StockMovementPackages.Add(clsStockMovementPackage.Populate_StockMovementPackage(dtvPackages, typConnection, iRow))
                        Next
                    End If
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStockMovement
    End Function

    ''' <summary>
    ''' Each key is "@" plus a name from _sColumns; strings that are Nothing become "", unset dates
    ''' NULL, and the two YesNoType members go in as integers. ID is not included:
    ''' UpdateStockMovement adds it.
    ''' </summary>
    Private Shared Function GetParameters(ByVal typStockMovement As cls_StockMovement) As Hashtable
        With typStockMovement
            Return New Hashtable From {
                {"@StockMovementNo", If(.StockMovementNo, "")}, {"@StockMovementDate", DateOrNull(.StockMovementDate)}, {"@PrincipalID", .PrincipalID},
                {"@FromWarehouseID", .FromWarehouseID}, {"@ToWarehouseID", .ToWarehouseID}, {"@CreatedDateTime", DateOrNull(.CreatedDateTime)}, {"@UserID", .UserID},
                {"@StatusID", .StatusID}, {"@Reference", If(.Reference, "")}, {"@Notes", If(.Notes, "")}, {"@LastUpdated", DateOrNull(.LastUpdated)},
                {"@FromWhsAreaID", .FromWhsAreaID}, {"@FromWorkCentreID", .FromWorkCentreID}, {"@ToWhsAreaID", .ToWhsAreaID}, {"@ToWorkCentreID", .ToWorkCentreID},
                {"@AssignedToID", .AssignedToID}, {"@ReplenishMethodID", .ReplenishMethodID}, {"@ProdReportGroupID", .ProdReportGroupID},
                {"@StockMovementType", .StockMovementType}, {"@KitProductID", .KitProductID}, {"@KitBinLocationID", .KitBinLocationID}, {"@KitQuantity", .KitQuantity},
                {"@ConvertProduct", CInt(.ConvertProduct)}, {"@MfgDate", DateOrNull(.MfgDate)}, {"@SellPrice", .SellPrice}, {"@ActualMovementDate", DateOrNull(.ActualMovementDate)},
                {"@PriorityOption", .PriorityOption}, {"@IsReplenishmentFlag", .IsReplenishmentFlag}, {"@AllowMoveFromPackagesFlag", CInt(.AllowMoveFromPackagesFlag)}}
        End With
    End Function

    ''' <summary>
    ''' Inserts a new movement (taking its ID and, unless bKeepNumber, the next STOCK_MOVEMENT
    ''' number), with its lines when bSaveLines, and posts its stock when bPostStock. Its own
    ''' transaction unless bWithinTxn or one is already open. False on any failure.
    ''' </summary>
    Public Shared Function InsertStockMovement(ByVal typStockMovement As cls_StockMovement, ByVal bSaveLines As Boolean, ByVal bPostStock As Boolean, ByVal typConnection As IConnectionVars,
                                               Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bFromServer As Boolean = False, Optional ByVal bKeepNumber As Boolean = False) As Boolean
        ' A transaction is opened, and later committed or rolled back, here only when the caller
        ' neither passed bWithinTxn nor has one open on the connector; otherwise the caller owns
        ' both.
        Dim bOwnTxn As Boolean = Not bWithinTxn AndAlso Not typConnection.dbcConnector.IsInTransaction
        Dim bOK As Boolean = False
        Try
            If bOwnTxn Then typConnection.dbcConnector.BeginTransaction()
            With typStockMovement
                ' The number is kept only when bKeepNumber is set and a number is present:
                ' bKeepNumber with "" still generates one, and without bKeepNumber any existing
                ' number is replaced.
                If Not bKeepNumber OrElse String.IsNullOrEmpty(.StockMovementNo) Then .StockMovementNo = clsCommonFunctions.GenerateNumber_InAdvance(clsAutoNumber.StockMovement, typConnection)
                ' Unset creation and movement times default to now; LastUpdated is always
                ' overwritten, and a zero UserID takes the handler's current user.
                If .CreatedDateTime = Date.MinValue Then .CreatedDateTime = Now
                If .ActualMovementDate = Date.MinValue Then .ActualMovementDate = Now
                .LastUpdated = Now
                If .UserID = 0 Then .UserID = typConnection.chlHandler.UserID
            End With
            bOK = typConnection.dbcConnector.ExecTransaction(" INSERT INTO [StockMovement] ([" & String.Join("], [", _sColumns) & "]) VALUES (@" & String.Join(", @", _sColumns) & ") ",
                                                             GetParameters(typStockMovement))
            ' The new ID is stored before SaveDetails and PostStock run, so the transactions
            ' PostStock builds carry it as their ReferenceID.
            If bOK Then typStockMovement.ID = typConnection.dbcConnector.Identity
            If bOK AndAlso bSaveLines Then bOK = SaveDetails(typStockMovement, typConnection)
            If bOK AndAlso bPostStock Then bOK = PostStock(typStockMovement, typConnection, bFromServer)
            ' A failed commit turns bOK False and falls through to the rollback; under the
            ' caller's transaction nothing is committed or rolled back here, whatever bOK is.
            If bOwnTxn Then
                If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
                If Not bOK Then typConnection.dbcConnector.RollbackTransaction()
            End If
        Catch ex As Exception
            ' On an exception only a transaction opened here is rolled back; under the caller's
            ' transaction the partial writes stay for the caller to deal with.
            If bOwnTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bOK = False
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Saves the movement's header, with its lines and packages when bSaveLines, and posts its
    ''' stock when bPostStock (a pick completed). Its own transaction unless bWithinTxn or one is
    ''' already open. False on any failure.
    ''' </summary>
    Public Shared Function UpdateStockMovement(ByVal typStockMovement As cls_StockMovement, ByVal bSaveLines As Boolean, ByVal bPostStock As Boolean, ByVal typConnection As IConnectionVars,
                                               Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bFromServer As Boolean = False) As Boolean
        ' An ID of zero or less is treated as unsaved and inserted instead; bKeepNumber is not
        ' passed, so such a movement always gets a freshly generated number.
        If typStockMovement.ID <= 0 Then Return InsertStockMovement(typStockMovement, bSaveLines, bPostStock, typConnection, bWithinTxn, bFromServer)
        Dim bOwnTxn As Boolean = Not bWithinTxn AndAlso Not typConnection.dbcConnector.IsInTransaction
        Dim bOK As Boolean = False
        Try
            If bOwnTxn Then typConnection.dbcConnector.BeginTransaction()
            typStockMovement.LastUpdated = Now
            ' The UPDATE sets every column in _sColumns, so each header member, including
            ' CreatedDateTime and UserID, is written back as it stands in the object.
            Dim htParameters As Hashtable = GetParameters(typStockMovement)
            htParameters("@ID") = typStockMovement.ID
            bOK = typConnection.dbcConnector.ExecTransaction(" UPDATE [StockMovement] SET " & String.Join(", ", _sColumns.Select(Function(sColumn) "[" & sColumn & "] = @" & sColumn)) &
                                                             " WHERE [ID] = @ID ", htParameters)
            If bOK AndAlso bSaveLines Then bOK = SaveDetails(typStockMovement, typConnection)
            If bOK AndAlso bPostStock Then bOK = PostStock(typStockMovement, typConnection, bFromServer)
            If bOwnTxn Then
                If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
                If Not bOK Then typConnection.dbcConnector.RollbackTransaction()
            End If
        Catch ex As Exception
            If bOwnTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bOK = False
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Lines are saved before packages; a Nothing package list skips the package save, while an
    ''' empty list is still passed on.
    ''' </summary>
    Private Shared Function SaveDetails(ByVal typStockMovement As cls_StockMovement, ByVal typConnection As IConnectionVars) As Boolean
        If Not clsStockMovementLine.SaveStockMovementLines(typStockMovement, typConnection) Then Return False
        If typStockMovement.StockMovementPackages Is Nothing Then Return True
        Return clsStockMovementPackage.SaveStockMovementPackages(typStockMovement, typConnection)
    End Function

    ''' <summary>
    ''' Moves the stock of each batch line, in the open transaction: out of its source batch bin
    ''' (FromProdWHBatchBinID) and into ToBinLocationID of the destination warehouse, taking the new
    ''' grade and product when set; then the packages to their destination bins.
    ''' </summary>
    Private Shared Function PostStock(ByVal typStockMovement As cls_StockMovement, ByVal typConnection As IConnectionVars, ByVal bFromServer As Boolean) As Boolean
        ' All transactions are collected first and written only after every batch line has been
        ' checked, so a missing source bin returns False before this call inserts any transaction
        ' of the movement.
        Dim lstTransactions As New List(Of cls_WMS_StockTransaction)
        If typStockMovement.StockMovementLines IsNot Nothing Then
            For Each typLine As cls_StockMovementLine In typStockMovement.StockMovementLines
                If typLine.BatchDetailLines Is Nothing Then Continue For
                For Each typDetail As cls_StockMovementBatchDetail In typLine.BatchDetailLines
                    ' A batch line with SOHQuantity 0 produces no transactions, even when its
                    ' TransferQty is non-zero.
                    If typDetail.SOHQuantity = 0 Then Continue For
                    Dim typFromBin As cls_WMS_ProdWHBatchBin = clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(typDetail.FromProdWHBatchBinID, typConnection)
                    ' Both Nothing and a blank bin (ID 0) count as missing.
                    If typFromBin Is Nothing OrElse typFromBin.ID = 0 Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "Stock movement " & typStockMovement.StockMovementNo & ": the stock it moves (" & typDetail.FromProdWHBatchBinID & ") no longer exists.", MsgBoxStyle.Critical)
                        Return False
                    End If
                    ' The outgoing transaction takes product, warehouse, bin, batch, grade and
                    ' dates from the stored source bin rather than from the line, with both
                    ' quantities negated: SOHQuantity 10 and TransferQty 2 give Qty -10 and
                    ' TransactionQty -2.
                    Dim typOut As New cls_WMS_StockTransaction With {
                        .PrincipalID = typStockMovement.PrincipalID, .TransactionDate = Now, .DocumentDate = typStockMovement.StockMovementDate, .TransactionType = StockTransType.SMT,
                        .ReferenceID = typStockMovement.ID, .ReferenceDetailLineID = typLine.ID, .UserID = typConnection.chlHandler.UserID, .UOMID = typLine.UOMID,
                        .ProductID = typFromBin.ProductID, .WarehouseID = typFromBin.WarehouseID, .BinLocationID = typFromBin.BinLocationID, .Serial_Batch = typFromBin.Serial_Batch,
                        .GradeID = typFromBin.GradeID, .MfgDate = typFromBin.MfgDate, .UseByDate = typFromBin.UseByDate, .PackageID = typDetail.PackageID,
                        .Reference = typStockMovement.StockMovementNo, .Qty = -CDec(typDetail.SOHQuantity), .TransactionQty = -typDetail.TransferQty}
                    lstTransactions.Add(typOut)
                    ' The incoming transaction is built from typOut's Clone and negated back, so
                    ' the example above gives Qty 10 and TransactionQty 2, then pointed at the
                    ' movement's ToWarehouseID and the detail's ToBinLocationID.
                    Dim typIn As cls_WMS_StockTransaction = CType(typOut.Clone, cls_WMS_StockTransaction)
                    typIn.Qty = -typOut.Qty
                    typIn.TransactionQty = -typOut.TransactionQty
                    typIn.WarehouseID = typStockMovement.ToWarehouseID
                    typIn.BinLocationID = typDetail.ToBinLocationID
                    ' A NewGradeID or ToProductID of zero or less keeps the source bin's grade or
                    ' product; a positive one changes the grade or product of the stock arriving
                    ' in the destination bin.
                    If typDetail.NewGradeID > 0 Then typIn.GradeID = typDetail.NewGradeID
                    If typDetail.ToProductID > 0 Then typIn.ProductID = typDetail.ToProductID
                    lstTransactions.Add(typIn)
                Next
            Next
        End If
        ' The transactions are inserted before the stock levels are updated from the same list,
        ' with the out and in transactions of each pair adjacent in it.
        If lstTransactions.Count > 0 Then
            If Not clsStockTransaction.InsertStockTransactions(lstTransactions, typConnection) Then Return False
            If Not clsProductWarehouseBatchBin.UpdateStockLevels(lstTransactions, typConnection, False, False, bFromServer) Then Return False
        End If
        ' Packages are updated after the stock, even when no batch line produced a transaction; a
        ' Nothing package list ends with True.
        If typStockMovement.StockMovementPackages IsNot Nothing Then Return clsStockMovementPackage.UpdatePackages(typStockMovement, typConnection)
        Return True
    End Function

End Class
