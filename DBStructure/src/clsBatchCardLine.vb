' Turns batch card materials between three forms: an in-memory parts list view, line objects, and
' rows of [VALLATRO_BatchCardLine]. A parts list made by InitialisePartsDataview is filled
' elsewhere, and Populate_VALLATRO_BatchCardLine turns each of its rows into a line object.
' SaveBatchCardLines then writes a card's line objects in a single call to ExecTransaction. That
' call deletes the card's old lines and inserts each new one through
' GetSQL_Insert_VALLATRO_BatchCardLine. All inserts share one parameter table, and each line's
' parameter names get a different prefix.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The materials of batch cards ([VALLATRO_BatchCardLine]), and the parts list view that
''' clsBatchCard.GetPartsList fills from the formula before the lines are made.
''' </summary>
Public Class clsBatchCardLine

    ''' <summary>
    ''' An empty parts list: one row a material, Quantity in the line's UOM, SOHConvQty the units of
    ''' stock a line unit holds, OutstandingQty and Delete for the pick lists.
    ''' </summary>
    Public Shared Function InitialisePartsDataview(ByVal typConnection As IConnectionVars) As DataView
        Dim dtbParts As New DataTable("Table")
        Try
            With dtbParts.Columns
                .Add("ProductID", GetType(Long))
                .Add("ProductCode", GetType(String))
                .Add("ProductDesc", GetType(String))
                .Add("ProductShortDesc", GetType(String))
                .Add("MixName", GetType(String))
                .Add("Quantity", GetType(Decimal))
                .Add("UOMID", GetType(Long))
                .Add("UOMCode", GetType(String))
                .Add("UOMDesc", GetType(String))
                .Add("SOHConvQty", GetType(Decimal))
                .Add("SOH_UOMID", GetType(Long))
                .Add("Storage_UOMID", GetType(Long))
                .Add("IsPackaging", GetType(Integer))
                .Add("IsPrePack", GetType(Integer))
                .Add("IsMakeItem", GetType(Integer))
                .Add("NonInventory", GetType(Integer))
                .Add("Wastage", GetType(Decimal))
                .Add("TargetAmount", GetType(Decimal))
                .Add("TargetUOMID", GetType(Long))
                .Add("ProductCost", GetType(Double))
                .Add("OutstandingQty", GetType(Decimal))
                .Add("Delete", GetType(Integer))
            End With
            ' Each column gets a default of "" or 0 instead of DBNull, so a row left partly filled
            ' can still go through the CLng, CDec and CInt conversions in
            ' Populate_VALLATRO_BatchCardLine.
            For Each dtcColumn As DataColumn In dtbParts.Columns
                If dtcColumn.DataType Is GetType(String) Then dtcColumn.DefaultValue = "" Else dtcColumn.DefaultValue = 0
            Next
            ' Adding the table to a DataSet sets its DataSet property, so code working from the
            ' returned view can reach a containing set.
            Dim dtsParts As New DataSet
            dtsParts.Tables.Add(dtbParts)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New DataView(dtbParts)
    End Function

    ''' <summary>
    ''' Row lRow of a parts list view (InitialisePartsDataview) as a batch card line.
    ''' </summary>
    Public Shared Function Populate_VALLATRO_BatchCardLine(ByVal dtvParts As DataView, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_VALLATRO_BatchCardLine
        Dim typLine As New cls_VALLATRO_BatchCardLine
        Try
            ' lRow is narrowed to Integer for the view's indexer. A row that does not exist raises
            ' an exception, which the Catch below reports.
            With dtvParts(CInt(lRow))
                typLine.ProductID = CLng(.Item("ProductID"))
                typLine.StdQuantity = CDbl(.Item("Quantity"))
                typLine.UOMID = CLng(.Item("UOMID"))
                typLine.MixName = .Item("MixName").ToString
                typLine._SOHConvQty = CDec(.Item("SOHConvQty"))
                ' Stock quantity is the line quantity times the stock units per line unit. For
                ' example, 2.5 boxes with SOHConvQty 12 gives 30. A SOHConvQty of zero or less is
                ' treated as one to one, so 2.5 stays 2.5.
                typLine.SOHStdQuantity = If(typLine._SOHConvQty > 0, typLine.StdQuantity * CDbl(typLine._SOHConvQty), typLine.StdQuantity)
                typLine.ProductCost = CDbl(.Item("ProductCost"))
                typLine.IsPackaging = CType(CInt(.Item("IsPackaging")), YesNoType)
                typLine.IsPrePack = CType(CInt(.Item("IsPrePack")), YesNoType)
                typLine.Wastage = CDec(.Item("Wastage"))
                typLine.TargetAmount = CDec(.Item("TargetAmount"))
                typLine.TargetUOMID = CLng(.Item("TargetUOMID"))
                typLine._ProductCode = .Item("ProductCode").ToString
                typLine._ProductDesc = .Item("ProductDesc").ToString
                typLine._ProductShortDesc = .Item("ProductShortDesc").ToString
                typLine._UOMCode = .Item("UOMCode").ToString
                typLine._UOMDesc = .Item("UOMDesc").ToString
                typLine._SOH_UOMID = CLng(.Item("SOH_UOMID"))
                typLine._Storage_UOMID = CLng(.Item("Storage_UOMID"))
                typLine._NonInventory = CType(CInt(.Item("NonInventory")), YesNoType)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' If a conversion fails part way, the error is reported and the line comes back with only
        ' the fields set before the failure.
        Return typLine
    End Function

    Public Shared Function GetSQL_Insert_VALLATRO_BatchCardLine(ByVal typLine As cls_VALLATRO_BatchCardLine, ByVal typConnection As IConnectionVars, ByVal htParameters As Hashtable, ByVal iLine As Integer) As String
        Dim sSQL As String
        With typLine
            sSQL = " INSERT INTO [VALLATRO_BatchCardLine] ([BatchCardID], [ProductID], [StdQuantity], [UOMID], [ActualQuantity], [Notes], [SOHStdQuantity], [SOHActualQty]"
            sSQL &= ", [ProductCost], [MixName], [SOHStdQtyCompleted], [IsPackaging], [IsPrePack], [Wastage], [TargetAmount], [TargetUOMID]) VALUES ("
            ' The order of this array must follow the column list above, because the values are
            ' bound by position. Notes and MixName that are Nothing are stored as "", and the
            ' YesNoType fields are stored as integers.
            Dim oValues() As Object = {.BatchCardID, .ProductID, .StdQuantity, .UOMID, .ActualQuantity, If(.Notes, ""), .SOHStdQuantity, .SOHActualQty,
                .ProductCost, If(.MixName, ""), .SOHStdQtyCompleted, CInt(.IsPackaging), CInt(.IsPrePack), .Wastage, .TargetAmount, .TargetUOMID}
            For i As Integer = 0 To oValues.Length - 1
                sSQL &= If(i = 0, "", ", ") & "@Line" & iLine & "_" & i
                htParameters.Add("@Line" & iLine & "_" & i, oValues(i))
            Next
            sSQL &= ") " & vbNewLine
        End With
        Return sSQL
    End Function

    ''' <summary>
    ''' Replaces the batch card's lines with its BatchLines (Nothing leaves the lines as they are), in
    ''' the caller's transaction.
    ''' </summary>
    Public Shared Function SaveBatchCardLines(ByVal typBatchCard As cls_VALLATRO_BatchCard, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Nothing returns True without touching the database, but an empty collection still
            ' runs the DELETE and leaves the card with no lines.
            If typBatchCard.BatchLines Is Nothing Then Return True
            Dim htParameters As New Hashtable From {{"@BatchCardID", typBatchCard.ID}}
            ' The delete goes first in the same script, so the inserts below replace the stored
            ' lines instead of adding to them.
            Dim sSQL As String = " DELETE FROM [VALLATRO_BatchCardLine] WHERE [BatchCardID] = @BatchCardID" & vbNewLine
            For Each typLine As cls_VALLATRO_BatchCardLine In typBatchCard.BatchLines
                If typLine Is Nothing Then Continue For
                ' Each line object given is changed to carry the card's ID.
                typLine.BatchCardID = typBatchCard.ID
                ' The prefix is the parameter count so far, so it grows with every line. The first
                ' line gets 1, because @BatchCardID is already present, and adds 16 names, so the
                ' second gets 17 and the third 33.
                sSQL &= GetSQL_Insert_VALLATRO_BatchCardLine(typLine, typConnection, htParameters, htParameters.Count)
            Next
            ' The delete and all the inserts go to the database as one script.
            Dim bOK As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return bOK
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
