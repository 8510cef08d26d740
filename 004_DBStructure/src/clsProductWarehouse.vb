Imports System.Reflection
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' A product's stock record per warehouse and principal ([WMS_ProdWH]; PrincipalID -1 is the
''' warehouse's own stock): its stock figures, reorder settings and default bin.
''' </summary>
Public Class clsProductWarehouse

    ''' <summary>
    ''' The SELECT of the records; with bIncludeDescriptions the product, warehouse and principal
    ''' codes and descriptions come too. sCondition (its own WHERE) may name [WMS_ProdWH]'s columns.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ProdWH(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal bIncludeDescriptions As Boolean = False) As String
        Dim sSQL As String = " SELECT * FROM ( SELECT [WMS_ProdWH].* "
        If bIncludeDescriptions Then
            sSQL &= ", [Product].[Code] AS [ProductCode], [Product].[LongDescription] AS [ProductDescription], [Product].[CustomerID] AS [ProductCustomerID] "
            sSQL &= ", [WMS_Warehouse].[Code] AS [WarehouseCode], [WMS_Warehouse].[Description] AS [WarehouseDescription] "
            sSQL &= ", [Debtor].[Code] AS [PrincipalCode], [Debtor].[Name] AS [PrincipalDescription] "
        End If
        sSQL &= " FROM [WMS_ProdWH] "
        If bIncludeDescriptions Then
            sSQL &= " LEFT JOIN [Product] ON [Product].[ID] = [WMS_ProdWH].[ProductID] "
            sSQL &= " LEFT JOIN [WMS_Warehouse] ON [WMS_Warehouse].[ID] = [WMS_ProdWH].[WarehouseID] "
            sSQL &= " LEFT JOIN [WMS_Principal] ON [WMS_Principal].[ID] = [WMS_ProdWH].[PrincipalID] "
            sSQL &= " LEFT JOIN [Debtor] ON [Debtor].[ID] = [WMS_Principal].[CustomerID] "
        End If
        sSQL &= " ) AS [WMS_ProdWH] " & sCondition
        Return sSQL
    End Function

    ''' <summary>The first record sWhere selects; a blank one (ID 0) when none does.</summary>
    Public Shared Function GetWMS_ProdWH(ByVal typConnection As IConnectionVars, ByVal sWhere As String, Optional ByVal bIncludeDescriptions As Boolean = False) As cls_WMS_ProdWH
        Dim typProdWH As New cls_WMS_ProdWH
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_WMS_ProdWH(typConnection, sWhere, bIncludeDescriptions))
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    clsCustomerOrderLine.FillFromRow(typProdWH, dtsDataset.Tables(0).Rows(0))
                    typProdWH._OrigBinLocationID = typProdWH.BinLocationID
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProdWH
    End Function

    ''' <summary>The record with this ID.</summary>
    Public Shared Function GetWMS_ProdWH(ByVal typConnection As IConnectionVars, ByVal lProdWHID As Long, Optional ByVal bIncludeDescriptions As Boolean = False) As cls_WMS_ProdWH
        Return GetWMS_ProdWH(typConnection, " WHERE [ID] = " & lProdWHID, bIncludeDescriptions)
    End Function

    ''' <summary>The record of the product in the warehouse for the principal.</summary>
    Public Shared Function GetWMS_ProdWH(ByVal lWarehouseID As Long, ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal typConnection As IConnectionVars) As cls_WMS_ProdWH
        Return GetWMS_ProdWH(typConnection, " WHERE [WarehouseID] = " & lWarehouseID & " AND [PrincipalID] = " & lPrincipalID & " AND [ProductID] = " & lProductID, False)
    End Function

    ''' <summary>The ID of the product's record in the warehouse for the principal (0 when none).</summary>
    Public Shared Function GetWMS_ProdWHID(ByVal lWarehouseID As Long, ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal typConnection As IConnectionVars) As Long
        Return GetWMS_ProdWH(lWarehouseID, lPrincipalID, lProductID, typConnection).ID
    End Function

    ''' <summary>
    ''' The ID of the product's record in the warehouse for the principal, or for any principal
    ''' when lPrincipalID is 0 (0 when none).
    ''' </summary>
    Public Shared Function GetProdWHID(ByVal typConnection As IConnectionVars, ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal lPrincipalID As Long) As Long
        Dim sWhere As String = " WHERE [WarehouseID] = " & lWarehouseID & " AND [ProductID] = " & lProductID
        If lPrincipalID <> 0 Then sWhere &= " AND [PrincipalID] = " & lPrincipalID
        Return GetWMS_ProdWH(typConnection, sWhere & " ORDER BY [ID] ", False).ID
    End Function

    ''' <summary>Whether the warehouse holds a record of the product (active ones only unless bIncludeInactive).</summary>
    Public Shared Function IsValidProductInProdWH(ByVal lProductID As Long, ByVal lWarehouseID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bIncludeInactive As Boolean = False) As Boolean
        Dim sWhere As String = " WHERE [WarehouseID] = " & lWarehouseID & " AND [ProductID] = " & lProductID
        If Not bIncludeInactive Then sWhere &= " AND [Active] = " & CInt(YesNoType.Yes)
        Return GetWMS_ProdWH(typConnection, sWhere, False).ID > 0
    End Function

    ''' <summary>The product's stock in the warehouse that carries a grade (the bins' SOHQty of GradeID above 0).</summary>
    Public Shared Function getGradedQty(ByVal lWarehouseID As Long, ByVal lProductID As Long, ByVal typConnection As IConnectionVars) As Decimal
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet("SELECT SUM(SOHQty) AS GradedQty FROM WMS_ProdWHBatchBin WHERE WarehouseID = " & lWarehouseID &
                                                                              " AND ProductID = " & lProductID & " AND GradeID > 0")
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType._False Then Return CDec(Val(dtsDataset.Tables(0).Rows(0).Item("GradedQty").ToString))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Inserts the record (bInsert) or updates it by ID, inside the caller's open transaction when
    ''' bWithinTxn; the new record takes its ID. With bSetDates, DateCreated (new records) and
    ''' LastUpdated take the time. False on a failure (reported unless bSilent).
    ''' </summary>
    Private Shared Function SaveRecord(ByVal typProdWH As cls_WMS_ProdWH, ByVal typConnection As IConnectionVars, ByVal bInsert As Boolean, ByVal bWithinTxn As Boolean,
                                       ByVal bSetDates As Boolean, ByVal bSilent As Boolean) As Boolean
        If bSetDates Then
            typProdWH.LastUpdated = Now
            If bInsert Then typProdWH.DateCreated = Now
        End If
        Dim lID As Long = clsCustomerOrderLine.SaveMembers(typProdWH, "WMS_ProdWH", If(bInsert, 0, typProdWH.ID), Nothing, typConnection, bWithinTxn)
        Dim bOK As Boolean = (lID > 0)
        If bOK Then typProdWH.ID = lID
        If Not bOK AndAlso Not bSilent Then typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Return bOK
    End Function

    ''' <summary>Inserts the record (see SaveRecord for the flags).</summary>
    Public Shared Function InsertWMS_ProdWH(ByVal typConnection As IConnectionVars, ByVal typProdWH As cls_WMS_ProdWH, Optional ByVal bWithinTxn As Boolean = False,
                                            Optional ByVal bSetDates As Boolean = True, Optional ByVal bSilent As Boolean = False) As Boolean
        Try
            Return SaveRecord(typProdWH, typConnection, True, bWithinTxn, bSetDates, bSilent)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Saves the records: a record with no ID is inserted unless the warehouse already holds the
    ''' product for the principal (then that record is updated), the others are updated. Inside the
    ''' caller's transaction when bWithinTxn. False on the first failure.
    ''' </summary>
    Public Shared Function SaveProductWarehouses(ByVal typProdWHs As cls_WMS_ProdWH(), ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False,
                                                 Optional ByVal bSilent As Boolean = False) As Boolean
        Try
            For Each typProdWH As cls_WMS_ProdWH In typProdWHs
                If typProdWH.ID = 0 Then typProdWH.ID = GetWMS_ProdWHID(typProdWH.WarehouseID, typProdWH.PrincipalID, typProdWH.ProductID, typConnection)
                If Not SaveRecord(typProdWH, typConnection, typProdWH.ID = 0, bWithinTxn, True, bSilent) Then Return False
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
