' Maintains the language-specific Code and Description of a delivery run in DeliveryRun_ML, with
' one row per run and language. The language is always the connection's current language.
' Update_DeliveryRun_ML uses IsExist_DeliveryRun_ML to choose between the UPDATE and INSERT
' builders, then runs the result through ExecTransaction. Failures are reported through chlHandler
' and surface as False.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces


Public Class clsDeliveryRun_ML

   ''' <summary>
   ''' Inserts a row for the current language. Code and Description pass through Str2SQL, while the
   ''' run ID and language ID are concatenated as numbers.
   ''' </summary>
   Public Shared Function GetSQL_Insert_DeliveryRun_ML(ByVal typDeliveryRun As cls_DeliveryRun, typConnection As IConnectionVars) As String
      GetSQL_Insert_DeliveryRun_ML = ""
      Try
         With typDeliveryRun
            GetSQL_Insert_DeliveryRun_ML = " INSERT INTO [DeliveryRun_ML] "
            GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & " ( "
            GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & "  [Code] "
            GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & ", [Description] "
            GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & ", [DeliveryRunID] "
            GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & ", [LanguageID] "
            GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & " ) "
            GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & " VALUES "
            GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & " ( "
            GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & "  " & typConnection.dbcConnector.Str2SQL(.Code)
            GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & ", " & typConnection.dbcConnector.Str2SQL(.Description)
            GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & ", " & .ID
            GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & ", " & typConnection.chlHandler.Language.CurrentLanguageID
            GetSQL_Insert_DeliveryRun_ML = GetSQL_Insert_DeliveryRun_ML & " ) "
         End With
      Catch ex As Exception
         ' On an exception the returned text executes LogCriticalError with this method's name, so
         ' running it logs rather than inserts.
         GetSQL_Insert_DeliveryRun_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function


   ''' <summary>
   ''' Changes only Code and Description of the row matching both the run ID and the current
   ''' language. Rows for other languages are left untouched.
   ''' </summary>
   Public Shared Function GetSQL_Update_DeliveryRun_ML(ByVal typDeliveryRun As cls_DeliveryRun, typConnection As IConnectionVars) As String
      GetSQL_Update_DeliveryRun_ML = ""
      Try
         With typDeliveryRun
            GetSQL_Update_DeliveryRun_ML = " UPDATE [DeliveryRun_ML] "
            GetSQL_Update_DeliveryRun_ML = GetSQL_Update_DeliveryRun_ML & " SET "
            GetSQL_Update_DeliveryRun_ML = GetSQL_Update_DeliveryRun_ML & "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
            GetSQL_Update_DeliveryRun_ML = GetSQL_Update_DeliveryRun_ML & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
            GetSQL_Update_DeliveryRun_ML = GetSQL_Update_DeliveryRun_ML & " WHERE "
            GetSQL_Update_DeliveryRun_ML = GetSQL_Update_DeliveryRun_ML & " [DeliveryRunID] "
            GetSQL_Update_DeliveryRun_ML = GetSQL_Update_DeliveryRun_ML & " = "
            GetSQL_Update_DeliveryRun_ML = GetSQL_Update_DeliveryRun_ML & .ID
            GetSQL_Update_DeliveryRun_ML = GetSQL_Update_DeliveryRun_ML & " AND [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
         End With
      Catch ex As Exception
         GetSQL_Update_DeliveryRun_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function

   ''' <summary>
   ''' sCondition is appended directly after the FROM clause, so it must start with a space and its
   ''' own WHERE.
   ''' </summary>
   Public Shared Function GetSQL_DeliveryRun_ML(ByVal sCondition As String, typConnection As IConnectionVars) As String
      GetSQL_DeliveryRun_ML = ""
      Try
         GetSQL_DeliveryRun_ML = " SELECT "
         GetSQL_DeliveryRun_ML = GetSQL_DeliveryRun_ML & "  [ID] "
         GetSQL_DeliveryRun_ML = GetSQL_DeliveryRun_ML & ", [Code] "
         GetSQL_DeliveryRun_ML = GetSQL_DeliveryRun_ML & ", [Description] "
         GetSQL_DeliveryRun_ML = GetSQL_DeliveryRun_ML & ", [DeliveryRunID] "
         GetSQL_DeliveryRun_ML = GetSQL_DeliveryRun_ML & ", [LanguageID] "
         GetSQL_DeliveryRun_ML = GetSQL_DeliveryRun_ML & " FROM [DeliveryRun_ML] "
         GetSQL_DeliveryRun_ML = GetSQL_DeliveryRun_ML & sCondition
      Catch ex As Exception
         GetSQL_DeliveryRun_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function


   ''' <summary>
   ''' Acts as an upsert for the current language. It updates the row if one exists and inserts it
   ''' otherwise, returning True only when ExecTransaction succeeds.
   ''' </summary>
   Public Shared Function Update_DeliveryRun_ML(ByVal typDeliveryRun As cls_DeliveryRun, typConnection As IConnectionVars) As Boolean
      Update_DeliveryRun_ML = False

      Try
         Dim strSQL As String = ""

         ' The existence check and the update both use CurrentLanguageID, so a language change
         ' between the two calls would make them target different rows.
         If IsExist_DeliveryRun_ML(typDeliveryRun.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
            strSQL = GetSQL_Update_DeliveryRun_ML(typDeliveryRun, typConnection)
         Else
            strSQL = GetSQL_Insert_DeliveryRun_ML(typDeliveryRun, typConnection)
         End If
         If typConnection.dbcConnector.ExecTransaction(strSQL) Then
            Update_DeliveryRun_ML = True
         Else
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function

   ''' <summary>
   ''' Returns True only when the lookup returns at least one row. Both an empty result and a query
   ''' error give False.
   ''' </summary>
   Public Shared Function IsExist_DeliveryRun_ML(ByVal lDeliveryRunID As Long, ByVal iLanguageID As Integer, ByVal typConnection As IConnectionVars) As Boolean
      IsExist_DeliveryRun_ML = False

      Try
         Dim strSQL As String = ""

         strSQL = GetSQL_DeliveryRun_ML(" WHERE [DeliveryRunID] = " & lDeliveryRunID & " AND [LanguageID] = " & iLanguageID, typConnection)
         Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
         ' DatasetIsEmpty reports emptiness, so its False case means rows were found.
         Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
            ' A query error is reported and counts as not found. Update_DeliveryRun_ML then falls
            ' back to building an INSERT.
            Case TrueFalseErrorType.Error
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
               IsExist_DeliveryRun_ML = False
            Case TrueFalseErrorType.False
               IsExist_DeliveryRun_ML = True
            Case TrueFalseErrorType.True
               IsExist_DeliveryRun_ML = False
         End Select
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function
End Class
