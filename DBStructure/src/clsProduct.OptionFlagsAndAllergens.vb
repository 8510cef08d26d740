' Answers two kinds of product questions and stores the links between products and allergens. The
' first asks whether a warehouse principal has unassigned products, and whether a product's
' traceability rule lets a use-by or manufacture date be entered. The allergen code builds SQL
' text with the GetSQL_ functions and runs it through typConnection.dbcConnector.
' Populate_ProductAllergenList then turns the returned rows into cls_ProductAllergen objects, and
' SaveAllergens replaces a product's allergen rows by deleting them and then inserting new ones.
' Each method catches its own exceptions, reports them through
' typConnection.chlHandler.Err_Handler and returns a fallback value instead of throwing.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Reflection

Partial Public Class clsProduct
	Implements iGetDetails

#Region " Functions "

#Region " Product Option Flag Validation Functions "

	''' <summary>
	''' Returns True when at least one product belongs to the debtor behind the given active
	''' principal and has no principal of its own; any query error or exception also returns True.
	''' </summary>
	Public Shared Function DoesPrincipalHaveInventoryProducts(ByVal lPrincipalID As Long, ByVal typConnection As IConnectionVars) As Boolean
		Try
			Dim sSQL As String = ""

			' TOP 1 is enough because only the existence of a matching row matters, not how many
			' there are.
			sSQL = "SELECT TOP 1 Product.ID "
			sSQL &= " FROM Product "
			sSQL &= " INNER JOIN Debtor ON Debtor.ID = Product.CustomerID "
			sSQL &= " INNER JOIN WMS_Principal ON WMS_Principal.CustomerID = Debtor.ID AND WMS_Principal.Active = 1"

			sSQL &= " WHERE WMS_Principal.ID = " & lPrincipalID

			' Only products whose own PrincipalID is zero or negative match; a NULL PrincipalID
			' fails the SQL comparison and is excluded.
			sSQL &= " AND Product.PrincipalID < 1 "

			Dim dtsProducts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
			Dim errCount As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsProducts)
			' DatasetIsEmpty reports False when rows came back, so False maps to True here. Its
			' True result (empty) is the only path that returns False.
			Select Case errCount
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return True
				Case TrueFalseErrorType.False
					Return True
				Case Else
					Return False
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			Return True
		End Try
	End Function

       ''' <summary>
       ''' Loads the product, looks up the traceability rule named by its TraceabilityID and returns
       ''' that rule's UseByDateEnterable flag. If any step throws, the result stays False.
       ''' </summary>
       Public Shared Function IsTracableByUseBy(ByVal lProductID As Long, ByVal typConnection As IConnectionVars) As Boolean
           Dim bReturn As Boolean = False
		Try
			bReturn = clsProductTraceability.GetProductTraceabilityRule(GetProduct(typConnection, lProductID, False, True).TraceabilityID, typConnection).UseByDateEnterable
           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
           End Try

           Return bReturn
       End Function

       ''' <summary>
       ''' Works like IsTracableByUseBy but returns the rule's ManufactureDateEnterable flag, again
       ''' falling back to False on an exception.
       ''' </summary>
       Public Shared Function IsTracableByMFGDate(ByVal lProductID As Long, ByVal typConnection As IConnectionVars) As Boolean
           Dim bReturn As Boolean = False
		Try
			bReturn = clsProductTraceability.GetProductTraceabilityRule(GetProduct(typConnection, lProductID, False, True).TraceabilityID, typConnection).ManufactureDateEnterable
           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
           End Try

           Return bReturn
	End Function

#End Region

#End Region

End Class

   ''' <summary>
   ''' Holds only shared functions that read and write ProductAllergen rows, each of which links one
   ''' ProductID to one AllergenID.
   ''' </summary>
   Public Class clsProductAllergen

#Region " Functions "
       ''' <summary>
       ''' Maps the first table of the dataset into a list, reading the columns ID, ProductID and
       ''' AllergenID by name. An empty or failed dataset gives an empty list. Because rows are
       ''' added straight to the return value, an exception on the fifth row still returns the first
       ''' four.
       ''' </summary>
       Public Shared Function Populate_ProductAllergenList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_ProductAllergen)
           Populate_ProductAllergenList = New List(Of cls_ProductAllergen)
           Try
               Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                   Case TrueFalseErrorType.Error
                       typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                   Case TrueFalseErrorType.False
                       For Each dtrDataRow As DataRow In dtsDataset.Tables(0).Rows
                           Dim typProductAllergen As New cls_ProductAllergen
                           With typProductAllergen
                               .ID = dtrDataRow("ID")
                               .ProductID = dtrDataRow("ProductID")
                               .AllergenID = dtrDataRow("AllergenID")
                           End With
                           Populate_ProductAllergenList.Add(typProductAllergen)
                       Next
               End Select
           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
           End Try
       End Function
       ''' <summary>
       ''' Makes typProduct.Allergens the complete set of allergen rows for the product. With
       ''' bWithinTxn left True, the caller owns the transaction; with False, this method begins,
       ''' commits or rolls back its own.
       ''' </summary>
       Public Shared Function SaveAllergens(ByVal typProduct As cls_Product, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = True) As Boolean
           Try
               If Not bWithinTxn Then
                   typConnection.dbcConnector.BeginTransaction()
               End If

               Dim bReturn As Boolean
               ' All existing rows are removed first, so an empty Allergens list leaves the
               ' product with no allergens. bReturn then stays True from the delete, and the
               ' commit still runs.
               Dim sSQL As String = "DELETE FROM ProductAllergen WHERE ProductID = " & typProduct.ID
               bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
               If Not bReturn Then
                   If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
                   Return False
               End If

               For Each typProductAllergen As cls_ProductAllergen In typProduct.Allergens
                   ' Overwrites ProductID on the caller's objects, so newly added entries point at
                   ' this product before their INSERT is built.
                   typProductAllergen.ProductID = typProduct.ID
                   sSQL = GetSQL_Insert_ProductAllergen(typProductAllergen, typConnection)
                   bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
                   If Not bReturn Then
                       If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
                       Return False
                   End If
               Next

               ' Committing is done only here, when this method opened the transaction. A failed
               ' commit is rolled back and reported, and False is returned.
               If Not bWithinTxn Then
                   If bReturn Then
                       bReturn = typConnection.dbcConnector.CommitTransaction
                   End If
                   If Not bReturn Then
                       typConnection.dbcConnector.RollbackTransaction()
                       typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                   End If
               End If
               Return bReturn

           Catch ex As Exception
               If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
               Return False
           End Try
       End Function

       ''' <summary>
       ''' Builds an INSERT that leaves the ID column out. For ProductID 12 and AllergenID 3, the
       ''' VALUES part reads ( 12, 3 ). On an exception it returns an EXEC LogCriticalError
       ''' statement instead, so a caller that runs the text invokes that procedure rather than
       ''' inserting.
       ''' </summary>
       Public Shared Function GetSQL_Insert_ProductAllergen(ByVal typProductAllergen As cls_ProductAllergen, ByVal typConnection As IConnectionVars) As String
           GetSQL_Insert_ProductAllergen = ""
           Try

               With typProductAllergen
                   GetSQL_Insert_ProductAllergen = " INSERT INTO [ProductAllergen] "
                   GetSQL_Insert_ProductAllergen &= " ( "
                   GetSQL_Insert_ProductAllergen &= "  [ProductID] "
                   GetSQL_Insert_ProductAllergen &= ", [AllergenID] "
                   GetSQL_Insert_ProductAllergen &= " ) "
                   GetSQL_Insert_ProductAllergen &= " VALUES "
                   GetSQL_Insert_ProductAllergen &= " ( "
                   GetSQL_Insert_ProductAllergen &= "  " & .ProductID
                   GetSQL_Insert_ProductAllergen &= ", " & .AllergenID
                   GetSQL_Insert_ProductAllergen &= " ) "
               End With


           Catch ex As Exception
               GetSQL_Insert_ProductAllergen = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
           End Try
       End Function
       ''' <summary>
       ''' Rewrites both ProductID and AllergenID on the single row whose ID matches the object's
       ''' ID.
       ''' </summary>
       Public Shared Function GetSQL_Update_ProductAllergen(ByVal typProductAllergen As cls_ProductAllergen, ByVal typConnection As IConnectionVars) As String
           GetSQL_Update_ProductAllergen = ""
           Try

               With typProductAllergen
                   GetSQL_Update_ProductAllergen = " UPDATE [ProductAllergen] "
                   GetSQL_Update_ProductAllergen &= " SET "
                   GetSQL_Update_ProductAllergen &= " [ProductID] = " & .ProductID
                   GetSQL_Update_ProductAllergen &= ", [AllergenID] = " & .AllergenID
                   GetSQL_Update_ProductAllergen &= " WHERE "
                   GetSQL_Update_ProductAllergen &= " [ID] "
                   GetSQL_Update_ProductAllergen &= " = "
                   GetSQL_Update_ProductAllergen &= .ID
               End With


           Catch ex As Exception
               GetSQL_Update_ProductAllergen = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
           End Try
       End Function
       ''' <summary>
       ''' Deletes one row by its ID, not every row for a product; SaveAllergens clears by ProductID
       ''' instead.
       ''' </summary>
       Public Shared Function GetSQL_Delete_ProductAllergen(ByVal typProductAllergen As cls_ProductAllergen, ByVal typConnection As IConnectionVars) As String
           Try

               GetSQL_Delete_ProductAllergen = " DELETE [ProductAllergen] "
               GetSQL_Delete_ProductAllergen &= " WHERE "
               GetSQL_Delete_ProductAllergen &= " [ID] = " & typProductAllergen.ID

           Catch ex As Exception
               GetSQL_Delete_ProductAllergen = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
           End Try
       End Function

       ''' <summary>
       ''' sCondition is appended verbatim after the FROM clause, so it must carry its own keyword,
       ''' for example " WHERE [ProductID] = 5". The default empty string selects every row.
       ''' </summary>
       Public Shared Function GetSQL_ProductAllergen(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
           Try

               GetSQL_ProductAllergen = " SELECT "
               GetSQL_ProductAllergen &= "  [ID] "
               GetSQL_ProductAllergen &= ", [ProductID] "
               GetSQL_ProductAllergen &= ", [AllergenID] "
               GetSQL_ProductAllergen &= " FROM [ProductAllergen] "
               GetSQL_ProductAllergen &= sCondition

           Catch ex As Exception
               GetSQL_ProductAllergen = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
           End Try
       End Function

       ''' <summary>
       ''' Delegates to the string overload with an ID filter. The new object assigned first is what
       ''' comes back only if that call throws here.
       ''' </summary>
       Public Shared Function GetProductAllergen(ByVal lProductAllergenID As Long, ByVal typConnection As IConnectionVars) As cls_ProductAllergen
           GetProductAllergen = New cls_ProductAllergen
           Try
               GetProductAllergen = GetProductAllergen(" WHERE [ID] = " & lProductAllergenID, typConnection)
           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
           End Try
       End Function

       ''' <summary>
       ''' Returns the first matching row, or a new empty cls_ProductAllergen when nothing matches.
       ''' If an exception is caught, no value is assigned, so the function returns Nothing.
       ''' </summary>
       Public Shared Function GetProductAllergen(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_ProductAllergen
           Try
               Dim sSQL As String = GetSQL_ProductAllergen(typConnection, sSearchClause)

               Dim typList As List(Of cls_ProductAllergen) = Populate_ProductAllergenList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
               If typList.Count > 0 Then
                   Return typList(0)
               End If
               Return New cls_ProductAllergen

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
           End Try
       End Function
       ''' <summary>
       ''' Returns every matching row in the order the query gave them, or an empty list when the
       ''' query fails.
       ''' </summary>
       Public Shared Function GetProductAllergenList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_ProductAllergen)
           GetProductAllergenList = New List(Of cls_ProductAllergen)
           Try
               Dim sSQL As String = GetSQL_ProductAllergen(typConnection, sSearchClause)
               GetProductAllergenList = Populate_ProductAllergenList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
           End Try
       End Function

       ''' <summary>
       ''' Collects the AllergenID of each matching row, not the row ID. Rows (ID 1, AllergenID 4)
       ''' and (ID 2, AllergenID 9) give the list 4, 9, and duplicate AllergenIDs are kept.
       ''' </summary>
       Public Shared Function GetProductAllergenIDList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of Long)
           GetProductAllergenIDList = New List(Of Long)
           Try
               Dim typProductAllergenList As New List(Of cls_ProductAllergen)
               Dim sSQL As String = GetSQL_ProductAllergen(typConnection, sSearchClause)

               typProductAllergenList = Populate_ProductAllergenList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

               For Each typProductAllergen As cls_ProductAllergen In typProductAllergenList
                   GetProductAllergenIDList.Add(typProductAllergen.AllergenID)
               Next

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
           End Try
       End Function
#End Region
   End Class
