' Maps rows of the ProductWebsite table, which pair a product ID with a website ID, to
' cls_ProductWebsite objects and back. The GetSQL_ builders turn an entity's numeric fields into
' plain SQL text. The single-row CRUD methods run that text through the connector's Begin, Exec
' and Commit sequence, and roll back when any step reports failure. The read methods append a
' caller-supplied clause to a SELECT, fetch a DataSet and convert it to objects through
' Populate_ProductWebsiteList. Failures are reported through typConnection.chlHandler instead of
' being thrown, so callers only see False, an empty or partial list, or a new empty entity.
Option Explicit On

Imports System.Data.OleDb, System.Text.RegularExpressions
Imports LANTAVIA.Entities, LANTAVIA.Interfaces, LANTAVIA.Enums
Imports CentralHandlerLibrary.cls_dbConnector
Imports CentralHandlerLibrary.cls_ErrorHandler
Imports CentralHandlerLibrary.IHandler


Public Class clsProductWebsite

#Region "Populate Lists"
   ''' <summary>
   ''' Reads each row of the first table and converts ID, ProductID and WebsiteID with CInt, so a
   ''' null or non-numeric value raises. That exception is caught, and the rows already read stay in
   ''' the returned list. DatasetIsEmpty gives three states: False means rows exist and are mapped,
   ''' True means there are no rows and an empty list comes back, and Unknown means the connector
   ''' failed.
   ''' </summary>
   Public Shared Function Populate_ProductWebsiteList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_ProductWebsite)

      Dim lstProductWebsitess As New List(Of cls_ProductWebsite)

      Dim typTrueFalseError As TrueFalseErrorType

      Try

         typTrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
         If typTrueFalseError <> LANTAVIA.Enums.TrueFalseErrorType.Unknown Then

            If typTrueFalseError = LANTAVIA.Enums.TrueFalseErrorType.False Then

               For Each rowX As DataRow In dtsDataset.Tables(0).Rows

                  Dim typNewProductWebsite As New cls_ProductWebsite
                  typNewProductWebsite.ID = CInt(rowX.Item("ID"))
                  typNewProductWebsite.ProductID = CInt(rowX.Item("ProductID"))
                  typNewProductWebsite.WebsiteID = CInt(rowX.Item("WebsiteID"))
                  lstProductWebsitess.Add(typNewProductWebsite)

               Next
            End If

         Else
            ' Only the Unknown state is reported; an empty result set is a normal outcome, not an
            ' error.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
         End If

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try


      Return lstProductWebsitess

   End Function

#End Region

#Region "CRUD"

   ''' <summary>
   ''' Runs one UPDATE in its own transaction. isOK ends True only when both ExecTransaction and
   ''' CommitTransaction return True, because a failed commit goes down the same path as a failed
   ''' statement. Any False result or exception leads to a rollback and a report.
   ''' </summary>
   Public Shared Function UpdateProductWebsite(ByVal typProductWebsite As cls_ProductWebsite, ByVal typConnection As IConnectionVars) As Boolean
      Dim isOK As Boolean = False

      Try
         Dim sSql As String = ""
         typConnection.dbcConnector.BeginTransaction()

         sSql = GetSQL_Update_ProductWebsite(typProductWebsite, typConnection)
         isOK = typConnection.dbcConnector.ExecTransaction(sSql)

         If isOK = True Then
            isOK = typConnection.dbcConnector.CommitTransaction()
         End If

         If isOK = False Then
            typConnection.dbcConnector.RollbackTransaction()
            ' This path reports the connector's stored exception but does not call
            ' ClearErrorException, which the insert and delete paths do.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
         End If

      Catch ex As Exception
         typConnection.dbcConnector.RollbackTransaction()
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try

      Return isOK

   End Function 'UpdateProductWebsite

   ''' <summary>
   ''' Uses the same Begin, Exec, Commit and Rollback sequence as UpdateProductWebsite. The
   ''' generated INSERT supplies no ID value, and the passed object's ID is left as it was.
   ''' </summary>
   Public Shared Function InsertProductWebsite(ByVal typProductWebsite As cls_ProductWebsite, ByVal typConnection As IConnectionVars) As Boolean
      Dim isOK As Boolean = False

      Try
         Dim sSql As String = ""
         typConnection.dbcConnector.BeginTransaction()

         sSql = GetSQL_Insert_ProductWebsite(typProductWebsite, typConnection)
         isOK = typConnection.dbcConnector.ExecTransaction(sSql)

         If isOK = True Then
            isOK = typConnection.dbcConnector.CommitTransaction()
         End If

         If isOK = False Then
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
            ' ClearErrorException is called right after the connector's error is handed to
            ' Err_Handler.
            typConnection.dbcConnector.ClearErrorException()
         End If

      Catch ex As Exception
         typConnection.dbcConnector.RollbackTransaction()
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try

      Return isOK

   End Function 'InsertProductWebsite

   ''' <summary>
   ''' Targets the row only by typProductWebsite.ID; the object's ProductID and WebsiteID play no
   ''' part. Commit and rollback follow the same rules as the insert and update methods.
   ''' </summary>
   Public Shared Function DeleteProductWebsite(ByVal typProductWebsite As cls_ProductWebsite, ByVal typConnection As IConnectionVars) As Boolean
      Dim isOK As Boolean = False

      Try
         Dim sSql As String = ""
         typConnection.dbcConnector.BeginTransaction()

         sSql = GetSQL_Delete_ProductWebsite(typProductWebsite, typConnection)
         isOK = typConnection.dbcConnector.ExecTransaction(sSql)

         If isOK = True Then
            isOK = typConnection.dbcConnector.CommitTransaction()
         End If

         If isOK = False Then
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
            typConnection.dbcConnector.ClearErrorException()
         End If

      Catch ex As Exception
         typConnection.dbcConnector.RollbackTransaction()
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try

      Return isOK

   End Function 'DeleteProductWebsite

   ''' <summary>
   ''' Replaces a product's website links with one batch: a DELETE of every row with lProductID,
   ''' then one INSERT per list item, each on a new line. For example, product 7 with two items
   ''' sends DELETE ... WHERE [ProductID] = 7 followed by two INSERT lines. Each item's own
   ''' ProductID is written as it is, and an empty list just removes all links. This method makes no
   ''' BeginTransaction, CommitTransaction or RollbackTransaction call of its own.
   ''' </summary>
   Public Shared Function SaveProductWebsitesForProduct(ByVal lProductID As Long, ByVal lstProductWebsites As List(Of cls_ProductWebsite), ByVal typConnection As IConnectionVars) As Boolean

      Dim blnResult As Boolean = False

      Try

         Dim sSql As String = ""

         sSql = " DELETE [ProductWebsite] "
         sSql += " WHERE "
         sSql += " [ProductID] = " & lProductID
         For Each typProductWebsite As cls_ProductWebsite In lstProductWebsites
            ' If the insert builder fails, its EXEC LogCriticalError fallback text becomes one
            ' line of this batch.
            sSql += vbCrLf & GetSQL_Insert_ProductWebsite(typProductWebsite, typConnection)
         Next

         blnResult = typConnection.dbcConnector.ExecTransaction(sSql)

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try

      Return blnResult

   End Function

#End Region

#Region "SQL"

   ''' <summary>
   ''' Concatenates ProductID and WebsiteID as bare numbers. ProductID 12 with WebsiteID 3 yields
   ''' INSERT INTO [ProductWebsite] ( [ProductID] , [WebsiteID] ) VALUES ( 12, 3 ).
   ''' </summary>
   Public Shared Function GetSQL_Insert_ProductWebsite(ByVal typProductWebsite As cls_ProductWebsite, ByVal typConnection As IConnectionVars) As String

      Dim sSql As String = ""

      Try

         With typProductWebsite
            sSql = " INSERT INTO [ProductWebsite] "
            sSql += " ( "
            sSql += "  [ProductID] "
            sSql += ", [WebsiteID] "
            sSql += " ) "
            sSql += " VALUES "
            sSql += " ( "
            sSql += "  " & .ProductID
            sSql += ", " & .WebsiteID
            sSql += " ) "
         End With

      Catch ex As Exception
         ' On failure the method returns an EXEC LogCriticalError call naming this method, so the
         ' caller still has a statement to execute.
         sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try

      Return sSql

   End Function 'GetSQL_Insert_ProductWebsite

   ''' <summary>
   ''' Rewrites both link columns of the row chosen by ID. ID 5, ProductID 12 and WebsiteID 3 give
   ''' SET [ProductID] = 12, [WebsiteID] = 3 WHERE [ID] = 5.
   ''' </summary>
   Public Shared Function GetSQL_Update_ProductWebsite(ByVal typProductWebsite As cls_ProductWebsite, ByVal typConnection As IConnectionVars) As String

      Dim sSql As String = ""

      Try
         With typProductWebsite
            sSql = " UPDATE [ProductWebsite] "
            sSql += " SET "
            sSql += "  [ProductID] = " & .ProductID
            sSql += ", [WebsiteID] = " & .WebsiteID
            sSql += " WHERE "
            sSql += " [ID] "
            sSql += " = "
            sSql += CStr(.ID)
         End With
      Catch ex As Exception
         sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try

      Return sSql

   End Function 'GetSQL_Update_ProductWebsite

   ''' <summary>
   ''' Produces a delete keyed only on ID; ID 5 gives DELETE [ProductWebsite] WHERE [ID] = 5.
   ''' </summary>
   Public Shared Function GetSQL_Delete_ProductWebsite(ByVal typProductWebsite As cls_ProductWebsite, ByVal typConnection As IConnectionVars) As String
      Dim sSql As String = ""
      Try
         sSql = " DELETE [ProductWebsite] "
         sSql += " WHERE "
         sSql += " [ID] = " & typProductWebsite.ID
      Catch ex As Exception
         sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try
      Return sSql
   End Function 'GetSQL_Delete_ProductWebsite

   ''' <summary>
   ''' sCondition is appended right after the table name with no separator or keyword added. It must
   ''' therefore bring its own leading space and WHERE or ORDER BY. The empty default selects every
   ''' row.
   ''' </summary>
   Public Shared Function GetSQL_ProductWebsite(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

      Dim sSql As String = ""

      Try
         sSql = " SELECT "
         sSql += "  [ID] "
         sSql += ", [ProductID] "
         sSql += ", [WebsiteID] "
         sSql += " FROM [ProductWebsite] "
         sSql += sCondition

      Catch ex As Exception
         sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try

      Return sSql

   End Function 'GetSQL_ProductWebsite

#End Region

#Region "Methods"

   ' Get Methods
   Public Shared Function GetProductWebsite(ByVal lProductWebsiteID As Long, ByVal typConnection As IConnectionVars) As cls_ProductWebsite

      ' The new object is only the fallback if the call below throws; otherwise the string
      ' overload's result replaces it.
      Dim typProductWebsite As New cls_ProductWebsite

      Try
         ' Wraps the numeric ID into a WHERE clause so the lookup runs through the clause-based
         ' overload.
         typProductWebsite = GetProductWebsite(" WHERE [ID] = " & lProductWebsiteID, typConnection)

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try

      Return typProductWebsite

   End Function 'GetProductWebsite

   ''' <summary>
   ''' When the clause matches several rows, only the first row of the result comes back. No match
   ''' and a caught error both return a new cls_ProductWebsite, so the two cases look the same to
   ''' the caller.
   ''' </summary>
   Public Shared Function GetProductWebsite(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_ProductWebsite

      Dim lstProductWebsites As New List(Of cls_ProductWebsite)

      Try
         Dim sSql As String = ""
         sSql = GetSQL_ProductWebsite(typConnection, sSearchClause)
         lstProductWebsites = Populate_ProductWebsiteList(typConnection.dbcConnector.GetDataSet(sSql), typConnection)
         If lstProductWebsites.Count > 0 Then
            Return lstProductWebsites(0)
         Else
            Return New cls_ProductWebsite
         End If

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try

      Return New cls_ProductWebsite

   End Function 'GetProductWebsite

   ''' <summary>
   ''' Returns every row matched by the clause; after an exception it returns whatever list existed
   ''' at that point.
   ''' </summary>
   Public Shared Function GetProductWebsiteList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_ProductWebsite)

      Dim lstProductWebsites As New List(Of cls_ProductWebsite)

      Try
         Dim sSql As String = ""
         sSql = GetSQL_ProductWebsite(typConnection, sSearchClause)
         lstProductWebsites = Populate_ProductWebsiteList(typConnection.dbcConnector.GetDataSet(sSql), typConnection)

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try

      Return lstProductWebsites

   End Function 'GetProductWebsiteList

#End Region

End Class
