' Converts rows of the WMS_PrincipalProdFieldDefault table into cls_WMS_PrincipalProdFieldDefault
' objects and back, building SQL text by string concatenation and running it through the connector
' held in IConnectionVars. Reading goes through GetSQL_WMS_PrincipalProdFieldDefault, then
' GetDataView, then Populate for each row, which is what LoadProductDefaults does for one
' principal. Writing uses the GetSQL_Insert and GetSQL_Update builders. Either one record is
' written inside its own transaction, or a principal's whole list is written in
' SavePrincipalProductDefaults, which calls ExecTransaction without beginning or committing a
' transaction itself. Errors go to chlHandler.Err_Handler instead of being thrown, so callers see
' False, an empty string or a blank object.
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

Public Class clsPrincipalProdFieldDefault

  ''' <summary>
  ''' Always returns a new object. Its fields stay at their defaults when the view is missing or
  ''' iRow is out of range; for example, Count 3 and iRow 3 give an empty object and report nothing.
  ''' Each column is cast with CType to Long, so a DBNull value throws, is reported, and a partly
  ''' filled object is returned.
  ''' </summary>
  Public Shared Function Populate_WMS_PrincipalProdFieldDefault(dtvLines As DataView, iRow As Integer, ByVal typConnection As IConnectionVars) As cls_WMS_PrincipalProdFieldDefault
    Populate_WMS_PrincipalProdFieldDefault = New cls_WMS_PrincipalProdFieldDefault
    Try
      If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
        ' There is no exception object on this path, so the connector's last stored error is
        ' passed to the handler.
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Exit Function
      End If
      If dtvLines.Count > iRow Then
        With dtvLines.Item(iRow)
          Populate_WMS_PrincipalProdFieldDefault.ID = CType(.Item("ID"), Long)
          Populate_WMS_PrincipalProdFieldDefault.PrincipalID = CType(.Item("PrincipalID"), Long)
          Populate_WMS_PrincipalProdFieldDefault.FieldID = CType(.Item("FieldID"), Long)
          Populate_WMS_PrincipalProdFieldDefault.ValueID = CType(.Item("ValueID"), Long)
          ' The column check lets a view that lacks FieldEnum still load; in that case _FieldEnum
          ' keeps its default.
          If dtvLines.Table.Columns.Contains("FieldEnum") Then
            Populate_WMS_PrincipalProdFieldDefault._FieldEnum = CType(.Item("FieldEnum"), ePrincipalProductDefaultFieldType)
          End If
        End With
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function


#Region " WMS_PrincipalProdFieldDefault "

  ''' <summary>
  ''' The result is True only if both the statement and the commit succeed. The WHERE clause uses
  ''' the object's ID, so ID must hold the row's existing key.
  ''' </summary>
  Public Shared Function UpdateWMS_PrincipalProdFieldDefault(ByVal typWMS_PrincipalProdFieldDefault As cls_WMS_PrincipalProdFieldDefault, ByVal typConnection As IConnectionVars) As Boolean
    UpdateWMS_PrincipalProdFieldDefault = False
    Try
      Dim sSQL As String = ""
      typConnection.dbcConnector.BeginTransaction()
      sSQL = GetSQL_Update_WMS_PrincipalProdFieldDefault(typWMS_PrincipalProdFieldDefault, typConnection)
      UpdateWMS_PrincipalProdFieldDefault = typConnection.dbcConnector.ExecTransaction(sSQL)
      If UpdateWMS_PrincipalProdFieldDefault Then
        UpdateWMS_PrincipalProdFieldDefault = typConnection.dbcConnector.CommitTransaction
      End If
      ' This branch covers a failed statement and also a failed commit, and rolls back in both
      ' cases.
      If Not UpdateWMS_PrincipalProdFieldDefault Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      ' An exception from building or running the SQL also rolls back, so the transaction begun
      ' above does not stay open.
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' ID is not part of the INSERT, so the database supplies the key. The object's ID is not updated
  ''' here, so it still reads as unsaved afterward.
  ''' </summary>
  Public Shared Function InsertWMS_PrincipalProdFieldDefault(ByVal typWMS_PrincipalProdFieldDefault As cls_WMS_PrincipalProdFieldDefault, ByVal typConnection As IConnectionVars) As Boolean
    InsertWMS_PrincipalProdFieldDefault = False
    Try
      Dim sSQL As String = ""
      typConnection.dbcConnector.BeginTransaction()
      sSQL = GetSQL_Insert_WMS_PrincipalProdFieldDefault(typWMS_PrincipalProdFieldDefault, typConnection)
      InsertWMS_PrincipalProdFieldDefault = typConnection.dbcConnector.ExecTransaction(sSQL)
      If InsertWMS_PrincipalProdFieldDefault Then
        InsertWMS_PrincipalProdFieldDefault = typConnection.dbcConnector.CommitTransaction
      End If
      If Not InsertWMS_PrincipalProdFieldDefault Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        ' The stored error is cleared once it has been reported, so a later call to
        ' GetErrorException does not report it again.
        typConnection.dbcConnector.ClearErrorException()
      End If
    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Values are appended as plain numbers. For example, PrincipalID 5, FieldID 12 and ValueID 40
  ''' give "INSERT INTO [WMS_PrincipalProdFieldDefault] ( [PrincipalID], [FieldID], [ValueID] )
  ''' VALUES ( 5, 12, 40 )". On failure it returns an empty string.
  ''' </summary>
  Public Shared Function GetSQL_Insert_WMS_PrincipalProdFieldDefault(ByVal typWMS_PrincipalProdFieldDefault As cls_WMS_PrincipalProdFieldDefault, ByVal typConnection As IConnectionVars) As String
    GetSQL_Insert_WMS_PrincipalProdFieldDefault = ""
    Try
      With typWMS_PrincipalProdFieldDefault
        GetSQL_Insert_WMS_PrincipalProdFieldDefault = " INSERT INTO [WMS_PrincipalProdFieldDefault] "
        GetSQL_Insert_WMS_PrincipalProdFieldDefault &= " ( "
        GetSQL_Insert_WMS_PrincipalProdFieldDefault &= "  [PrincipalID] "
        GetSQL_Insert_WMS_PrincipalProdFieldDefault &= ", [FieldID] "
        GetSQL_Insert_WMS_PrincipalProdFieldDefault &= ", [ValueID] "
        GetSQL_Insert_WMS_PrincipalProdFieldDefault &= " ) "
        GetSQL_Insert_WMS_PrincipalProdFieldDefault &= " VALUES "
        GetSQL_Insert_WMS_PrincipalProdFieldDefault &= " ( "
        GetSQL_Insert_WMS_PrincipalProdFieldDefault &= "  " & .PrincipalID
        GetSQL_Insert_WMS_PrincipalProdFieldDefault &= ", " & .FieldID
        GetSQL_Insert_WMS_PrincipalProdFieldDefault &= ", " & .ValueID
        GetSQL_Insert_WMS_PrincipalProdFieldDefault &= " ) "
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      GetSQL_Insert_WMS_PrincipalProdFieldDefault = ""
    End Try
  End Function

  ''' <summary>
  ''' The SET clause writes every column except ID, and ID is used only to pick the row. For
  ''' example, ID 7 ends the text with "WHERE [ID] = 7".
  ''' </summary>
  Public Shared Function GetSQL_Update_WMS_PrincipalProdFieldDefault(ByVal typWMS_PrincipalProdFieldDefault As cls_WMS_PrincipalProdFieldDefault, ByVal typConnection As IConnectionVars) As String
    GetSQL_Update_WMS_PrincipalProdFieldDefault = ""
    Try
      With typWMS_PrincipalProdFieldDefault
        GetSQL_Update_WMS_PrincipalProdFieldDefault = " UPDATE [WMS_PrincipalProdFieldDefault] "
        GetSQL_Update_WMS_PrincipalProdFieldDefault &= " SET "
        GetSQL_Update_WMS_PrincipalProdFieldDefault &= "  [PrincipalID] = " & .PrincipalID
        GetSQL_Update_WMS_PrincipalProdFieldDefault &= ", [FieldID] = " & .FieldID
        GetSQL_Update_WMS_PrincipalProdFieldDefault &= ", [ValueID] = " & .ValueID
        GetSQL_Update_WMS_PrincipalProdFieldDefault &= " WHERE "
        GetSQL_Update_WMS_PrincipalProdFieldDefault &= " [ID] "
        GetSQL_Update_WMS_PrincipalProdFieldDefault &= " = "
        GetSQL_Update_WMS_PrincipalProdFieldDefault &= .ID
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      GetSQL_Update_WMS_PrincipalProdFieldDefault = ""
    End Try
  End Function

  ''' <summary>
  ''' Only the ID is read from the object, so one statement removes exactly one row by its key.
  ''' </summary>
  Public Shared Function GetSQL_Delete_WMS_PrincipalProdFieldDefault(ByVal typWMS_PrincipalProdFieldDefault As cls_WMS_PrincipalProdFieldDefault, ByVal typConnection As IConnectionVars) As String
    GetSQL_Delete_WMS_PrincipalProdFieldDefault = ""
    Try
      GetSQL_Delete_WMS_PrincipalProdFieldDefault = " DELETE [WMS_PrincipalProdFieldDefault] "
      GetSQL_Delete_WMS_PrincipalProdFieldDefault &= " WHERE "
      GetSQL_Delete_WMS_PrincipalProdFieldDefault &= " [ID] = " & typWMS_PrincipalProdFieldDefault.ID
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      GetSQL_Delete_WMS_PrincipalProdFieldDefault = ""
    End Try
  End Function

  ''' <summary>
  ''' sCondition is appended directly after the join text, which already ends in a space. It must
  ''' therefore be a complete clause such as "WHERE PrincipalID = 3", the form LoadProductDefaults
  ''' passes. An empty condition selects every row.
  ''' </summary>
  Public Shared Function GetSQL_WMS_PrincipalProdFieldDefault(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
    GetSQL_WMS_PrincipalProdFieldDefault = ""
    Try
      GetSQL_WMS_PrincipalProdFieldDefault = " SELECT "
      GetSQL_WMS_PrincipalProdFieldDefault &= "  [WMS_PrincipalProdFieldDefault].[ID] "
      GetSQL_WMS_PrincipalProdFieldDefault &= ", [WMS_PrincipalProdFieldDefault].[PrincipalID] "
      GetSQL_WMS_PrincipalProdFieldDefault &= ", [WMS_PrincipalProdFieldDefault].[FieldID] "
      GetSQL_WMS_PrincipalProdFieldDefault &= ", [WMS_PrincipalProdFieldDefault].[ValueID] "
      ' NumField1 of the Param row whose ID matches FieldID is returned as FieldEnum, which
      ' Populate casts to ePrincipalProductDefaultFieldType. Because of the LEFT JOIN, a default
      ' with no matching Param row still comes back, with a NULL FieldEnum.
      GetSQL_WMS_PrincipalProdFieldDefault &= ", P_ProductField.NumField1 AS FieldEnum"
      GetSQL_WMS_PrincipalProdFieldDefault &= " FROM [WMS_PrincipalProdFieldDefault] "
      GetSQL_WMS_PrincipalProdFieldDefault &= " LEFT JOIN Param AS P_ProductField ON P_ProductField.ID = WMS_PrincipalProdFieldDefault.FieldID "
      GetSQL_WMS_PrincipalProdFieldDefault &= sCondition
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      GetSQL_WMS_PrincipalProdFieldDefault = ""
    End Try
  End Function

#End Region

  ''' <summary>
  ''' When the list is empty, every stored default for the principal is deleted. Otherwise each
  ''' entry is updated if ID &gt; 0 or inserted if not, and the method returns False at the first
  ''' statement that fails. Rows whose entries are not in a non-empty list are not touched here.
  ''' </summary>
  Public Shared Function SavePrincipalProductDefaults(ByVal typPrincipal As cls_WMS_Principal, ByVal typConnection As IConnectionVars) As Boolean
    Try
      Dim sSQL As String = ""
      Dim bSuccess As Boolean

      If typPrincipal.ProductDefaultValues.Count = 0 Then
        sSQL = "DELETE FROM WMS_PrincipalProdFieldDefault WHERE PrincipalID = " & typPrincipal.ID
        bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
      Else
        For Each defaultValue As cls_WMS_PrincipalProdFieldDefault In typPrincipal.ProductDefaultValues
          ' The principal's ID is copied onto each entry before the SQL is built, so new entries
          ' are stored against this principal whatever PrincipalID they held before.
          defaultValue.PrincipalID = typPrincipal.ID
          If defaultValue.ID > 0 Then
            sSQL = GetSQL_Update_WMS_PrincipalProdFieldDefault(defaultValue, typConnection)
          Else
            sSQL = GetSQL_Insert_WMS_PrincipalProdFieldDefault(defaultValue, typConnection)
          End If
          bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
          If Not bSuccess Then
            Return False
          End If
        Next
      End If
      ' For an empty list this is the result of the DELETE; otherwise it is the result of the last
      ' statement, which reaches here only if every statement succeeded.
      Return bSuccess
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' The list is cleared before the query runs, so it ends up empty when the query returns no rows
  ''' or no view.
  ''' </summary>
  Public Shared Sub LoadProductDefaults(ByVal typPrincpal As cls_WMS_Principal, ByVal typConnection As IConnectionVars)
    Try
      Dim sSQL As String = ""
      ' The condition names only PrincipalID, so the list holds all of this principal's defaults,
      ' each with FieldEnum from the Param join.
      sSQL = GetSQL_WMS_PrincipalProdFieldDefault(typConnection, "WHERE PrincipalID = " & typPrincpal.ID)
      Dim dtvProductDefaultData As DataView = typConnection.dbcConnector.GetDataView(sSQL)
      Dim defaultValue As cls_WMS_PrincipalProdFieldDefault
      typPrincpal.ProductDefaultValues.Clear()
      If Not dtvProductDefaultData Is Nothing Then
        If Not dtvProductDefaultData.Table Is Nothing Then
          For i As Integer = 0 To (dtvProductDefaultData.Count - 1)
            ' i always lies below Count here, so Populate fills every column. Rows are added in
            ' the order the query returns them.
            defaultValue = Populate_WMS_PrincipalProdFieldDefault(dtvProductDefaultData, i, typConnection)
            typPrincpal.ProductDefaultValues.Add(defaultValue)
          Next
        End If
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub
End Class
