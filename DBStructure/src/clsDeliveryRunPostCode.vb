' Builds and runs the SQL that reads and writes the post codes and suburbs assigned to a delivery
' run, and maps result rows onto cls_DeliveryRunPostCode objects. Each GetSQL_ method only builds
' a statement string. Insert, Update and SaveDeliveryRunPostCodes hand those strings to the
' connector. SaveDeliveryRunPostCodes replaces a run's whole post-code list: it deletes every row
' for the run, then inserts one row per item in the run's collection. Errors are reported through
' the connection's chlHandler rather than thrown, so callers learn of failure only from a False
' result, a partly filled object or a LogCriticalError statement.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CommonLibrary

Public Class clsDeliveryRunPostCode
   ''' <summary>
   ''' Copies row iRow of the view into a new object. The object is returned even on failure, so
   ''' callers cannot tell a missing row from an empty one.
   ''' </summary>
   Public Shared Function Populate_DeliveryRunPostCode(ByVal dtvLines As DataView, ByVal iRow As Integer, ByVal typConnection As IConnectionVars) As cls_DeliveryRunPostCode
      Populate_DeliveryRunPostCode = New cls_DeliveryRunPostCode

      Try
         ' A missing view or table is reported using the connector's last error, and the object is
         ' returned with its default values.
         If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
         ElseIf dtvLines.Count > iRow Then
            With dtvLines(iRow)
               ' ID and DeliveryRunID are assigned straight from the column values. PostCode and
               ' Suburb go through ToString, so a DBNull there becomes an empty string instead of
               ' failing.
               Populate_DeliveryRunPostCode.ID = .Item("ID")
               Populate_DeliveryRunPostCode.DeliveryRunID = .Item("DeliveryRunID")
               Populate_DeliveryRunPostCode.PostCode = .Item("PostCode").ToString
               Populate_DeliveryRunPostCode.Suburb = .Item("Suburb").ToString
            End With
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function


   ''' <summary>
   ''' Issues an UPDATE keyed on the object's ID through ExecSQL. It returns the connector's result,
   ''' or False after any exception.
   ''' </summary>
   Public Shared Function UpdateDeliveryRunPostCode(ByVal typDeliveryRunPostCode As cls_DeliveryRunPostCode, ByVal typConnection As IConnectionVars) As Boolean
      UpdateDeliveryRunPostCode = False

      Try
         Dim strSQL As String = ""
         strSQL = GetSQL_Update_DeliveryRunPostCode(typDeliveryRunPostCode, typConnection)

         UpdateDeliveryRunPostCode = typConnection.dbcConnector.ExecSQL(strSQL)
         ' A False from ExecSQL is reported with the connector's stored exception. An exception
         ' thrown while building or running the statement goes to the Catch instead.
         If Not UpdateDeliveryRunPostCode Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function

   ''' <summary>
   ''' Mirrors UpdateDeliveryRunPostCode but issues an INSERT. It uses ExecSQL, whereas
   ''' SaveDeliveryRunPostCodes runs the same statement through ExecTransaction.
   ''' </summary>
   Public Shared Function InsertDeliveryRunPostCode(ByVal typDeliveryRunPostCode As cls_DeliveryRunPostCode, ByVal typConnection As IConnectionVars) As Boolean
      InsertDeliveryRunPostCode = False

      Try
         Dim strSQL As String = ""
         strSQL = GetSQL_Insert_DeliveryRunPostCode(typDeliveryRunPostCode, typConnection)

         InsertDeliveryRunPostCode = typConnection.dbcConnector.ExecSQL(strSQL)
         If Not InsertDeliveryRunPostCode Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function

   ''' <summary>
   ''' The ID column is not in the column list. Text values pass through Str2SQL, while
   ''' DeliveryRunID is concatenated as a number. For DeliveryRunID 5 the VALUES part starts "(  5,
   ''' ".
   ''' </summary>
   Public Shared Function GetSQL_Insert_DeliveryRunPostCode(ByVal typDeliveryRunPostCode As cls_DeliveryRunPostCode, typConnection As IConnectionVars) As String
      GetSQL_Insert_DeliveryRunPostCode = ""
      Try
         With typDeliveryRunPostCode
            GetSQL_Insert_DeliveryRunPostCode = " INSERT INTO [DeliveryRunPostCode] "
            GetSQL_Insert_DeliveryRunPostCode = GetSQL_Insert_DeliveryRunPostCode & " ( "
            GetSQL_Insert_DeliveryRunPostCode = GetSQL_Insert_DeliveryRunPostCode & "  [DeliveryRunID] "
            GetSQL_Insert_DeliveryRunPostCode = GetSQL_Insert_DeliveryRunPostCode & ", [PostCode] "
            GetSQL_Insert_DeliveryRunPostCode = GetSQL_Insert_DeliveryRunPostCode & ", [Suburb] "
            GetSQL_Insert_DeliveryRunPostCode = GetSQL_Insert_DeliveryRunPostCode & " ) "
            GetSQL_Insert_DeliveryRunPostCode = GetSQL_Insert_DeliveryRunPostCode & " VALUES "
            GetSQL_Insert_DeliveryRunPostCode = GetSQL_Insert_DeliveryRunPostCode & " ( "
            GetSQL_Insert_DeliveryRunPostCode = GetSQL_Insert_DeliveryRunPostCode & "  " & .DeliveryRunID
            GetSQL_Insert_DeliveryRunPostCode = GetSQL_Insert_DeliveryRunPostCode & ", " & typConnection.dbcConnector.Str2SQL(.PostCode)
            GetSQL_Insert_DeliveryRunPostCode = GetSQL_Insert_DeliveryRunPostCode & ", " & typConnection.dbcConnector.Str2SQL(.Suburb)
            GetSQL_Insert_DeliveryRunPostCode = GetSQL_Insert_DeliveryRunPostCode & " ) "
         End With
      Catch ex As Exception
         ' On an exception the caller receives a statement that executes LogCriticalError with
         ' this method's name, not an empty string.
         GetSQL_Insert_DeliveryRunPostCode = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function

   ''' <summary>
   ''' Rewrites every column except ID for the single row whose ID matches the object's ID.
   ''' </summary>
   Public Shared Function GetSQL_Update_DeliveryRunPostCode(ByVal typDeliveryRunPostCode As cls_DeliveryRunPostCode, typConnection As IConnectionVars) As String
      GetSQL_Update_DeliveryRunPostCode = ""
      Try
         With typDeliveryRunPostCode
            GetSQL_Update_DeliveryRunPostCode = " UPDATE [DeliveryRunPostCode] "
            GetSQL_Update_DeliveryRunPostCode = GetSQL_Update_DeliveryRunPostCode & " SET "
            GetSQL_Update_DeliveryRunPostCode = GetSQL_Update_DeliveryRunPostCode & "  [DeliveryRunID] = " & .DeliveryRunID
            GetSQL_Update_DeliveryRunPostCode = GetSQL_Update_DeliveryRunPostCode & ", [PostCode] = " & typConnection.dbcConnector.Str2SQL(.PostCode)
            GetSQL_Update_DeliveryRunPostCode = GetSQL_Update_DeliveryRunPostCode & ", [Suburb] = " & typConnection.dbcConnector.Str2SQL(.Suburb)
            GetSQL_Update_DeliveryRunPostCode = GetSQL_Update_DeliveryRunPostCode & " WHERE "
            GetSQL_Update_DeliveryRunPostCode = GetSQL_Update_DeliveryRunPostCode & " [ID] "
            GetSQL_Update_DeliveryRunPostCode = GetSQL_Update_DeliveryRunPostCode & " = "
            ' ID is concatenated as a number, so the statement ends " [ID]  = 7" for ID 7.
            GetSQL_Update_DeliveryRunPostCode = GetSQL_Update_DeliveryRunPostCode & .ID
         End With
      Catch ex As Exception
         GetSQL_Update_DeliveryRunPostCode = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function

   ''' <summary>
   ''' Removes every post-code row of one delivery run, not one row by ID. For lDeliveryRunID 12 it
   ''' builds " DELETE [DeliveryRunPostCode]  WHERE  [DeliveryRunID] = 12".
   ''' </summary>
   Public Shared Function GetSQL_Delete_DeliveryRunPostCode(ByVal lDeliveryRunID As Long, ByVal typConnection As IConnectionVars) As String
      GetSQL_Delete_DeliveryRunPostCode = ""
      Try
         GetSQL_Delete_DeliveryRunPostCode = " DELETE [DeliveryRunPostCode] "
         GetSQL_Delete_DeliveryRunPostCode = GetSQL_Delete_DeliveryRunPostCode & " WHERE "
         GetSQL_Delete_DeliveryRunPostCode = GetSQL_Delete_DeliveryRunPostCode & " [DeliveryRunID] = " & lDeliveryRunID
      Catch ex As Exception
         GetSQL_Delete_DeliveryRunPostCode = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function

   ''' <summary>
   ''' sCondition is appended verbatim after the FROM clause. It must therefore supply its own
   ''' leading space and keyword, such as " WHERE ..." or " ORDER BY ...". An empty string selects
   ''' every row.
   ''' </summary>
   Public Shared Function GetSQL_DeliveryRunPostCode(ByVal sCondition As String, typConnection As IConnectionVars) As String
      GetSQL_DeliveryRunPostCode = ""
      Try
         GetSQL_DeliveryRunPostCode = " SELECT "
         GetSQL_DeliveryRunPostCode = GetSQL_DeliveryRunPostCode & "  [ID] "
         GetSQL_DeliveryRunPostCode = GetSQL_DeliveryRunPostCode & ", [DeliveryRunID] "
         GetSQL_DeliveryRunPostCode = GetSQL_DeliveryRunPostCode & ", [PostCode] "
         GetSQL_DeliveryRunPostCode = GetSQL_DeliveryRunPostCode & ", [Suburb] "
         GetSQL_DeliveryRunPostCode = GetSQL_DeliveryRunPostCode & " FROM [DeliveryRunPostCode] "
         GetSQL_DeliveryRunPostCode = GetSQL_DeliveryRunPostCode & sCondition
      Catch ex As Exception
         GetSQL_DeliveryRunPostCode = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function
   ''' <summary>
   ''' Saves the run's post codes by replacing them. Any row not in
   ''' typDeliveryRun.DeliveryRunPostCodes disappears from the table.
   ''' </summary>
   Public Shared Function SaveDeliveryRunPostCodes(ByVal typDeliveryRun As cls_DeliveryRun, ByVal typConnection As IConnectionVars) As Boolean
      Dim blnOK As Boolean
      Dim sSQL As String

      Try
         sSQL = ""

         ' The delete has to run before the inserts. Otherwise the old rows for the run would
         ' remain alongside the new ones.
         sSQL = clsDeliveryRunPostCode.GetSQL_Delete_DeliveryRunPostCode(typDeliveryRun.ID, typConnection)

         blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
         ' If the delete fails, no inserts are attempted and False is returned. With an empty
         ' collection, the result is simply the delete's result.
         If blnOK Then
            For Each typDeliveryRunPostCode As cls_DeliveryRunPostCode In typDeliveryRun.DeliveryRunPostCodes
               ' Each item is stamped with the run's ID before its INSERT is built, so items that
               ' were created before the run had an ID still link to it.
               typDeliveryRunPostCode.DeliveryRunID = typDeliveryRun.ID
               sSQL = clsDeliveryRunPostCode.GetSQL_Insert_DeliveryRunPostCode(typDeliveryRunPostCode, typConnection)
               blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
               ' Stops at the first failed insert and returns False. The rows inserted before it
               ' were already sent.
               If Not blnOK Then
                  Exit For
               End If
            Next
         End If

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
         ' blnOK is forced to False here because an exception can occur after an earlier step had
         ' set it to True.
         blnOK = False
      End Try

      Return blnOK
   End Function
End Class
