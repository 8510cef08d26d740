''' <summary>
''' Reads and writes rows of the PickMethodPriority table, each tying a pick method, its enum value
''' and a ranking to a principal. Each statement is built as a string by a GetSQL_ function and run
''' through typConnection.dbcConnector, and the single-record reader hands the fetched DataSet to
''' Populate_PickMethodPriority, which copies one row into an entity. SavePickMethodPriorities
''' replaces a principal's whole set by joining one delete and one insert per entry into a single
''' batch. Exceptions are caught and passed to typConnection.chlHandler.Err_Handler, after which the
''' functions fall back to a default entity, False or Nothing.
''' </summary>
Public Class clsPickMethodPriority


 ''' <summary>
 ''' Copies row lRow of the first table into a new entity, but only when DatasetIsEmpty returns
 ''' None; any other non-error result returns the freshly constructed entity untouched, which is how
 ''' callers see "not found".
 ''' </summary>
 Public Shared Function Populate_PickMethodPriority(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_PickMethodPriority
  Dim typReturn As New LANTAVIA.Entities.cls_PickMethodPriority
  Dim et As LANTAVIA.Enums.TrueFalseErrorType
  Try
    ' DatasetIsEmpty is asked first so a DataSet the connector flagged as failed is reported with
    ' the connector's own stored exception instead of failing on Tables(0).
    et = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
    If et <> LANTAVIA.Enums.TrueFalseErrorType.ErrorEncountered Then
      If et = LANTAVIA.Enums.TrueFalseErrorType.None Then
        ' An lRow past the last row throws here and lands in the Catch, so the caller still gets
        ' an entity with whatever fields were copied before the failure.
        With dtsDataset.Tables(0).Rows(lRow)
          typReturn.ID = .Item("ID")
          typReturn.PickMethodID = .Item("PickMethodID")
          typReturn.PickMethodEnum = .Item("PickMethodEnum")
          typReturn.Ranking = .Item("Ranking")
          typReturn.PrincipalID = .Item("PrincipalID")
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
 ''' Runs the UPDATE from GetSQL_Update_PickMethodPriority directly with ExecSQL, outside any
 ''' explicit transaction, and returns ExecSQL's Boolean.
 ''' </summary>
 Public Shared Function UpdatePickMethodPriority(ByVal typPickMethodPriority As LANTAVIA.Entities.cls_PickMethodPriority, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
  UpdatePickMethodPriority = False
  Try
    Dim sSql = GetSQL_Update_PickMethodPriority(typPickMethodPriority, typConnection)
    UpdatePickMethodPriority = typConnection.dbcConnector.ExecSQL(sSql)
    ' A False from ExecSQL means the connector holds the failure, so its stored exception is what
    ' gets reported.
    If UpdatePickMethodPriority = False Then    
     typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, 
                                           typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
    End If
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
  End Try
  Return UpdatePickMethodPriority
 End Function

 ''' <summary>
 ''' Same shape as UpdatePickMethodPriority but with the INSERT text; the new row's ID is not read
 ''' back into the entity.
 ''' </summary>
 Public Shared Function InsertPickMethodPriority(ByVal typPickMethodPriority As LANTAVIA.Entities.cls_PickMethodPriority, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
  InsertPickMethodPriority = False
  Try
    Dim sSql = GetSQL_Insert_PickMethodPriority(typPickMethodPriority, typConnection)
    InsertPickMethodPriority = typConnection.dbcConnector.ExecSQL(sSql)
    If InsertPickMethodPriority = False Then
     typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
    End If
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
  End Try
  Return InsertPickMethodPriority
 End Function
    
 ''' <summary>
 ''' The ID column is left out, so the database supplies it. Values are joined without quotes, so
 ''' the four properties must render as plain numbers; for PickMethodID 3, PickMethodEnum 2, Ranking
 ''' 1 and PrincipalID 7 the values part reads "( 3, 2, 1, 7 )".
 ''' </summary>
 Public Shared Function GetSQL_Insert_PickMethodPriority(ByVal typPickMethodPriority As LANTAVIA.Entities.cls_PickMethodPriority, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
 Dim sSql As String = ""
  Try
    With typPickMethodPriority
      ' The leading space matters: SavePickMethodPriorities appends several of these strings end
      ' to end and relies on it to separate the statements.
      sSql = " INSERT INTO [PickMethodPriority] "
      sSql += " ( "
      sSql += "  [PickMethodID] "
      sSql += ", [PickMethodEnum] "
      sSql += ", [Ranking] "
      sSql += ", [PrincipalID] "
      sSql += " ) "
      sSql += " VALUES "
      sSql += " ( "
      sSql += "  " & .PickMethodID
      sSql += ", " & .PickMethodEnum
      sSql += ", " & .Ranking
      sSql += ", " & .PrincipalID
      sSql += " ) "
    End With
  Catch ex As Exception
    ' On failure the returned text becomes a call to LogCriticalError with this method's name, so
    ' a caller that executes the string logs the failure instead of running a half-built insert.
    sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSql
 End Function
    
 ''' <summary>
 ''' Overwrites all four data columns of the row whose ID equals the entity's ID; an entity with ID
 ''' 0 produces "WHERE [ID] = 0".
 ''' </summary>
 Public Shared Function GetSQL_Update_PickMethodPriority(ByVal typPickMethodPriority As LANTAVIA.Entities.cls_PickMethodPriority, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
 Dim sSql As String = ""
  Try
    With typPickMethodPriority
      sSql = " UPDATE [PickMethodPriority] "
      sSql += " SET "
      sSql += "  [PickMethodID] = " & .PickMethodID
      sSql += ", [PickMethodEnum] = " & .PickMethodEnum
      sSql += ", [Ranking] = " & .Ranking
      sSql += ", [PrincipalID] = " & .PrincipalID
      sSql += " WHERE "
      sSql += " [ID] "
      sSql += " = "
      sSql &= .ID
    End With
  Catch ex As Exception
    sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSql
 End Function
     
 ''' <summary>
 ''' Builds the list query with display columns added through joins; the LEFT JOINs keep every
 ''' priority row even when its pick method, translation, principal or debtor is missing.
 ''' </summary>
 Public Shared Function GetSQL_PickMethodPriority(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal sOrderBy As String = "") As String
  Dim sSql As String = ""
  Try
    sSql = " SELECT "
    sSql += "  [PickMethodPriority].[ID] "
    sSql += ", [PickMethodPriority].[PickMethodID] "
    sSql += ", [PickMethodPriority].[PickMethodEnum] "
    sSql += ", [PickMethodPriority].[Ranking] "
    sSql += ", [PickMethodPriority].[PrincipalID] "
    ' A priority with no matching debtor gets a single space as PrincipalDesc instead of NULL.
    sSql += ", ISNULL(Debtor.DebtorName, ' ') AS PrincipalDesc "
    ' GetSQL_MLField builds these two columns from the P_PickMethod and P_PickMethod_ML aliases,
    ' so the joins below must keep those alias names.
    sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_PickMethod", "P_PickMethod_ML", "PickMethodCode")
    sSql += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_PickMethod", "P_PickMethod_ML", "PickMethodDesc")
    sSql += " FROM [PickMethodPriority] "

    sSql += " LEFT JOIN Param AS P_PickMethod ON P_PickMethod.ID = PickMethodPriority.PickMethodID "
    ' The language filter sits inside the ON clause rather than in a WHERE, so a pick method with
    ' no text in the current language still returns its row.
    sSql += " LEFT JOIN Param_ML AS P_PickMethod_ML ON (P_PickMethod_ML.ParamID = P_PickMethod.ID "
    sSql += " AND P_PickMethod_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"

    sSql += " LEFT JOIN WMS_Principal PR ON PR.ID = PickMethodPriority.PrincipalID "
    sSql += " LEFT JOIN Debtor on PR.[CustomerID] = Debtor.[ID]  "

    ' sCondition is appended as given, so it must carry its own WHERE keyword and end with a space
    ' before the order clause is glued on.
    sSql += sCondition
    ' An empty or Nothing sOrderBy falls back to ranking order, since both compare as "" with <=.
    If sOrderBy <= "" Then sOrderBy = "Order By Ranking "
    sSql += sOrderBy
  Catch ex As Exception
    sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSql
 End Function
 
 ''' <summary>
 ''' Returns only the first row of the query result, so with several matches the order clause
 ''' decides which one; no match gives a default entity.
 ''' </summary>
 Public Shared Function GetPickMethodPriority(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sOrderBy As String = "") As LANTAVIA.Entities.cls_PickMethodPriority
  Dim typReturn As New LANTAVIA.Entities.cls_PickMethodPriority
  Try
    Dim sSql As String = ""
    sSql = GetSQL_PickMethodPriority(typConnection, sSearchClause, sOrderBy)

    typReturn = clsPickMethodPriority.Populate_PickMethodPriority(typConnection.dbcConnector.GetDataSet(sSql), typConnection)

  Catch ex As Exception
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
  End Try

  Return typReturn
 End Function

 ''' <summary>
 ''' Replaces the stored set by sending one text: a DELETE of every row for lPrincipalID followed by
 ''' one INSERT per list entry, for example "DELETE ... WHERE PrincipalID = 7 INSERT INTO ... INSERT
 ''' INTO ..." for two entries. The inserts take PrincipalID from each entry, not from lPrincipalID,
 ''' so the caller sets them alike. An empty list sends only the delete. If an exception is caught
 ''' the result is never assigned and the function returns False.
 ''' </summary>
 Public Shared Function SavePickMethodPriorities(ByVal lstPickMethodPriority As List(Of LANTAVIA.Entities.cls_PickMethodPriority), ByVal lPrincipalID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
  Try
   Dim sSQL As String = ""
   sSQL = "DELETE FROM [PickMethodPriority] WHERE PrincipalID = " & lPrincipalID
   For i = 0 To lstPickMethodPriority.Count - 1
    sSQL &= clsPickMethodPriority.GetSQL_Insert_PickMethodPriority(lstPickMethodPriority(i), typConnection)
   Next
   ' The Boolean from clsCommonFunctions.CompleteTransaction is the only result this function
   ' gives.
   SavePickMethodPriorities = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
  End Try
 End Function

 ''' <summary>
 ''' Returns the full result set for grids and lists; an empty result is still returned, and Nothing
 ''' means a failure was reported.
 ''' </summary>
 Public Shared Function GetPickMethodPriorities(ByVal sWhere As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sOrderBy As String = "") As DataSet
  Try
   Dim sSQL As String = ""
   Dim dtsPickMethodPriorities As DataSet
   sSQL = GetSQL_PickMethodPriority(typConnection, sWhere, sOrderBy)
   dtsPickMethodPriorities = typConnection.dbcConnector.GetDataSet(sSQL)
   If typConnection.dbcConnector.DatasetIsEmpty(dtsPickMethodPriorities) = LANTAVIA.Enums.TrueFalseErrorType.ErrorEncountered Then
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
    Return Nothing
   End If
   ' The DataSet passes through gcmlFunction.SetDefault with an empty string before it is handed
   ' back.
   gcmlFunction.SetDefault(dtsPickMethodPriorities, "")
   Return dtsPickMethodPriorities
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
   Return Nothing
  End Try
 End Function

End Class
