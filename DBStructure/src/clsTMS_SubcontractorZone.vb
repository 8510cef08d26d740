' Maps rows of the TMS_SubcontractorZone table to cls_TMS_SubcontractorZone objects and writes
' them back. It builds SQL strings with the GetSQL_ functions, runs them through
' typConnection.dbcConnector and reads results with DatasetIsEmpty, which reports True, False or
' ErrorOccured. The Get functions turn a WHERE clause into a SELECT, fetch a DataSet and pass row
' 0 to Populate_TMS_SubcontractorZone. The Insert and Update overloads taking bAndSaveLines also
' rewrite the zone's postcode lines through clsTMS_SubcontractorZoneLine. Errors go to
' typConnection.chlHandler.Err_Handler, and callers get a blank object, False or Nothing instead
' of an exception.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports AdvancedTextBox
Imports CentralHandlerLibrary

''' <summary>
''' Stateless apart from the iGetDetails lookup, so every shared member needs the IConnectionVars
''' for its database connector, its error handler and the current UserID.
''' </summary>
Public Class clsTMS_SubcontractorZone
  Implements iGetDetails

#Region "Populate"

  ''' <summary>
  ''' Fills one zone from row lRow of the first table, where lRow is zero-based. An empty or failed
  ''' dataset returns the new, unfilled object created above, so callers cannot tell "not found"
  ''' from an error by the result alone.
  ''' </summary>
  Public Shared Function Populate_TMS_SubcontractorZone(ByVal dtsDataset As DataSet,
                                                         ByVal typConnection As IConnectionVars,
                                                         Optional ByVal lRow As Long = 0) As cls_TMS_SubcontractorZone
    Dim dtrRow As DataRow
    Dim typReturn As New cls_TMS_SubcontractorZone

    Try
      ' The ErrorOccured check comes before the row access so that a failed query is reported as
      ' the connector's own error and not as an index error from Rows(lRow).
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.ErrorOccured
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          Exit Try

        Case TrueFalseErrorType.True
          Exit Try
      End Select

      ' An lRow past the last row throws here, and the Catch below returns the unfilled object.
      dtrRow = dtsDataset.Tables(0).Rows(lRow)

      ' These columns are assigned without a null check, so a DBNull in any of them throws, and
      ' the object comes back filled only up to that column.
      typReturn.ID = dtrRow.Item("ID")
      typReturn.SubcontractorID = dtrRow.Item("SubcontractorID")
      typReturn.Code = dtrRow.Item("Code").ToString()
      typReturn.Description = dtrRow.Item("Description").ToString()
      typReturn.TransitDays = dtrRow.Item("TransitDays").ToString()
      typReturn.Active = dtrRow.Item("Active")
      typReturn.CreatedByID = dtrRow.Item("CreatedByID")
      ' Only the two date columns are null-checked. A NULL date leaves the object's own default in
      ' place.
      If Not IsDBNull(dtrRow.Item("DateCreated")) Then typReturn.DateCreated = dtrRow.Item("DateCreated")
      typReturn.UpdatedByID = dtrRow.Item("UpdatedByID")
      If Not IsDBNull(dtrRow.Item("DateUpdated")) Then typReturn.DateUpdated = dtrRow.Item("DateUpdated")

      dtrRow = Nothing

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typReturn

  End Function

  ''' <summary>
  ''' Returns Nothing, not an empty list, when the dataset is empty or its check fails. Callers must
  ''' test for Nothing before looping.
  ''' </summary>
  Public Shared Function Populate_TMS_SubcontractorZones(ByVal dstDataset As DataSet,
                                                         ByVal typConnection As IConnectionVars) As List(Of cls_TMS_SubcontractorZone)
    Dim lstReturn As List(Of cls_TMS_SubcontractorZone)
    Dim dtrRow As DataRow
    Dim typTMS_SubcontractorZone As cls_TMS_SubcontractorZone


    Try
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
        Case TrueFalseErrorType.ErrorOccured
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          Exit Function

        Case TrueFalseErrorType.True
          Exit Function
      End Select

      lstReturn = New List(Of cls_TMS_SubcontractorZone)

      ' Each row's ID is used to reload the zone with its own query, so N rows cost N extra round
      ' trips. The columns already in dstDataset are not read.
      For Each dtrRow In dstDataset.Tables(0).Rows
        typTMS_SubcontractorZone = New cls_TMS_SubcontractorZone
        ' GetSubcontractorZone is called without bPopulatePostCodeLines, so the listed zones come
        ' back without their postcode lines.
        typTMS_SubcontractorZone = clsTMS_SubcontractorZone.GetSubcontractorZone(dtrRow.Item("ID"), typConnection)
        lstReturn.Add(typTMS_SubcontractorZone)
        dtrRow = Nothing
      Next

      Populate_TMS_SubcontractorZones = lstReturn
      Exit Function

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

#End Region

#Region "Insert, Update, Delete, GetSQL_ and Get"

#Region "Insert Update Business Function"

  ''' <summary>
  ''' Returns True when another zone of the same subcontractor already uses this Code. Pass
  ''' bIgnoreThisID as True when checking an existing record, so that its own row does not count as
  ''' a duplicate.
  ''' </summary>
  Public Shared Function IsExistTMS_SubcontractorZone(ByVal typTMS_SubcontractorZone As cls_TMS_SubcontractorZone,
                                                      ByVal bIgnoreThisID As Boolean,
                                                      ByVal typConnection As IConnectionVars) As Boolean
    Dim sSQL As String = ""
    Dim sWhere As String = ""
    Dim dstDataset As DataSet


    Try
      ' Example: SubcontractorID 7 and Code "N1" with ID 15 and bIgnoreThisID give " WHERE
      ' [SubcontractorID] = 7 AND [Code] = <quoted N1> AND ID <> 15".
      sWhere = " WHERE [SubcontractorID] = " & typTMS_SubcontractorZone.SubcontractorID & " AND [Code] = " & typConnection.dbcConnector.Str2SQL(typTMS_SubcontractorZone.Code)
      If bIgnoreThisID Then sWhere = sWhere & " AND ID <> " & typTMS_SubcontractorZone.ID
      sSQL = GetSQL_TMS_SubcontractorZone(sWhere, typConnection)
      dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

      ' True means no row matched, so the code is free. False means at least one row matched, so
      ' the code exists.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
        Case TrueFalseErrorType.ErrorOccured
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          ' A query error reads as "exists", so a code that could not be checked is not saved.
          IsExistTMS_SubcontractorZone = True
          Exit Function

        Case TrueFalseErrorType.True
          IsExistTMS_SubcontractorZone = False

        Case TrueFalseErrorType.False
          IsExistTMS_SubcontractorZone = True
      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Updates only the zone row. Its lines are left untouched; use the bAndSaveLines overload to
  ''' rewrite them.
  ''' </summary>
  Public Shared Function UpdateTMS_SubcontractorZone(ByVal typTMS_SubcontractorZone As cls_TMS_SubcontractorZone,
                                                     ByVal typConnection As IConnectionVars) As Boolean
    Dim sSQL As String = ""
    Try
      sSQL = GetSQL_Update_TMS_SubcontractorZone(typTMS_SubcontractorZone, typConnection)
      UpdateTMS_SubcontractorZone = typConnection.dbcConnector.ExecSQL(sSQL)
      If UpdateTMS_SubcontractorZone = False Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' With bAndSaveLines, the lines are replaced wholesale: every stored line of the zone is
  ''' deleted, then each line in .Lines is inserted again.
  ''' </summary>
  Public Shared Function UpdateTMS_SubcontractorZone(ByVal typTMS_SubcontractorZone As cls_TMS_SubcontractorZone,
                                                     ByVal bAndSaveLines As Boolean,
                                                     ByVal typConnection As IConnectionVars) As Boolean
    Dim sSQL As String = ""
    Try
      sSQL = GetSQL_Update_TMS_SubcontractorZone(typTMS_SubcontractorZone, typConnection)
      UpdateTMS_SubcontractorZone = typConnection.dbcConnector.ExecSQL(sSQL)

      ' Lines are saved only when the zone update succeeded. When bAndSaveLines is False, the
      ' result is just that of the update.
      If UpdateTMS_SubcontractorZone And bAndSaveLines Then
        ' The delete condition is passed without a WHERE keyword, so
        ' GetSQL_Delete_TMS_SubcontractorZoneLine is expected to supply it.
        sSQL = clsTMS_SubcontractorZoneLine.GetSQL_Delete_TMS_SubcontractorZoneLine(" [SubcontractorZoneID] = " & typTMS_SubcontractorZone.ID, typConnection)
        UpdateTMS_SubcontractorZone = typConnection.dbcConnector.ExecSQL(sSQL)

        If UpdateTMS_SubcontractorZone Then
          ' Each line is stamped with the zone ID before insert, so lines built for another zone
          ' or with no zone ID end up under this one. The first failed insert stops the loop and
          ' makes the result False.
          For Each typTMS_SubcontractorZoneLine As cls_TMS_SubcontractorZoneLine In typTMS_SubcontractorZone.Lines
            typTMS_SubcontractorZoneLine.SubcontractorZoneID = typTMS_SubcontractorZone.ID
            UpdateTMS_SubcontractorZone = clsTMS_SubcontractorZoneLine.InsertTMS_SubcontractorZoneLine(typTMS_SubcontractorZoneLine, typConnection)
            If Not UpdateTMS_SubcontractorZone Then Exit For
          Next

        End If

      End If

      If UpdateTMS_SubcontractorZone = False Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Inserts only the zone row and does not read back the new ID. Use the bAndSaveLines overload
  ''' when the caller needs typTMS_SubcontractorZone.ID afterwards.
  ''' </summary>
  Public Shared Function InsertTMS_SubcontractorZone(ByVal typTMS_SubcontractorZone As cls_TMS_SubcontractorZone,
                                                     ByVal typConnection As IConnectionVars) As Boolean
    Dim sSQL As String = ""
    Try
      sSQL = GetSQL_Insert_TMS_SubcontractorZone(typTMS_SubcontractorZone, typConnection)
      InsertTMS_SubcontractorZone = typConnection.dbcConnector.ExecSQL(sSQL)
      If InsertTMS_SubcontractorZone = False Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Inserts the zone, reads its new ID into the object, and then, if asked, inserts each line
  ''' under that ID.
  ''' </summary>
  Public Shared Function InsertTMS_SubcontractorZone(ByVal typTMS_SubcontractorZone As cls_TMS_SubcontractorZone,
                                                     ByVal bAndSaveLines As Boolean,
                                                     ByVal typConnection As IConnectionVars) As Boolean
    Dim sSQL As String = ""
    Try
      sSQL = GetSQL_Insert_TMS_SubcontractorZone(typTMS_SubcontractorZone, typConnection)
      InsertTMS_SubcontractorZone = typConnection.dbcConnector.ExecSQL(sSQL)
      ' Identity is read right after the insert so that the ID comes from this statement on this
      ' connection. The lines below depend on it for their SubcontractorZoneID.
      typTMS_SubcontractorZone.ID = typConnection.dbcConnector.Identity()

      If InsertTMS_SubcontractorZone And bAndSaveLines Then
        If InsertTMS_SubcontractorZone Then
          For Each typTMS_SubcontractorZoneLine As cls_TMS_SubcontractorZoneLine In typTMS_SubcontractorZone.Lines
            typTMS_SubcontractorZoneLine.SubcontractorZoneID = typTMS_SubcontractorZone.ID
            InsertTMS_SubcontractorZone = clsTMS_SubcontractorZoneLine.InsertTMS_SubcontractorZoneLine(typTMS_SubcontractorZoneLine, typConnection)
            If Not InsertTMS_SubcontractorZone Then Exit For
          Next

        End If

      End If


      If InsertTMS_SubcontractorZone = False Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function
#End Region

#Region "GetSQL_"

  ''' <summary>
  ''' Returns an empty string when Code or Description is empty, after reporting the reason through
  ''' Err_Handler, so no INSERT text is produced for such a zone.
  ''' </summary>
  Public Shared Function GetSQL_Insert_TMS_SubcontractorZone(ByVal typTMS_SubcontractorZone As cls_TMS_SubcontractorZone,
                                                             ByVal typConnection As IConnectionVars) As String
    Dim sSQL As String = ""

    Try
      With typTMS_SubcontractorZone
        If .Code = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If
        If .Description = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If

        sSQL = " INSERT INTO [TMS_SubcontractorZone] "
        sSQL = sSQL & " ( "
        sSQL = sSQL & "  [SubcontractorID] "
        sSQL = sSQL & ", [Code] "
        sSQL = sSQL & ", [Description] "
        sSQL = sSQL & ", [Active] "
        ' CreatedByID and DateCreated come from the handler's current UserID and the server clock,
        ' not from the object, so whatever the caller set there is ignored.
        sSQL = sSQL & ", [CreatedByID] "
        sSQL = sSQL & ", [DateCreated] "
        sSQL = sSQL & ", [UpdatedByID] "
        sSQL = sSQL & ", [DateUpdated] "
        sSQL = sSQL & ", [TransitDays] "
        sSQL = sSQL & " ) "
        sSQL = sSQL & " VALUES "
        sSQL = sSQL & " ( "
        sSQL = sSQL & "  " & .SubcontractorID
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Code)
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
        sSQL = sSQL & ", " & .Active
        sSQL = sSQL & ", " & typConnection.chlHandler.UserID
        sSQL = sSQL & ", " & "GETDATE() "
        sSQL = sSQL & ", " & .UpdatedByID
        ' UpdatedByID and DateUpdated are copied from the object unchanged, so they reflect
        ' whatever the caller set.
        sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DateUpdated)
        sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TransitDays)
        sSQL = sSQL & " ) "

      End With
    Catch ex As Exception
      ' On an exception the result becomes a call to the LogCriticalError procedure named after
      ' this method. Executing the returned text then logs the failure instead of running a
      ' half-built statement.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Sets every column from the object, including CreatedByID and DateCreated. The object should
  ''' therefore come from a Get or Populate call, or those audit values will be overwritten with its
  ''' defaults.
  ''' </summary>
  Public Shared Function GetSQL_Update_TMS_SubcontractorZone(ByVal typTMS_SubcontractorZone As cls_TMS_SubcontractorZone,
                                                             ByVal typConnection As IConnectionVars) As String
    Dim sSQL As String = ""

    Try
      With typTMS_SubcontractorZone
        If .Code = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If
        If .Description = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If

        sSQL = " UPDATE [TMS_SubcontractorZone] "
        sSQL = sSQL & " SET "
        sSQL = sSQL & "  [SubcontractorID] = " & .SubcontractorID
        sSQL = sSQL & ", [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
        sSQL = sSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
        sSQL = sSQL & ", [TransitDays] = " & typConnection.dbcConnector.Str2SQL(.TransitDays)
        sSQL = sSQL & ", [Active] = " & .Active
        ' Unlike SetActive, this does not stamp UpdatedByID or DateUpdated with the current user
        ' and time. The caller has to set them on the object before saving.
        sSQL = sSQL & ", [CreatedByID] = " & .CreatedByID
        sSQL = sSQL & ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
        sSQL = sSQL & ", [UpdatedByID] = " & .UpdatedByID
        sSQL = sSQL & ", [DateUpdated] = " & typConnection.dbcConnector.Date2SQL(.DateUpdated)
        sSQL = sSQL & " WHERE "
        sSQL = sSQL & " [ID] "
        sSQL = sSQL & " = "
        ' The WHERE uses only .ID. An ID that matches no row makes the UPDATE affect nothing.
        sSQL = sSQL & .ID

      End With
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Deletes only the zone row. Its TMS_SubcontractorZoneLine rows are not removed here.
  ''' </summary>
  Public Shared Function GetSQL_Delete_TMS_SubcontractorZone(ByVal typTMS_SubcontractorZone As cls_TMS_SubcontractorZone,
                                                             ByVal typConnection As IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " DELETE [TMS_SubcontractorZone] "
      sSQL = sSQL & " WHERE "
      sSQL = sSQL & " [ID] = " & typTMS_SubcontractorZone.ID
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' sCondition is appended as is, so it must start with WHERE (or ORDER BY and the like) and a
  ''' leading space. An empty string selects every zone.
  ''' </summary>
  Public Shared Function GetSQL_TMS_SubcontractorZone(ByVal sCondition As String,
                                                      ByVal typConnection As IConnectionVars) As String
    Dim sSQL As String = ""

    Try
      sSQL = " SELECT "
      sSQL = sSQL & "  [ID] "
      sSQL = sSQL & ", [SubcontractorID] "
      sSQL = sSQL & ", [Code] "
      sSQL = sSQL & ", [Description] "
      sSQL = sSQL & ", [Active] "
      sSQL = sSQL & ", [CreatedByID] "
      sSQL = sSQL & ", [DateCreated] "
      sSQL = sSQL & ", [UpdatedByID] "
      sSQL = sSQL & ", [DateUpdated] "
      sSQL = sSQL & ", [TransitDays] "
      sSQL = sSQL & " FROM [TMS_SubcontractorZone] "
      sSQL = sSQL & sCondition

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

#End Region

#Region "Get"
  ''' <summary>
  ''' Looks up by primary key and gives back an unfilled object when the ID does not exist.
  ''' </summary>
  Public Shared Function GetTMS_SubcontractorZone(ByVal lTMS_SubcontractorZoneID As Long,
                                                ByVal typConnection As IConnectionVars) As cls_TMS_SubcontractorZone
    Dim typReturn As New cls_TMS_SubcontractorZone

    Try
      typReturn = GetTMS_SubcontractorZone(" WHERE [ID] = " & lTMS_SubcontractorZoneID, typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typReturn
  End Function

  ''' <summary>
  ''' Builds the SELECT from sSearchClause and keeps only the first returned row. A clause matching
  ''' several zones gives whichever row the database returns first.
  ''' </summary>
  Public Shared Function GetTMS_SubcontractorZone(ByVal sSearchClause As String,
                                                ByVal typConnection As IConnectionVars) As cls_TMS_SubcontractorZone
    Dim sSQL As String = ""
    Dim dstDataset As DataSet
    Dim typReturn As New cls_TMS_SubcontractorZone

    Try
      sSQL = GetSQL_TMS_SubcontractorZone(sSearchClause, typConnection)
      dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

      ' Populate is only called for a non-empty result. In the other two cases the unfilled object
      ' created above is returned.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
        Case TrueFalseErrorType.ErrorOccured
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          Exit Try
        Case TrueFalseErrorType.False
          typReturn = Populate_TMS_SubcontractorZone(dstDataset, typConnection)
        Case TrueFalseErrorType.True
          Exit Try
      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typReturn
  End Function

  ''' <summary>
  ''' Implements the iGetDetails lookup: it resolves a zone from an ID, a Code or a Description,
  ''' writes back all three through the ByRef arguments and returns True on exactly one match.
  ''' </summary>
  Public Function GetDetails(ByRef lID As Long,
                             ByRef sCode As String,
                             ByRef sDescription As String,
                             ByVal sSearch1 As String,
                             ByVal sSearch2 As String,
                             ByVal eSearch As eSearchField,
                             ByVal chlHandler As Handler) As Boolean _
                             Implements iGetDetails.GetDetails

    Dim sSQL As String = ""
    Dim dstDataSet As New DataSet

    Try
      ' Text searches wrap the query in TOP 2 so the code can tell a unique match from an
      ' ambiguous one without fetching every match.
      If eSearch <> eSearchField.ID Then
        sSQL = sSQL & " SELECT TOP 2 * FROM ("
      End If

      sSQL = sSQL & " SELECT "
      sSQL = sSQL & "  [ID] "
      sSQL = sSQL & "  ,[Code] "
      sSQL = sSQL & "  ,[Description] "
      sSQL = sSQL & "  ,[TransitDays] "
      sSQL = sSQL & " FROM "
      sSQL = sSQL & "   [TMS_SubcontractorZone] "

      ' An ID search does not filter on Active, so an inactive zone is still found by its ID. Code
      ' and Description searches only see active zones.
      If eSearch = eSearchField.ID Then
        sSQL = sSQL & " WHERE [TMS_SubcontractorZone].[ID] = " & lID
      Else
        sSQL = sSQL & " WHERE TMS_SubcontractorZone.Active = " & YesNoType.Yes
        sSQL = sSQL & " ) As [SubcontractorZone] "
        sSQL = sSQL & " WHERE "

        ' Example: eSearch = Code with sCode "N1" yields "SELECT TOP 2 * FROM (... WHERE
        ' TMS_SubcontractorZone.Active = <Yes>) As [SubcontractorZone] WHERE [Code] = <quoted
        ' N1>". sSearch1 and sSearch2 are not used.
        Select Case eSearch
          Case eSearchField.Code
            sSQL = sSQL & " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

          Case eSearchField.Description
            sSQL = sSQL & " [Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
        End Select
      End If


      dstDataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

      Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstDataSet)
        Case TrueFalseErrorType.ErrorOccured
          chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
          Return False
        Case TrueFalseErrorType.True
          Return False
        Case TrueFalseErrorType.False
          ' Two rows mean the Code or Description is shared by several active zones. The lookup
          ' then fails and the ByRef arguments are left as passed in.
          If dstDataSet.Tables(0).Rows.Count > 1 Then
            Return False
          Else
            ' The arguments are overwritten only on a unique match, with the stored Code,
            ' Description and ID, which may differ in case from what was typed.
            sCode = dstDataSet.Tables(0).Rows(0).Item("Code")
            sDescription = dstDataSet.Tables(0).Rows(0).Item("Description")
            lID = dstDataSet.Tables(0).Rows(0).Item("ID")
            Return True
          End If
      End Select

    Catch ex As Exception
      chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return False
  End Function

#End Region

#Region "Without Lines"
  ''' <summary>
  ''' Loads a zone by ID and, if bPopulatePostCodeLines is set, fills its Lines through
  ''' clsTMS_SubcontractorZoneLine.
  ''' </summary>
  Public Shared Function GetSubcontractorZone(ByVal lSubcontractorZoneID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bPopulatePostCodeLines As Boolean = False) As cls_TMS_SubcontractorZone
    Dim typReturn As New cls_TMS_SubcontractorZone

    Try
      typReturn = GetSubcontractorZone(" WHERE [ID] = " & lSubcontractorZoneID, typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    ' This runs outside the Try, so lines are requested even when the zone was not found, using
    ' the unfilled object.
    If bPopulatePostCodeLines Then typReturn = clsTMS_SubcontractorZoneLine.Populate_TMS_SubcontractorZoneLines(typReturn, typConnection)
    Return typReturn
  End Function

  ''' <summary>
  ''' Unlike GetTMS_SubcontractorZone, this passes the dataset straight to Populate and relies on
  ''' Populate's own emptiness check. The result is the same: row 0, or an unfilled object.
  ''' </summary>
  Public Shared Function GetSubcontractorZone(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As cls_TMS_SubcontractorZone
    Dim sSQL As String = ""
    Dim dstDataset As DataSet
    Dim typReturn As New cls_TMS_SubcontractorZone

    Try
      sSQL = GetSQL_TMS_SubcontractorZone(sCondition, typConnection)
      dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)
      typReturn = Populate_TMS_SubcontractorZone(dstDataset, typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typReturn
  End Function
#End Region

  ''' <summary>
  ''' Finds the active zone of a subcontractor that has a line whose postcode record matches the
  ''' given suburb and postcode.
  ''' </summary>
  Public Shared Function GetSubcontractorZone(ByVal lSubcontractorID As Long,
                                              ByVal sSuburb As String,
                                              ByVal sPostcode As String,
                                              ByVal typConnection As IConnectionVars) As cls_TMS_SubcontractorZone
    Dim typReturn As New cls_TMS_SubcontractorZone
    Dim sIDs As String

    Try
      sIDs = ""
      ' A zero subcontractor or an empty postcode skips the query and returns an unfilled object.
      ' An empty suburb is still used and matches only an empty Suburb value.
      If lSubcontractorID = 0 Or sPostcode = "" Then Exit Try
      ' The inner SELECT returns only zone IDs. The outer query then goes through
      ' GetTMS_SubcontractorZone so that the usual column list and Populate mapping apply.
      sIDs = " SELECT " & vbNewLine
      sIDs = sIDs & " SZ.ID " & vbNewLine
      sIDs = sIDs & " FROM [TMS_SubcontractorZone] SZ " & vbNewLine
      sIDs = sIDs & " LEFT JOIN [TMS_SubcontractorZoneLine] SZL ON SZL.SubcontractorZoneID = SZ.ID " & vbNewLine
      sIDs = sIDs & " LEFT JOIN [Postcode] PC ON PC.ID = SZL.PostCodeID  " & vbNewLine
      sIDs = sIDs & " WHERE " & vbNewLine
      sIDs = sIDs & " SZ.Active = 1 " & vbNewLine
      sIDs = sIDs & " AND SubcontractorID = " & lSubcontractorID.ToString & vbNewLine
      ' The WHERE tests columns reached through the LEFT JOINs, so zones whose joins found nothing
      ' are dropped. In effect these joins behave as inner joins.
      sIDs = sIDs & " AND Suburb = " & typConnection.dbcConnector.Str2SQL(sSuburb) & vbNewLine
      sIDs = sIDs & " AND Postcode = " & typConnection.dbcConnector.Str2SQL(sPostcode) & vbNewLine

      ' If the same postcode sits in several active zones of this subcontractor, only the first
      ' row the database returns is used.
      typReturn = GetTMS_SubcontractorZone(" WHERE ID IN (" & sIDs & ") ", typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typReturn
  End Function
  ''' <summary>
  ''' Finds the active zone of a subcontractor that covers a stored address, matching the address to
  ''' postcode records by both Postcode and Suburb.
  ''' </summary>
  Public Shared Function GetSubcontractorZone(ByVal lSubcontractorID As Long,
                                            ByVal lAddressID As Long,
                                            ByVal typConnection As IConnectionVars) As cls_TMS_SubcontractorZone
    Dim typReturn As New cls_TMS_SubcontractorZone
    Dim sIDs As String

    Try
      sIDs = ""
      ' Either ID being zero skips the query and returns an unfilled object.
      If lSubcontractorID = 0 Or lAddressID = 0 Then Exit Try
      sIDs = " SELECT " & vbNewLine
      sIDs = sIDs & " SZ.ID " & vbNewLine
      sIDs = sIDs & " FROM [TMS_SubcontractorZone] SZ " & vbNewLine
      sIDs = sIDs & " LEFT JOIN [TMS_SubcontractorZoneLine] SZL ON SZL.SubcontractorZoneID = SZ.ID " & vbNewLine
      sIDs = sIDs & " LEFT JOIN [Postcode] PC ON PC.ID = SZL.PostCodeID  " & vbNewLine
      ' An address is covered only when some postcode record has the same Postcode and the same
      ' Suburb. A matching postcode with a different suburb does not count.
      sIDs = sIDs & " LEFT JOIN [Address] A ON A.Postcode = PC.Postcode AND A.Suburb = PC.Suburb " & vbNewLine
      sIDs = sIDs & " WHERE " & vbNewLine
      sIDs = sIDs & " SZ.Active = 1 " & vbNewLine
      sIDs = sIDs & " AND SubcontractorID = " & lSubcontractorID.ToString & vbNewLine
      ' Example: subcontractor 7 and address 120 select the IDs of active zones of subcontractor 7
      ' with a line whose postcode record matches the suburb and postcode of address 120.
      sIDs = sIDs & " AND A.ID = " & lAddressID.ToString & vbNewLine
      typReturn = GetTMS_SubcontractorZone(" WHERE ID IN (" & sIDs & ") ", typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typReturn
  End Function
#Region "Active"
  ''' <summary>
  ''' Switches a zone between active and inactive, stamping DateUpdated with the server time and
  ''' UpdatedByID with the current user.
  ''' </summary>
  Public Shared Function SetActive(ByVal lSubcontractorZoneID As Long, ByVal toActive As Boolean, ByVal typConnection As IConnectionVars) As Boolean
    Dim bReturn As Boolean = True

    Try
      ' The flag is written as the YesNoType numbers, the same encoding GetDetails uses when it
      ' filters on Active.
      Dim oActive As Integer = LANTAVIA.Enums.YesNoType.Yes
      If Not toActive Then oActive = LANTAVIA.Enums.YesNoType.No
      Dim sSQL As String = ""
      ' Zero and negative IDs are rejected before any SQL is built, and the result is False.
      If lSubcontractorZoneID <= 0 Then Return False
      sSQL = "UPDATE TMS_SubcontractorZone SET Active = " & oActive
      sSQL += ", DateUpdated = GETDATE() "
      sSQL = sSQL & ", UpdatedByID = " & typConnection.chlHandler.UserID
      sSQL = sSQL & " WHERE ID = " & lSubcontractorZoneID
      ' The Active <> filter makes a call that asks for the current state update no rows. The
      ' audit fields then stay unchanged, and the result still reflects only whether ExecSQL
      ' succeeded.
      sSQL = sSQL & " AND Active <> " & oActive
      bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return bReturn
  End Function
#End Region

#End Region


#Region "PostCodes Exists"
  ''' <summary>
  ''' Returns an empty string when none of this zone's postcodes is used by another active zone of
  ''' the same subcontractor. Otherwise it returns a message naming the first clash, which callers
  ''' can show before saving.
  ''' </summary>
  Public Shared Function CheckPostCodesNotExistInZones(ByVal typSubZone As cls_TMS_SubcontractorZone, ByVal typConnection As IConnectionVars) As String
    Dim sReturn As String = ""
    Try
      Dim sSQL As String = ""
      Dim sPostCodeList As String = ""
      ' A zone with no lines cannot clash, so the query is skipped. This also keeps the IN list
      ' below from being empty.
      If typSubZone.Lines Is Nothing OrElse typSubZone.Lines.Count = 0 Then Return ""
      ' Example: lines with PostCodeIDs 12, 40 and 12 produce "12,40,12". Duplicates are harmless
      ' inside IN.
      sPostCodeList = String.Join(",", typSubZone.Lines.Select(Function(x) x.PostCodeID.ToString()).ToArray())
      sSQL = " SELECT "
      sSQL = sSQL & " SZ.ID "
      sSQL = sSQL & " ,SZ.[SubcontractorID] "
      sSQL = sSQL & " ,SZ.[Code] "
      sSQL = sSQL & " ,SZ.[Description] "
      sSQL = sSQL & " ,SZ.[Active] "
      sSQL = sSQL & " ,SZ.[CreatedByID] "
      sSQL = sSQL & " ,SZ.[DateCreated] "
      sSQL = sSQL & " ,SZ.[UpdatedByID] "
      sSQL = sSQL & " ,SZ.[DateUpdated] "
      sSQL = sSQL & " ,PC.Suburb "
      sSQL = sSQL & " ,PC.Postcode "
      sSQL = sSQL & " FROM [TMS_SubcontractorZone] SZ "
      sSQL = sSQL & " LEFT JOIN TMS_SubcontractorZoneLine SZL ON SZL.SubcontractorZoneID = SZ.ID  "
      sSQL = sSQL & " LEFT JOIN Postcode PC ON PC.ID = SZL.PostCodeID  "
      sSQL = sSQL & " WHERE "
      sSQL = sSQL & " [SubcontractorID] = " & typSubZone.SubcontractorID
      ' Only zones with a line on one of these postcodes qualify. The LEFT JOIN rows without a
      ' line fail this test.
      sSQL = sSQL & " AND SZL.PostCodeID IN (" & sPostCodeList & ")"
      sSQL = sSQL & " AND SZ.Active = 1 "
      ' A saved zone is excluded from the check so that its own stored lines do not count as
      ' duplicates. A new zone with ID 0 is compared against all zones.
      If typSubZone.ID > 0 Then sSQL = sSQL & " AND SZ.ID <> " & typSubZone.ID
      Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
        Case LANTAVIA.Enums.TrueFalseErrorType.ErrorOccured
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          ' A failed check returns a non-empty message, so a caller that saves only on an empty
          ' result will not save.
          sReturn = "Unable to check postcodes against other zones."
        Case LANTAVIA.Enums.TrueFalseErrorType.True
          Return ""
        Case LANTAVIA.Enums.TrueFalseErrorType.False
          ' Only the first clashing row is reported, even if several postcodes clash. Its suburb
          ' and postcode come from the joined postcode record.
          sReturn = "Duplicate found " & dst.Tables(0)(0)("Suburb") & " " & dst.Tables(0)(0)("Postcode") & " in Zone " & dst.Tables(0)(0)("Code") & " " & dst.Tables(0)(0)("Description")
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sReturn
  End Function
#End Region

End Class
