''' <summary>
''' Loads, inserts, updates and saves rows of WMS_ProdWHPickFace, each holding the bin location and
''' min/max quantities for one product-warehouse record. SQL text comes from the GetSQL_ functions.
''' Insert, update and save run that text inside a connector transaction: begin, ExecTransaction,
''' then commit only when the exec succeeded, with rollback and an error report otherwise. Reading
''' goes through GetWMS_ProdWHPickFace, which fills the entity with Populate_WMS_ProdWHPickFace and
''' then attaches its product-warehouse record. SaveProdWHPickFace looks up any existing row for the
''' same ProductWarehouseID first and updates it rather than adding a second one.
''' </summary>
Public Class clsProdWHPickFace

 ''' <summary>
 ''' Same empty/error check as the other Populate functions; iRow past the last row ends in the
 ''' Catch.
 ''' </summary>
 Public Shared Function Populate_WMS_ProdWHPickFace(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,  Optional iRow As Integer = 0)as LANTAVIA.Entities.cls_WMS_ProdWHPickFace
  Dim typReturn As New  LANTAVIA.Entities.cls_WMS_ProdWHPickFace
  Dim et As LANTAVIA.Enums.TrueFalseErrorType
  Try
   et = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
   If et <> LANTAVIA.Enums.TrueFalseErrorType.ErrorEncountered Then
    If et = LANTAVIA.Enums.TrueFalseErrorType.None Then
     With dtsDataset.Tables(0).Rows(iRow)
      typReturn.ID = .Item("ID")
      typReturn.ProductWarehouseID = .Item("ProductWarehouseID")
      typReturn.BinLocationID = .Item("BinLocationID")
      typReturn.MinQuantity = .Item("MinQuantity")
      typReturn.MaxQuantity = .Item("MaxQuantity")
      ' LastUpdated is the one column checked for DBNull; a NULL there leaves the entity's default
      ' value, while NULL in any other column throws and is caught below.
      If Not IsDBNull(.Item("LastUpdated")) Then typReturn.LastUpdated = .Item("LastUpdated")
      typReturn.LastUserID = .Item("LastUserID")
      typReturn.Active = .Item("Active")
     End With
    End If
   Else
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
   End If
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
  End Try
  Return typReturn
 End Function
 
 ''' <summary>
 ''' The result is True only when both ExecTransaction and CommitTransaction succeed; a failed
 ''' commit also ends in the rollback below.
 ''' </summary>
 Public Shared Function UpdateWMS_ProdWHPickFace( ByVal typWMS_ProdWHPickFace As LANTAVIA.Entities.cls_WMS_ProdWHPickFace, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) as Boolean
  UpdateWMS_ProdWHPickFace = False
  Try
   Dim sSql As String = ""
   ' The transaction opens before the SQL is built, so the Catch always has an open transaction to
   ' roll back.
   typConnection.dbcConnector.BeginTransaction()
   'update WMS_ProdWHPickFace
   sSql = GetSQL_Update_WMS_ProdWHPickFace(typWMS_ProdWHPickFace, typConnection)
   UpdateWMS_ProdWHPickFace  = typConnection.dbcConnector.ExecTransaction(sSql)
   If UpdateWMS_ProdWHPickFace  Then
    UpdateWMS_ProdWHPickFace = typConnection.dbcConnector.CommitTransaction
   End If
   If UpdateWMS_ProdWHPickFace  = False Then
    typConnection.dbcConnector.RollbackTransaction()
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name , typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
   End If
  Catch ex As Exception
   typConnection.dbcConnector.RollbackTransaction()
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
  End Try
  Return UpdateWMS_ProdWHPickFace
 End Function
    
 ''' <summary>
 ''' Same begin/exec/commit sequence as UpdateWMS_ProdWHPickFace.
 ''' </summary>
 Public Shared Function InsertWMS_ProdWHPickFace( ByVal typWMS_ProdWHPickFace As LANTAVIA.Entities.cls_WMS_ProdWHPickFace, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) as Boolean
  InsertWMS_ProdWHPickFace = False
  Try
   Dim sSql As String = ""
   typConnection.dbcConnector.BeginTransaction()
   'insert WMS_ProdWHPickFace
   sSql = GetSQL_Insert_WMS_ProdWHPickFace(typWMS_ProdWHPickFace, typConnection)
   InsertWMS_ProdWHPickFace  = typConnection.dbcConnector.ExecTransaction(sSql)
    
   If InsertWMS_ProdWHPickFace  Then
    InsertWMS_ProdWHPickFace = typConnection.dbcConnector.CommitTransaction
   End If
   If InsertWMS_ProdWHPickFace  = False Then
    typConnection.dbcConnector.RollbackTransaction()
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name , typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
    ' The connector's stored exception is cleared after it is reported here; the update path does
    ' not make this call.
    typConnection.dbcConnector.ClearErrorException()
   End If
  Catch ex As Exception
   typConnection.dbcConnector.RollbackTransaction()
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
  End Try
  Return InsertWMS_ProdWHPickFace 
 End Function

 ''' <summary>
 ''' Acts as an insert-or-update keyed on ProductWarehouseID. Example: an entity with ID 0 and
 ''' ProductWarehouseID 42, where row 9 already exists for 42, has its ID set to 9 and is saved as
 ''' "UPDATE ... WHERE [ID] = 9". The caller's entity keeps that new ID.
 ''' </summary>
 Public Shared Function SaveProdWHPickFace(ByVal typWMS_ProdWHPickFace As LANTAVIA.Entities.cls_WMS_ProdWHPickFace, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
  Try
   Dim sSql As String = ""

   ' The lookup below runs after BeginTransaction, so it goes through the connector while the
   ' transaction is open.
   typConnection.dbcConnector.BeginTransaction()
   If typWMS_ProdWHPickFace.ID = 0 Then
    ' The lookup also loads the product-warehouse record through GetWMS_ProdWHPickFace, though
    ' only the ID is used here.
    Dim typCurrentPickFace As LANTAVIA.Entities.cls_WMS_ProdWHPickFace = clsProdWHPickFace.GetWMS_ProdWHPickFace("WHERE ProductWarehouseID = " & typWMS_ProdWHPickFace.ProductWarehouseID, typConnection)
    If typCurrentPickFace.ID > 0 Then
     typWMS_ProdWHPickFace.ID = typCurrentPickFace.ID
    End If
   End If

   If typWMS_ProdWHPickFace.ID = 0 Then 
    'insert
    sSql = clsProdWHPickFace.GetSQL_Insert_WMS_ProdWHPickFace(typWMS_ProdWHPickFace, typConnection)
   Else
     'update
    sSql = clsProdWHPickFace.GetSQL_Update_WMS_ProdWHPickFace(typWMS_ProdWHPickFace, typConnection)
   End If
   ' Success is assigned only through this function name; the Catch returns False explicitly.
   SaveProdWHPickFace = typConnection.dbcConnector.ExecTransaction(sSql)
   If SaveProdWHPickFace Then 
    SaveProdWHPickFace = typConnection.dbcConnector.CommitTransaction
   End If
   If SaveProdWHPickFace = False Then
    typConnection.dbcConnector.RollbackTransaction()
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name , typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
    typConnection.dbcConnector.ClearErrorException()
   End If

  Catch ex As Exception
   typConnection.dbcConnector.RollbackTransaction()
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
   Return False
  End Try
 End Function

 ''' <summary>
 ''' LastUpdated is formatted by the connector's Date2SQL and the remaining values are joined
 ''' unquoted, so they must render as SQL literals.
 ''' </summary>
 Public Shared Function GetSQL_Insert_WMS_ProdWHPickFace(ByVal typWMS_ProdWHPickFace As LANTAVIA.Entities.cls_WMS_ProdWHPickFace, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) as string
  Dim sSql As String = ""
  Try
  With typWMS_ProdWHPickFace
   sSql = " INSERT INTO [WMS_ProdWHPickFace] "
   sSql += " ( "
   sSql += "  [ProductWarehouseID] "
   sSql += ", [BinLocationID] "
   sSql += ", [MinQuantity] "
   sSql += ", [MaxQuantity] "
   sSql += ", [LastUpdated] "
   sSql += ", [LastUserID] "
   sSql += ", [Active] "
   sSql += " ) "
   sSql += " VALUES "
   sSql += " ( "
   sSql += "  " & .ProductWarehouseID
   sSql += ", " & .BinLocationID
   sSql += ", " & .MinQuantity
   sSql += ", " & .MaxQuantity
   sSql += ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
   sSql += ", " & .LastUserID
   sSql += ", " & .Active
   sSql += " ) "
  End With
  Catch ex As Exception
   sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSql
 End Function
    
 Public Shared Function GetSQL_Update_WMS_ProdWHPickFace(ByVal typWMS_ProdWHPickFace As LANTAVIA.Entities.cls_WMS_ProdWHPickFace, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) as string
  Dim sSql As String = ""
  Try
  With typWMS_ProdWHPickFace
   sSql = " UPDATE [WMS_ProdWHPickFace] "
   sSql += " SET "
   sSql += "  [ProductWarehouseID] = " & .ProductWarehouseID
   sSql += ", [BinLocationID] = " & .BinLocationID
   sSql += ", [MinQuantity] = " & .MinQuantity
   sSql += ", [MaxQuantity] = " & .MaxQuantity
   ' The update ignores the entity's LastUpdated and stamps the database server's current time.
   sSql += ", [LastUpdated] = GetDate()"
   ' The logged-in user takes precedence: with chlHandler.UserID 12 the row gets 12, and with
   ' UserID 0 and entity LastUserID 5 it keeps 5.
   If typConnection.chlHandler.UserID > 0 Then
    sSql += ", [LastUserID] = " &  typConnection.chlHandler.UserID
   Else
    sSql += ", [LastUserID] = " &  .LastUserID
   End If
   sSql += ", [Active] = " &  .Active
   sSql += " WHERE "
   sSql += " [ID] "
   sSql += " = "
   sSql &= .ID
  End With
  Catch ex As Exception
  sSql = "EXEC LogCriticalError '" &  System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
  typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
  End Try

 Return sSql
 End Function
     
 ''' <summary>
 ''' Only builds the text; nothing in this class executes it.
 ''' </summary>
 Public Shared Function GetSQL_Delete_WMS_ProdWHPickFace(ByVal typWMS_ProdWHPickFace As LANTAVIA.Entities.cls_WMS_ProdWHPickFace, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) as string
  Dim sSql As String = ""
  Try
  sSql = " DELETE [WMS_ProdWHPickFace] "
  sSql += " WHERE " 
  sSql += " [ID] = " & typWMS_ProdWHPickFace.ID
  Catch ex As Exception
   sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSql
 End Function
    
 ''' <summary>
 ''' No ORDER BY is added, so the row order depends only on the database, and sCondition must bring
 ''' its own WHERE keyword.
 ''' </summary>
 Public Shared Function GetSQL_WMS_ProdWHPickFace(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") as string
  Dim sSql As String = ""
  Try
  'SELECT:WMS_ProdWHPickFace 
  sSql = " SELECT "
  sSql += "  [ID] "
  sSql += ", [ProductWarehouseID] "
  sSql += ", [BinLocationID] "
  sSql += ", [MinQuantity] "
  sSql += ", [MaxQuantity] "
  sSql += ", [LastUpdated] "
  sSql += ", [LastUserID] "
  sSql += ", [Active] "
  sSql += " FROM [WMS_ProdWHPickFace] "
  sSql += sCondition
  Catch ex As Exception
   sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSql
 End Function
 
 ''' <summary>
 ''' Wraps the ID in a WHERE clause and delegates to the string overload.
 ''' </summary>
 Public Shared Function GetWMS_ProdWHPickFace(ByVal lProdWHPickFaceID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) as LANTAVIA.Entities.cls_WMS_ProdWHPickFace
  Dim typReturn As New LANTAVIA.Entities.cls_WMS_ProdWHPickFace 
  Try
  typReturn = clsProdWHPickFace.GetWMS_ProdWHPickFace(" WHERE [ID] = " & lProdWHPickFaceID, typConnection)
  Catch ex As Exception
  typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
  End Try

  Return typReturn
 End Function
 ''' <summary>
 ''' Uses only the first returned row. When that row has a positive ProductWarehouseID, its
 ''' product-warehouse record is fetched too and attached to the entity.
 ''' </summary>
 Public Shared Function GetWMS_ProdWHPickFace(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) as LANTAVIA.Entities.cls_WMS_ProdWHPickFace
  Dim typReturn As New LANTAVIA.Entities.cls_WMS_ProdWHPickFace 
  Try 
   Dim sSql As String = ""
   sSql =  clsProdWHPickFace.GetSQL_WMS_ProdWHPickFace(typConnection, sSearchClause)
   typReturn = clsProdWHPickFace.Populate_WMS_ProdWHPickFace(typConnection.dbcConnector.GetDataSet(sSql), typConnection)
   If typReturn.ProductWarehouseID > 0 Then
    typReturn._ProductWarehouse = clsProductWarehouse.GetWMS_ProdWH(typConnection, typReturn.ProductWarehouseID, True)
   End If
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
  End Try

  Return typReturn
 End Function

End Class
