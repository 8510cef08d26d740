' Reads a product's dated cost rows and builds the SQL that saves one. GetProductCost picks the
' row in force on a day and maps it through Populate_ProductCost, and GetBatchProductCosts repeats
' that for each row of a DataView. GetSQL_SaveProductCost only returns text: one IF EXISTS UPDATE
' ELSE INSERT statement, keyed on product and calendar day, for the caller to run. Errors go to
' Err_Handler rather than being thrown.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' A product's cost history ([ProductCost]): each row holds the cost (and its split into material,
''' labour, overhead, external processing and packaging) from its EffectiveDate on.
''' </summary>
Public Class clsProductCost

    ''' <summary>The cost of a [ProductCost] row.</summary>
    Public Shared Function Populate_ProductCost(ByVal rowCost As DataRow) As cls_ProductCost
        ' Only EffectiveDate and LastUpdated may be NULL, because CLng, CDbl and CType throw on
        ' DBNull. That exception reaches the caller, and GetProductCost catches it and returns its
        ' blank cost.
        Dim typCost As New cls_ProductCost
        With rowCost
            typCost.ID = CLng(.Item("ID"))
            typCost.ProductID = CLng(.Item("ProductID"))
            If Not IsDBNull(.Item("EffectiveDate")) Then typCost.EffectiveDate = CDate(.Item("EffectiveDate"))
            typCost.CostPrice = CDbl(.Item("CostPrice"))
            If Not IsDBNull(.Item("LastUpdated")) Then typCost.LastUpdated = CDate(.Item("LastUpdated"))
            typCost.UserID = CLng(.Item("UserID"))
            typCost.LabourCost = CDbl(.Item("LabourCost"))
            typCost.OverheadCost = CDbl(.Item("OverheadCost"))
            typCost.MaterialCost = CDbl(.Item("MaterialCost"))
            typCost.ExternalProcCost = CDbl(.Item("ExternalProcCost"))
            typCost.PackagingCost = CDbl(.Item("PackagingCost"))
            typCost.ProvisionalFlag = CType(.Item("ProvisionalFlag"), YesNoType)
            typCost.ReferenceTypeID = CLng(.Item("ReferenceTypeID"))
            typCost.ReferenceID = CLng(.Item("ReferenceID"))
            typCost.FloorCost = CDbl(.Item("FloorCost"))
            typCost.ReasonID = CLng(.Item("ReasonID"))
        End With
        Return typCost
    End Function

    ''' <summary>
    ''' The product's cost in force on dteDate: its latest row effective on or before that day; a
    ''' blank cost (ProductID 0, cost 0) when it has none.
    ''' </summary>
    Public Shared Function GetProductCost(ByVal dteDate As Date, ByVal lProductID As Long, ByVal chlHandler As CentralHandlerLibrary.Handler,
                                          ByVal prmParameters As ManageParameters.IManageParameters) As cls_ProductCost
        Dim typCost As New cls_ProductCost
        Try
            ' The bound is the start of the next day, so every time on dteDate counts. For 10
            ' March 15:30 the bound is 11 March 00:00, and a row effective 10 March 18:00 is still
            ' taken.
            Dim dteNextDay As Date = dteDate.Date.AddDays(1)
            Dim sSQL As String = " SELECT TOP 1 * FROM [ProductCost] WHERE [ProductID] = @ProductID" &
                                 " AND [EffectiveDate] < @NextDay" &
                                 " ORDER BY [EffectiveDate] DESC, [ID] DESC "
            ' A bound in 1900 or earlier, such as one from Date's default value, is sent as NULL.
            ' A comparison with NULL matches no row, so the blank cost comes back.
            Dim dtsCost As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL, "Table", New Hashtable From {{"@ProductID", lProductID}, {"@NextDay", If(dteNextDay.Year > 1900, CObj(dteNextDay), DBNull.Value)}})
            ' An Error result is reported and keeps the blank cost, and so does an empty result
            ' (True). Only False, a non-empty result, fills the cost from the first row.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsCost)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    typCost = Populate_ProductCost(dtsCost.Tables(0).Rows(0))
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCost
    End Function

    ''' <summary>
    ''' The cost in force on dteDate of the product of each row of dtvParts (its ProductID), one per
    ''' row and in the rows' order.
    ''' </summary>
    Public Shared Function GetBatchProductCosts(ByVal typConnection As IConnectionVars, ByVal dtvParts As DataView, ByVal dteDate As Date) As cls_ProductCost()
        Dim lstCosts As New List(Of cls_ProductCost)
        Try
            ' A product whose lookup fails still takes its place as a blank cost. An exception
            ' here stops the loop, and the array is then shorter than the view.
            For iRow As Integer = 0 To dtvParts.Count - 1
                lstCosts.Add(GetProductCost(dteDate, CLng(dtvParts.Item(iRow).Item("ProductID")), typConnection.chlHandler, typConnection.prmParameters))
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstCosts.ToArray
    End Function

    ''' <summary>
    ''' The SQL that saves the cost as the product's row for its EffectiveDate: that day's row is
    ''' updated when there is one, else a row is added.
    ''' </summary>
    Public Shared Function GetSQL_SaveProductCost(ByVal typProductCost As cls_ProductCost, ByVal chlHandler As CentralHandlerLibrary.Handler,
                                                  ByVal prmParameters As ManageParameters.IManageParameters) As String
        Dim sSQL As String = ""
        Try
            With typProductCost
                ' Both bounds are midnight, so the match is by calendar day, and the inserted row
                ' stores the day without its time.
                Dim sDay As String = chlHandler.DatabaseObject.Date2SQL(.EffectiveDate.Date)
                Dim sNextDay As String = chlHandler.DatabaseObject.Date2SQL(.EffectiveDate.Date.AddDays(1))
                Dim sWhere As String = " WHERE [ProductID] = " & .ProductID & " AND [EffectiveDate] >= " & sDay & " AND [EffectiveDate] < " & sNextDay
                ' sValues must stay in step with sColumns, position by position. Str writes a
                ' period as the decimal point whatever the culture, and GETDATE() sets LastUpdated
                ' to the server's time.
                Dim sValues As String() = {CStr(.ProductID), sDay, Str(.CostPrice), "GETDATE()", CStr(.UserID), Str(.LabourCost), Str(.OverheadCost), Str(.MaterialCost),
                                           Str(.ExternalProcCost), Str(.PackagingCost), CStr(CInt(.ProvisionalFlag)), CStr(.ReferenceTypeID), CStr(.ReferenceID), Str(.FloorCost), CStr(.ReasonID)}
                Dim sColumns As String() = {"ProductID", "EffectiveDate", "CostPrice", "LastUpdated", "UserID", "LabourCost", "OverheadCost", "MaterialCost",
                                            "ExternalProcCost", "PackagingCost", "ProvisionalFlag", "ReferenceTypeID", "ReferenceID", "FloorCost", "ReasonID"}
                ' Skip(2) leaves ProductID and EffectiveDate out of the SET, since the WHERE fixes
                ' them. The index restarts at 0 after Skip, hence i + 2: CostPrice is column 2 and
                ' gets sValues(2).
                sSQL = " IF EXISTS (SELECT [ID] FROM [ProductCost] " & sWhere & ") " & vbNewLine &
                       "   UPDATE [ProductCost] SET " & String.Join(", ", sColumns.Skip(2).Select(Function(sColumn, i) "[" & sColumn & "] = " & sValues(i + 2))) & sWhere & vbNewLine &
                       " ELSE " & vbNewLine &
                       "   INSERT INTO [ProductCost] ([" & String.Join("], [", sColumns) & "]) VALUES (" & String.Join(", ", sValues) & ") " & vbNewLine
            End With
        Catch ex As Exception
            ' On an exception the caller gets, in place of the save, a statement that runs
            ' LogCriticalError with this method's name.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

End Class
