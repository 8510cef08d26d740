' Keeps per-language product text (code, descriptions, shipping description and notes) in
' Product_ML, one row per ProductID and language. Update_Product_ML asks IsExist_Product_ML
' whether a row exists for the current language, then executes the UPDATE or INSERT text from the
' matching builder. The language always comes from
' typConnection.chlHandler.Language.CurrentLanguageID, so text is saved under the session's
' current language. Text fields go through the connector's Str2SQL, while the IDs are concatenated
' directly.
Option Explicit On

Imports System.Data.OleDb
Imports LANTAVIA.Entities, LANTAVIA.Interfaces

Public Class clsProduct_ML

#Region "SQL"
   ''' <summary>
   ''' An empty Code is reported and an empty string is returned instead of SQL. The product's own
   ''' ID is written into the ProductID column, and Product_ML's ID column is not supplied.
   ''' </summary>
   Public Shared Function GetSQL_Insert_Product_ML(ByVal typProduct As cls_Product, ByVal typConnection As IConnectionVars) As String
      Dim sSql As String = ""
      Try
         With typProduct
            If .Code = "" Then
               typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
               Return sSql
            End If

            sSql = " INSERT INTO [Product_ML] "
            sSql += " ( "
            sSql += "  [ProductID] "
            sSql += ", [Code] "
            sSql += ", [LongDescription] "
            sSql += ", [ShortDescription] "
            sSql += ", [DGShippingDesc] "
            sSql += ", [Notes] "
            sSql += ", [LanguageID] "
            sSql += " ) "
            sSql += " VALUES "
            sSql += " ( "
            sSql += "  " & .ID
            sSql += ", " & typConnection.dbcConnector.Str2SQL(.Code)
            sSql += ", " & typConnection.dbcConnector.Str2SQL(.LongDescription)
            sSql += ", " & typConnection.dbcConnector.Str2SQL(.ShortDescription)
            sSql += ", " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
            sSql += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
            sSql += ", " & typConnection.chlHandler.Language.CurrentLanguageID
            sSql += " ) "
         End With
      Catch ex As Exception
         sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try

      Return sSql

   End Function 'GetSQL_Insert_Product_ML

   ''' <summary>
   ''' Finds the row by ProductID and current language and also writes those two key columns again
   ''' with the same values. An empty Code returns an empty string, as in the insert builder.
   ''' </summary>
   Public Shared Function GetSQL_Update_Product_ML(ByVal typProduct As cls_Product, ByVal typConnection As IConnectionVars) As String
      Dim sSql As String = ""
      Try
         With typProduct
            If .Code = "" Then
               typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
               Return sSql
            End If

            sSql = " UPDATE [Product_ML] "
            sSql += " SET "
            sSql += " [ProductID] = " & .ID & ", "
            sSql += " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code) & ", "
            sSql += " [LongDescription] = " & typConnection.dbcConnector.Str2SQL(.LongDescription) & ", "
            sSql += " [ShortDescription] = " & typConnection.dbcConnector.Str2SQL(.ShortDescription) & ", "
            sSql += " [DGShippingDesc] = " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc) & ", "
            sSql += " [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & ", "
            sSql += " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " "
            sSql += " WHERE "
            sSql += " [ProductID] "
            sSql += " = "
            sSql += "" & .ID
            sSql += " AND [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
         End With
      Catch ex As Exception
         sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try

      Return sSql

   End Function 'GetSQL_Update_Product_ML

   ''' <summary>
   ''' sCondition is appended verbatim after FROM [Product_ML]; it needs its own leading space and
   ''' WHERE.
   ''' </summary>
   Public Shared Function GetSQL_Product_ML(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

      Dim sSql As String = ""

      Try
         sSql = " SELECT "
         sSql += "  [ID] "
         sSql += ", [ProductID] "
         sSql += ", [Code] "
         sSql += ", [LongDescription] "
         sSql += ", [ShortDescription] "
         sSql += ", [DGShippingDesc] "
         sSql += ", [Notes] "
         sSql += ", [LanguageID] "
         sSql += " FROM [Product_ML] "
         sSql += sCondition

      Catch ex As Exception
         sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try

      Return sSql

   End Function 'GetSQL_Product_ML
#End Region

#Region "Methods"
   ''' <summary>
   ''' Chooses UPDATE or INSERT for the current language, then executes it with no BeginTransaction
   ''' or CommitTransaction of its own. If Code is empty, the builder's empty string is still passed
   ''' to ExecTransaction.
   ''' </summary>
   Public Shared Function Update_Product_ML(ByVal typProduct As cls_Product, ByVal typConnection As IConnectionVars) As Boolean

      Dim blnResult As Boolean = False

      Try
         Dim sSql As String = ""

         If IsExist_Product_ML(typProduct.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) = True Then
            sSql = GetSQL_Update_Product_ML(typProduct, typConnection)
         Else
            sSql = GetSQL_Insert_Product_ML(typProduct, typConnection)
         End If

         If typConnection.dbcConnector.ExecTransaction(sSql) = True Then
            blnResult = True
         Else
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
         End If

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
      End Try

      Return blnResult

   End Function

   ''' <summary>
   ''' Maps DatasetIsEmpty in reverse: False (rows found) returns True, and True (no rows) returns
   ''' False. Unknown is reported, then Exit Try falls through to blnResult, which is still False.
   ''' So a query failure reads as "not found", and Update_Product_ML would then choose the INSERT
   ''' builder.
   ''' </summary>
   Public Shared Function IsExist_Product_ML(ByVal lProductID As Long, ByVal iLanguageID As Integer, typConnection As IConnectionVars) As Boolean

      Dim blnResult As Boolean = False

      Try
         Dim sSql As String = ""
         sSql = GetSQL_Product_ML(typConnection, " WHERE [ProductID] = " & lProductID & " AND [LanguageID] = " & iLanguageID)

         Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSql)
         Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Case LANTAVIA.Enums.TrueFalseErrorType.Unknown
               typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
               Exit Try
            Case LANTAVIA.Enums.TrueFalseErrorType.False
               Return True
            Case LANTAVIA.Enums.TrueFalseErrorType.True
               Return False
         End Select

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
         Return False
      End Try

      Return blnResult

   End Function

#End Region

End Class
