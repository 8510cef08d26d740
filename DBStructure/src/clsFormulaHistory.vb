' Builds SQL text for reading, inserting, updating and deleting rows of the
' VALLATRO_FormulaHistory table, and copies one result row into a cls_VALLATRO_FormulaHistory
' object. The two GetVALLATRO_FormulaHistory overloads chain the others: an ID becomes a WHERE
' clause, the clause is added to the SELECT text, the connector runs it, and Populate reads row 0.
' Each method sends errors to the connection's handler instead of raising them. On failure, the
' readers return a new, unfilled object, and the SQL builders return an EXEC LogCriticalError call
' naming the method.
Option Strict Off
Option Explicit On
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsFormulaHistory
	
''' <summary>
''' Only a False result from DatasetIsEmpty reads row lRow of table 0. Other reports the connector's
''' stored exception. True matches no case, so an empty result gives back a default object. If a
''' column conversion fails, the exception is caught and the partly filled object is returned.
''' </summary>
Public Shared Function Populate_VALLATRO_FormulaHistory(dtsDataset As DataSet, typConnection As IConnectionVars, Optional lRow As Long = 0) As cls_VALLATRO_FormulaHistory
Dim typVALLATRO_FormulaHistory As New cls_VALLATRO_FormulaHistory

Try

       Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
           Case TrueFalseErrorType.Other
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
           Case TrueFalseErrorType.False

               With dtsDataset.Tables(0).Rows(lRow)

                   typVALLATRO_FormulaHistory.ID = .Item("ID")
                   ' LogWhen is the only column checked for DBNull, so a null there leaves the
                   ' property at its default.
                   If Not IsDBNull(.Item("LogWhen")) Then typVALLATRO_FormulaHistory.LogWhen = .Item("LogWhen")
                   typVALLATRO_FormulaHistory.Action = .Item("Action")
                   typVALLATRO_FormulaHistory.UserID = .Item("UserID")
                   typVALLATRO_FormulaHistory.FormulaID = .Item("FormulaID")

               End With

       End Select

   Catch exc As Exception
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exc, vbCritical)
   End Try

   Populate_VALLATRO_FormulaHistory = typVALLATRO_FormulaHistory

End Function
	
	
Public Shared Function GetSQL_Insert_VALLATRO_FormulaHistory(typVALLATRO_FormulaHistory As cls_VALLATRO_FormulaHistory, typConnection As IConnectionVars) As String

   Dim sSQL As String = ""

   Try
       With typVALLATRO_FormulaHistory

           ' ID is left out of the column list, so the database must supply it. Action, UserID and
           ' FormulaID are appended unquoted. For example, Action 3, UserID 7 and FormulaID 12 end
           ' with "VALUES (  <date>, 3, 7, 12 )".
           sSQL = " INSERT INTO [VALLATRO_FormulaHistory] "
           sSQL = sSQL & " ( "
           sSQL = sSQL & "  [LogWhen] "
           sSQL = sSQL & ", [Action] "
           sSQL = sSQL & ", [UserID] "
           sSQL = sSQL & ", [FormulaID] "
           sSQL = sSQL & " ) "
           sSQL = sSQL & " VALUES "
           sSQL = sSQL & " ( "
           sSQL = sSQL & "  " & typConnection.dbcConnector.Date2SQL(.LogWhen)
           sSQL = sSQL & ", " & .Action
           sSQL = sSQL & ", " & .UserID
           sSQL = sSQL & ", " & .FormulaID
           sSQL = sSQL & " ) "

       End With

   Catch ex As Exception
       ' A caller that runs this string executes the EXEC text instead of an INSERT.
       sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
   End Try

   GetSQL_Insert_VALLATRO_FormulaHistory = sSQL

End Function
	
Public Shared Function GetSQL_Update_VALLATRO_FormulaHistory(typVALLATRO_FormulaHistory As cls_VALLATRO_FormulaHistory, typConnection As IConnectionVars) As String

   Dim sSQL As String = ""

   Try

       With typVALLATRO_FormulaHistory

           ' Every non-key column is overwritten, and the row is matched only on .ID.
           sSQL = " UPDATE [VALLATRO_FormulaHistory] "
           sSQL = sSQL & " SET "
           sSQL = sSQL & "  [LogWhen] = " & typConnection.dbcConnector.Date2SQL(.LogWhen)
           sSQL = sSQL & ", [Action] = " & .Action
           sSQL = sSQL & ", [UserID] = " & .UserID
           sSQL = sSQL & ", [FormulaID] = " & .FormulaID
           sSQL = sSQL & " WHERE "
           sSQL = sSQL & " [ID] "
           sSQL = sSQL & " = "
           sSQL = sSQL & .ID

       End With

   Catch ex As Exception
       sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
   End Try

   GetSQL_Update_VALLATRO_FormulaHistory = sSQL

End Function
	
Public Shared Function GetSQL_Delete_VALLATRO_FormulaHistory(typVALLATRO_FormulaHistory As cls_VALLATRO_FormulaHistory, typConnection As IConnectionVars) As String

   Dim sSQL As String = ""

   Try

       ' Only the object's ID is read, so an unsaved object's default ID decides which rows are
       ' deleted.
       sSQL = " DELETE [VALLATRO_FormulaHistory] "
       sSQL = sSQL & " WHERE "
       sSQL = sSQL & " [ID] = " & typVALLATRO_FormulaHistory.ID

   Catch ex As Exception
       sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
   End Try

   GetSQL_Delete_VALLATRO_FormulaHistory = sSQL

End Function
	
''' <summary>
''' sCondition is appended right after the table name without a separator, so it must start with a
''' space, for example " WHERE [ID] = 5". An empty condition selects every row.
''' </summary>
Public Shared Function GetSQL_VALLATRO_FormulaHistory(typConnection As IConnectionVars, Optional sCondition As String = "") As String

   Dim sSQL As String = ""

   Try

       sSQL = " SELECT "
       sSQL = sSQL & "  [ID] "
       sSQL = sSQL & ", [LogWhen] "
       sSQL = sSQL & ", [Action] "
       sSQL = sSQL & ", [UserID] "
       sSQL = sSQL & ", [FormulaID] "
       sSQL = sSQL & " FROM [VALLATRO_FormulaHistory] "
       sSQL = sSQL & sCondition

   Catch ex As Exception
       sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
   End Try

   GetSQL_VALLATRO_FormulaHistory = sSQL

End Function
	
Public Shared Function GetVALLATRO_FormulaHistory(lVALLATRO_FormulaHistoryID As Long, typConnection As IConnectionVars) As cls_VALLATRO_FormulaHistory

   Dim typVALLATRO_FormulaHistory As New cls_VALLATRO_FormulaHistory

   Try
       ' The concatenation produces a String, so this calls the clause overload below, not this
       ' method again. ID 5 becomes " WHERE [ID] = 5".
       typVALLATRO_FormulaHistory = GetVALLATRO_FormulaHistory(" WHERE [ID] = " & lVALLATRO_FormulaHistoryID, typConnection)

   Catch ex As Exception
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
   End Try

   GetVALLATRO_FormulaHistory = typVALLATRO_FormulaHistory

End Function
	
Public Shared Function GetVALLATRO_FormulaHistory(sSearchClause As String, typConnection As IConnectionVars) As cls_VALLATRO_FormulaHistory

   Dim typVALLATRO_FormulaHistory As New cls_VALLATRO_FormulaHistory

   Try

       Dim sSQL As String = ""
       sSQL = GetSQL_VALLATRO_FormulaHistory(typConnection, sSearchClause)
       ' Populate uses its default row 0, so when the clause matches several rows, only the first
       ' one in the returned order is loaded.
       typVALLATRO_FormulaHistory = Populate_VALLATRO_FormulaHistory(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

   Catch ex As Exception
       typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
   End Try

   GetVALLATRO_FormulaHistory = typVALLATRO_FormulaHistory

End Function
End Class
