Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The packages (pallets, cartons) stock is held in ([WMS_Package]) and where they are.
''' </summary>
Public Class clsPackage

    ''' <summary>
    ''' The package with this ID (a blank one when there is none); with bIncludeLines its lines
    ''' too. bIncludeLineDetails is kept for the callers' shape: the lines always carry their
    ''' product code and description.
    ''' </summary>
    Public Shared Function GetWMS_Package(ByVal typConnection As IConnectionVars, ByVal lPackageID As Long, Optional ByVal bIncludeLines As Boolean = False, Optional ByVal bIncludeLineDetails As Boolean = False) As cls_WMS_Package
        Dim typPackage As New cls_WMS_Package
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [WMS_Package].* FROM [WMS_Package] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lPackageID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    Fill_WMS_Package(typPackage, dtsDataset.Tables(0).Rows(0))
                    If bIncludeLines Then typPackage.PackageLines = clsPackageLine.GetPackageLines(typPackage.ID, typConnection)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPackage
    End Function

    ''' <summary>
    ''' The UPDATE that puts the package in the bin of the warehouse.
    ''' </summary>
    Public Shared Function GetSQL_UpdatePackageLocation(ByVal lPackageID As Long, ByVal lBinLocationID As Long, ByVal lWarehouseID As Long, ByVal typConnection As IConnectionVars) As String
        Return " UPDATE [WMS_Package] SET [BinLocationID] = " & lBinLocationID & ", [WarehouseID] = " & lWarehouseID & " WHERE [ID] = " & lPackageID & vbNewLine
    End Function

    ''' <summary>
    ''' Saves the package's header (in the open transaction when bWithinTxn); a new package takes
    ''' its new ID. dteMovementDate is the day the package was moved (not stored on the package);
    ''' the two last arguments are not read. False on a failure.
    ''' </summary>
    Public Shared Function UpdateWMS_Package(ByVal typPackage As cls_WMS_Package, ByVal bWithinTxn As Boolean, ByVal typConnection As IConnectionVars,
                                             Optional ByVal dteMovementDate As Date = Nothing, Optional ByVal objReserved1 As Object = Nothing, Optional ByVal objReserved2 As Object = Nothing) As Boolean
        Try
            Dim lID As Long = clsCustomerOrderLine.SaveColumns(Columns_WMS_Package(typPackage), "WMS_Package", typPackage.ID, Nothing, typConnection, bWithinTxn)
            If lID < 0 Then Return False
            typPackage.ID = lID
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Saves each package of a document (lDocumentID of type eDocType: the one its lines came from)
    ''' with its lines ([WMS_PackageLine], written afresh); new packages take their new IDs. In the open
    ''' transaction when bWithinTxn, else in one of its own. False on the first failure.
    ''' </summary>
    Public Shared Function SavePackages(ByVal lstPackages As List(Of cls_WMS_Package), ByVal lDocumentID As Long, ByVal eDocType As ePackageDocType,
                                        ByVal typConnection As IConnectionVars, ByVal dteMovementDate As Date, ByVal bWithinTxn As Boolean) As Boolean
        Dim bOK As Boolean = True
        Try
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()
            For Each typPackage As cls_WMS_Package In lstPackages
                bOK = UpdateWMS_Package(typPackage, True, typConnection, dteMovementDate)
                If Not bOK Then Exit For
                If typPackage.PackageLines Is Nothing Then Continue For
                ' The package's lines are written afresh: the lines have no IDs of their own.
                bOK = typConnection.dbcConnector.ExecTransaction("DELETE FROM [WMS_PackageLine] WHERE [PackageID] = @PackageID", New Hashtable From {{"@PackageID", typPackage.ID}})
                If Not bOK Then Exit For
                For Each typLine As cls_WMS_PackageLine In typPackage.PackageLines
                    typLine.PackageID = typPackage.ID
                    Dim htParameters As New Hashtable From {
                        {"@PackageID", typLine.PackageID}, {"@ProductID", typLine.ProductID}, {"@SerialBatch", If(typLine.SerialBatch, "")},
                        {"@Quantity", typLine.Quantity}, {"@GradeID", typLine.GradeID}, {"@ChildPackageID", typLine.ChildPackageID},
                        {"@UseByDate", If(typLine.UseByDate = Date.MinValue, CObj(DBNull.Value), typLine.UseByDate)},
                        {"@MfgDate", If(typLine.MfgDate = Date.MinValue, CObj(DBNull.Value), typLine.MfgDate)}}
                    bOK = typConnection.dbcConnector.ExecTransaction("INSERT INTO [WMS_PackageLine] ([PackageID], [ProductID], [SerialBatch], [Quantity], [GradeID], [ChildPackageID], [UseByDate], [MfgDate]) " &
                                                                     " VALUES (@PackageID, @ProductID, @SerialBatch, @Quantity, @GradeID, @ChildPackageID, @UseByDate, @MfgDate)", htParameters)
                    If Not bOK Then Exit For
                    typLine.OrigQuantity = typLine.Quantity
                Next
                If Not bOK Then Exit For
            Next
            If Not bWithinTxn Then
                If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
                If Not bOK Then typConnection.dbcConnector.RollbackTransaction()
            End If
        Catch ex As Exception
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bOK = False
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Fills the cls_WMS_Package from the row, column by column: each column the row holds and that is not
    ''' empty fills the member of its name, or the member of its name with a leading underscore
    ''' (a looked-up column); the other members keep their values.
    ''' </summary>
    Private Shared Sub Fill_WMS_Package(ByVal typPackage As cls_WMS_Package, ByVal row As DataRow)
        With typPackage
            If clsCustomerOrderLine.HasValue(row, "ID") Then .ID = CLng(row("ID"))
            If clsCustomerOrderLine.HasValue(row, "BinLocationID") Then .BinLocationID = CLng(row("BinLocationID"))
            If clsCustomerOrderLine.HasValue(row, "PackageNumberID") Then .PackageNumberID = CLng(row("PackageNumberID"))
            If clsCustomerOrderLine.HasValue(row, "PalletNo") Then .PalletNo = row("PalletNo").ToString
            If clsCustomerOrderLine.HasValue(row, "IncludeSlipSheet") Then .IncludeSlipSheet = CType(CInt(Val(row("IncludeSlipSheet").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "Barcode") Then .Barcode = row("Barcode").ToString
            If clsCustomerOrderLine.HasValue(row, "PackageTypeID") Then .PackageTypeID = CLng(row("PackageTypeID"))
            If clsCustomerOrderLine.HasValue(row, "DateEntered") Then .DateEntered = CDate(row("DateEntered"))
            If clsCustomerOrderLine.HasValue(row, "EnteredByID") Then .EnteredByID = CLng(row("EnteredByID"))
            If clsCustomerOrderLine.HasValue(row, "InStocktake") Then .InStocktake = CType(CInt(Val(row("InStocktake").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "IsDespatched") Then .IsDespatched = CType(CInt(Val(row("IsDespatched").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "IsReserved") Then .IsReserved = CType(CInt(Val(row("IsReserved").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "PalletTypeID") Then .PalletTypeID = CLng(row("PalletTypeID"))
            If clsCustomerOrderLine.HasValue(row, "PrincipalID") Then .PrincipalID = CLng(row("PrincipalID"))
            If clsCustomerOrderLine.HasValue(row, "ProductID") Then .ProductID = CLng(row("ProductID"))
            If clsCustomerOrderLine.HasValue(row, "WarehouseID") Then .WarehouseID = CLng(row("WarehouseID"))
        End With
    End Sub

    ''' <summary>
    ''' The columns the cls_WMS_Package is saved to, column by column: each stored member (not ID, not the
    ''' looked-up ones with a leading underscore) under its own name.
    ''' </summary>
    Private Shared Function Columns_WMS_Package(ByVal typPackage As cls_WMS_Package) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"BinLocationID", typPackage.BinLocationID},
            {"PackageNumberID", typPackage.PackageNumberID},
            {"PalletNo", typPackage.PalletNo},
            {"IncludeSlipSheet", CInt(typPackage.IncludeSlipSheet)},
            {"Barcode", typPackage.Barcode},
            {"PackageTypeID", typPackage.PackageTypeID},
            {"DateEntered", typPackage.DateEntered},
            {"EnteredByID", typPackage.EnteredByID},
            {"InStocktake", CInt(typPackage.InStocktake)},
            {"IsDespatched", CInt(typPackage.IsDespatched)},
            {"IsReserved", CInt(typPackage.IsReserved)},
            {"PalletTypeID", typPackage.PalletTypeID},
            {"PrincipalID", typPackage.PrincipalID},
            {"ProductID", typPackage.ProductID},
            {"WarehouseID", typPackage.WarehouseID}}
    End Function

End Class
