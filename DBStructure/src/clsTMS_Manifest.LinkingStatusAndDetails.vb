' Links consignment tracking lines to manifests and unlinks them. Also reads and writes manifest
' status and flags, and resolves a manifest by ID or number for lookup controls. Most write
' methods build one SQL batch from GetSQL_ helpers in this partial class and run it in one of two
' ways: inside a transaction the caller already opened (bUseExternalTxn), or in a transaction of
' their own. Before the unlink SQL runs, the removal methods stamp LastUpdated and UpdatedByID on
' each affected manifest in the same batch, and two of them reprice consolidated consignments
' first. Failures go to the connection's error handler and come back as False, 0 or an empty
' string rather than as exceptions.
Imports LANTAVIA.Interfaces.Common.DataTypes
Imports DBConnector
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Interfaces.Business.Manifesting
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Text

Partial Public Class clsTMS_Manifest
  Implements AdvancedTextBox.iGetDetails

#Region "Load Details from single parameters Functions"

  ''' <summary>
  '''   Set the list of consignments to the manifest 
  ''' </summary>
  ''' <param name="iStartOrderPosition"> the order </param>
  ''' <param name="lstTrackingID"></param>
  ''' <param name="typConnection"></param>
  ''' <param name="lManifestID"></param>
  ''' <param name="lManifestFleetID"></param>
  ''' <param name="eManifestType"></param>
  ''' <returns> True if successful else false </returns>
  ''' <remarks></remarks>
  Public Shared Function SetConsignmentToManifest(ByVal iStartOrderPosition As Integer, ByVal lstTrackingID As List(Of Int64), ByVal lManifestID As Long, ByVal lManifestFleetID As Long, ByVal eManifestType As e_ManifestType, _
                                                  ByVal typTrackingParams As clsTrackingParams, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bUseExternalTxn As Boolean = False, Optional ByVal lLocalManifestCalculationMethodID As Long = Nothing _
                                                  , Optional ByVal bAddToDeliveryRuns As Boolean = False, Optional ByVal bPreventAddToNonSchedRuns As Boolean = False, Optional ByVal lDestinationDepotID As Long = 0) As Boolean

    ' Stays False unless the SQL is executed and reports success, so an exception or an empty
    ' batch both give False.
    Dim bResult As Boolean = False

    Try
      Dim sSQL As String = ""
      ' The returned batch may be empty; in that case nothing is executed and CheckOrderPosition
      ' is not called.
      sSQL = GetSQL_SetConsignmentToManifest(iStartOrderPosition, lstTrackingID, lManifestID, lManifestFleetID, eManifestType, typTrackingParams, typConnection, lLocalManifestCalculationMethodID, bAddToDeliveryRuns, bPreventAddToNonSchedRuns, , lDestinationDepotID)

      'MOVED PROPOSED UPDATE TO THIS CALL
      If clsClientPreferences.GetClientPrefYesNo("CREATE_PROPOSED_IMMEDIATELY", typConnection) = YesNoType.Yes AndAlso eManifestType <> e_ManifestType.Urgent AndAlso eManifestType <> e_ManifestType.DirectDelivery Then
        ' Runs when the CREATE_PROPOSED_IMMEDIATELY client preference is Yes and the manifest type
        ' is neither Urgent nor DirectDelivery. The activation SQL is appended to the same batch,
        ' so the link and the activation succeed or fail together.
        sSQL &= GetSQL_SetManifestLineToActive(Nothing, typTrackingParams, typConnection, 0, lstTrackingID, lManifestID)
      End If

      If sSQL <> "" Then
        ' With an external transaction the batch only executes, and committing or rolling back is
        ' left to the caller. Otherwise clsCommonFunctions.CompleteTransaction handles it.
        If bUseExternalTxn Then
          bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
        Else
          bResult = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        End If

        ' Runs whatever bResult is, and looks only at the first tracking ID. If lstTrackingID is
        ' empty, lstTrackingID(0) throws and the Catch reports it, but bResult keeps the value
        ' from execution.
        CheckOrderPosition(iStartOrderPosition, lstTrackingID(0), lManifestID, typConnection)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
    End Try

    Return bResult
  End Function

  ''' <summary>
  '''   Remove a Tracking line from the link to manifest
  ''' </summary>
  ''' <param name="lTrackingID"></param>
  ''' <param name="typConnection"></param>
  ''' <param name="lManifestID"></param>
  ''' <param name="lManifestFleetID"></param>
  ''' <param name="eManifestType"></param>
  ''' <returns> True if not error </returns>
  ''' <remarks></remarks>
  Public Shared Function RemoveTrackingFromManifest(ByVal lTrackingID As Int64, ByVal lManifestFleetID As Long, ByVal eManifestType As e_ManifestType, _
                                                    ByVal typTrackingParams As clsTrackingParams, ByVal lManifestID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bUseExternalTxn As Boolean = False) As Boolean

    Dim bResult As Boolean = False

    Try
      Dim sSQL As String = ""

      ' Opens a transaction only when the caller has not supplied one; the matching commit or
      ' rollback further down is guarded by the same flag.
      If Not bUseExternalTxn Then
        typConnection.dbcConnector.BeginTransaction()
      End If

      ' Repricing runs before any unlink SQL. If it returns False, no SQL is executed and, with an
      ' own transaction, the rollback below undoes whatever repricing wrote.
      bResult = RepriceRemovedConsolidatedConsignments(New List(Of Int64) From {lTrackingID}, typConnection)

      If bResult = True Then

        ' Joins through TMS_ManifestLine on the given ID, so lTrackingID is a manifest line ID.
        ' This timestamp update is placed ahead of the removal SQL in the same batch.
        sSQL = "Update TMS_Manifest set LastUpdated = GETDATE(), UpdatedByID = " & typConnection.chlHandler.UserID
        sSQL &= " FROM TMS_Manifest " & vbNewLine
        sSQL &= " INNER JOIN ( Select DISTINCT ManifestID FROM TMS_ManifestLine WHERE ID IN (" & lTrackingID & ")" & vbNewLine
        sSQL &= ") AS MFL ON MFL.ManifestID = TMS_Manifest.ID" & vbNewLine

        sSQL &= GetSQL_RemoveTrackingFromManifest(lTrackingID, lManifestFleetID, eManifestType, typTrackingParams, lManifestID, typConnection)
        bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

      End If

      If Not bUseExternalTxn Then
        ' Commits only on success. A failure in repricing, in execution or in the commit itself
        ' ends in a rollback and a critical error report.
        If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()

        If Not bResult Then
          typConnection.dbcConnector.RollbackTransaction()
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        End If
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
    End Try

    Return bResult
  End Function

  ''' <summary>
  ''' Does the same unlink as RemoveTrackingFromManifest but without repricing consolidated
  ''' consignments and without a manifest ID. Transactions are handled the same way as in
  ''' SetConsignmentToManifest.
  ''' </summary>
  Public Shared Function RemoveActiveTrackingFromManifest(ByVal lTrackingID As Int64, ByVal lManifestFleetID As Long, ByVal eManifestType As e_ManifestType,
                                                    ByVal typTrackingParams As clsTrackingParams, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bUseExternalTxn As Boolean = False) As Boolean

    Dim bResult As Boolean = False

    Try
      Dim sSQL As String = ""

      ' The timestamp update is built first, so the batch is never empty and is executed on every
      ' call.
      sSQL = "Update TMS_Manifest set LastUpdated = GETDATE(), UpdatedByID = " & typConnection.chlHandler.UserID
      sSQL &= " FROM TMS_Manifest " & vbNewLine
      sSQL &= " INNER JOIN ( Select DISTINCT ManifestID FROM TMS_ManifestLine WHERE ID IN (" & lTrackingID & ")" & vbNewLine
      sSQL &= ") AS MFL ON MFL.ManifestID = TMS_Manifest.ID" & vbNewLine

      sSQL &= GetSQL_RemoveActiveTrackingFromManifest(lTrackingID, lManifestFleetID, eManifestType, typTrackingParams, typConnection)

      If sSQL <> "" Then
        If bUseExternalTxn Then
          bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
        Else
          bResult = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        End If
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
    End Try

    Return bResult
  End Function

  ''' <summary>
  '''   Remove any STatus Tracking from the manifest line
  ''' </summary>
  ''' <param name="lstManifestLineID"></param>
  ''' <param name="typConnection"></param>
  ''' <param name="lManifestFleetID"></param>
  ''' <returns> True if Succeeded, else false </returns>
  ''' <remarks></remarks>
  Public Shared Function RemoveAnyStatusTrackingFromManifest(ByVal lstManifestLineID As List(Of Int64), ByVal lManifestFleetID As Long, ByVal typTrackingParams As clsTrackingParams, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bUseExternalTxn As Boolean = False) As Boolean

    ' The False result covers repricing failures as well as failures in executing or committing
    ' the unlink batch.
    Dim bResult As Boolean = False

    Try
      Dim sSQL As New StringBuilder
      Dim sIDs As String = String.Join(",", lstManifestLineID)

      If Not bUseExternalTxn Then
        typConnection.dbcConnector.BeginTransaction()
      End If

      ' Repricing uses the list as passed in, before any expansion below.
      bResult = RepriceRemovedConsolidatedConsignments(lstManifestLineID, typConnection)


      ' This reads the preference as a default ID and compares it with the Yes variable, unlike
      ' SetConsignmentToManifest, which reads it as YesNoType. When it matches, lstManifestLineID
      ' is replaced in place with the given lines plus their later planning lines. All SQL built
      ' below, and the caller's list, then use the expanded set.
      If clsClientPreferences.GetClientPrefDefaultID("CREATE_PROPOSED_IMMEDIATELY", typConnection) = clsYesNoVar.Yes(typConnection) Then
        AddToListWithFutureManifests(lstManifestLineID, typConnection)
      End If


      If bResult = True Then

        ' Collects the distinct manifests of the lines once, so each affected manifest gets a
        ' single LastUpdated stamp even when several of its lines are removed.
        sSQL.AppendLine("DECLARE @Manifests AS TABLE(ID Bigint)")
        sSQL.AppendLine($"INSERT INTO @Manifests SELECT DISTINCT ManifestID FROM TMS_ManifestLine WHERE ID IN ({String.Join(",", lstManifestLineID)})")
        sSQL.AppendLine("Update TMS_Manifest set LastUpdated = GETDATE(), UpdatedByID = " & typConnection.chlHandler.UserID)
        sSQL.AppendLine(" FROM TMS_Manifest ")
        sSQL.AppendLine(" INNER JOIN @Manifests AS Manifets ON Manifets.ID = TMS_Manifest.ID")

        ' Order within the batch: scan-log links are cleared, then the lines are unlinked, and
        ' unused manifest depots are removed last. All of it runs as one ExecTransaction call.
        sSQL.AppendLine(GetSQL_UnlinkBarcodeScanLogsManifestQueueID(lstManifestLineID, typConnection))
        sSQL.AppendLine(GetSQL_RemoveAnyStatusTrackingFromManifest(lstManifestLineID, lManifestFleetID, typTrackingParams, typConnection))
        sSQL.AppendLine(GetSQL_RemoveUnusedManifestDepots(typConnection))
        bResult = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)

      End If

      If Not bUseExternalTxn Then
        If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()

        If Not bResult Then
          typConnection.dbcConnector.RollbackTransaction()
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        End If
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
    End Try

    Return bResult
  End Function

  Public Shared Sub AddToListWithFutureManifests(ByVal lstManifestLineID As List(Of Long), ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
    Try
      Dim sSQL As New StringBuilder
      sSQL.AppendLine("WITH ChildManifests AS(")
      sSQL.AppendLine(vbTab & "SELECT TMS_ManifestLine.ID, TMS_ManifestLine.NextPlanningID")
      sSQL.AppendLine(vbTab & "FROM TMS_ManifestLine")
      sSQL.AppendLine(vbTab & $"WHERE ID IN({String.Join(",", lstManifestLineID)})")
      sSQL.AppendLine("UNION ALL")
      sSQL.AppendLine(vbTab & "SELECT TMS_ManifestLine.ID, TMS_ManifestLine.NextPlanningID")
      sSQL.AppendLine(vbTab & "FROM TMS_ManifestLine")
      sSQL.AppendLine(vbTab & "INNER JOIN ChildManifests ON ChildManifests.NextPlanningID = TMS_ManifestLine.PrevPlanningID")
      sSQL.AppendLine(") ")
      sSQL.AppendLine("SELECT * FROM ChildManifests ORDER BY ID DESC")

      Dim dst = typConnection.dbcConnector.GetDataSet(sSQL.ToString)
      ' Across this class, DatasetIsEmpty returns Empty when rows came back and True when there
      ' are none. If no rows come back or the query fails, the list is left as it was.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
        Case LANTAVIA.Enums.TrueFalseErrorType.Empty
          lstManifestLineID.Clear()
          For Each Row As DataRow In dst.Tables(0).Rows
            lstManifestLineID.Add(CType(Row("ID"), Long))
          Next
          Exit Select
        Case LANTAVIA.Enums.TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          Exit Select
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
    End Try
  End Sub

  ''' <summary>
  '''   Get the manifest status
  ''' </summary>
  ''' <param name="eManifestStatus"></param>
  ''' <param name="typConnection"></param>
  ''' <returns>Manifest status parameter ID</returns>
  ''' <remarks></remarks>
  Public Shared Function GetManifestStatusID(ByVal eManifestStatus As e_ManifestStatus, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long
    Dim lReturn As Int64 = 0
    Try
      ' Looks up the MANIFEST_STATUS parameter whose ID matches the enum value, sorted by
      ' SortCode. If an exception occurs, it returns 0.
      lReturn = typConnection.prmParameters.GetParamID("MANIFEST_STATUS", SearchParam_Types.AnyID, eManifestStatus, SearchParam_SortByTypes.SortCode)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
      Return lReturn
    End Try
    Return lReturn

  End Function

  ''' <summary>
  ''' load a manifest status
  ''' </summary>
  ''' <param name="lManifestID"></param>
  ''' <param name="sManifestNo">returns manifest number in specified parameter</param>
  ''' <param name="typConnection"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetManifestStatus(ByVal lManifestID As Long, ByRef sManifestNo As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long
    Dim sSQL As String
    Try
      ' Returns StatusID, and passes ManifestNumber out through sManifestNo. When the manifest is
      ' missing or the query fails, the result is 0 and sManifestNo is left unchanged.
      sSQL = "SELECT StatusID, ManifestNumber FROM TMS_Manifest WHERE ID = " & lManifestID
      Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
        Case LANTAVIA.Enums.TrueFalseErrorType.Empty
          sManifestNo = dst.Tables(0).Rows(0)("ManifestNumber").ToString
          Return CType(dst.Tables(0).Rows(0)("StatusID"), Long)
        Case LANTAVIA.Enums.TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Case Else
          Return 0
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
    End Try
    Return 0
  End Function

  ''' <summary>
  ''' set the manifest status 
  ''' </summary>
  ''' <param name="lManifestID"></param>
  ''' <param name="eManifestStatus"></param>
  ''' <param name="typConnection"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function SetManifestStatus(ByVal lManifestID As Long, ByVal eManifestStatus As e_ManifestStatus, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lUserID As Long = 0) As Boolean
    Dim bResult As Boolean = False
    Try
      Dim sSQL As String = ""

      sSQL = " UPDATE [TMS_Manifest] SET " & vbNewLine
      ' The enum is turned into a parameter ID first. If that lookup fails, StatusID is written as
      ' 0.
      sSQL &= "    [StatusID] = " & GetManifestStatusID(eManifestStatus, typConnection)
      sSQL &= ",    [LastUpdated] = getdate() "
      ' lUserID is written as given, so the default stamps UpdatedByID as 0.
      ' GetSQLManifest_SetLastUpdated instead substitutes the current user.
      sSQL &= ",    [UpdatedByID] = " & lUserID
      sSQL &= " WHERE " & vbNewLine
      sSQL &= "   [ID] = " & lManifestID & vbNewLine

      bResult = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
    End Try

    Return bResult
  End Function

  ''' <summary>
  ''' Only builds SQL for the caller to put in its own batch. A user ID of 0 is replaced with the
  ''' handler's current user.
  ''' </summary>
  Public Shared Function GetSQLManifest_SetLastUpdated(lManifestID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lUserID As Long = 0) As String
    Dim sSQL As String = ""

    Try

      If lUserID = 0 Then
        lUserID = typConnection.chlHandler.UserID
      End If

      sSQL = " UPDATE [TMS_Manifest] SET " & vbNewLine
      sSQL &= " [LastUpdated] = getdate() "
      sSQL &= ", [UpdatedByID] = " & lUserID
      sSQL &= " WHERE " & " [ID] = " & lManifestID & vbNewLine

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
      ' On failure it returns a statement that logs a critical error by method name, so the
      ' caller's batch records the problem instead of receiving an empty string.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
    End Try

    Return sSQL
  End Function

  ''' <summary>
  ''' Set bulk slips print flag on manifest
  ''' </summary>
  ''' <param name="lManifestID"></param>
  ''' <param name="typConnection"></param>
  ''' <param name="Flag">Yes will set it to 1 and No, which is the default, will set it to 0 </param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function SetManifestBulkSlipFlag(lManifestID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional Flag As LANTAVIA.Enums.YesNoType = LANTAVIA.Enums.YesNoType.No) As Boolean
    Dim bResult As Boolean
    Try
      Dim sSQL As String = ""

      ' The enum is concatenated as its numeric value, so No writes 0 and Yes writes 1. ExecSQL
      ' runs the update directly, not through the transaction helpers used elsewhere.
      sSQL = "UPDATE TMS_Manifest SET BulkSlipPrintNeededFlag = " & Flag & " WHERE ID = " & lManifestID
      bResult = typConnection.dbcConnector.ExecSQL(sSQL)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
      bResult = False
    End Try
    Return bResult
  End Function

  Private Shared Function GetSQL_ManifestNo(typManifest As LANTAVIA.Entities.cls_TMS_Manifest, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

    Dim sManifestNo As String = ""

    Try
      Dim sDepotCode As String = ""
      With typManifest
        ' The number prefix is the uppercased first letter of the from-depot code, with "L"
        ' appended when the from and to depots are the same. For example, code "north" gives "NL"
        ' for a same-depot manifest and "N" otherwise. The prefix then goes to the MANIFEST number
        ' generator.
        If .FromDepotID = .ToDepotID Then
          sDepotCode = Left(._FromDepotCode, 1).ToUpper & "L"
        Else
          sDepotCode = Left(._FromDepotCode, 1).ToUpper
        End If

        sManifestNo = clsCommonFunctions.GenerateNumber(typConnection, "MANIFEST", sDepotCode, , True)
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
    End Try

    Return sManifestNo
  End Function

#End Region

#Region "GetDetails"

  ''' <summary>
  ''' Resolves a manifest either from lID or from a manifest number passed in sCode, and fills lID
  ''' and sCode on success. TOP 2 is enough to detect an ambiguous number: two rows return False.
  ''' </summary>
  Public Overridable Function GetDetails(ByRef lID As Int64, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
    Try

      Dim sSQL As String = ""
      Dim dtsResults As DataSet

      sSQL = sSQL & " SELECT TOP 2"
      sSQL = sSQL & "  [TMS_Manifest].[ID] "
      sSQL = sSQL & ", [TMS_Manifest].ManifestNumber "
      sSQL = sSQL & " FROM [TMS_Manifest] "

      If eSearch = AdvancedTextBox.eSearchField.eSearch_ID Then
        sSQL = sSQL & " WHERE [TMS_Manifest].[ID] = " & lID

      Else
        sSQL = sSQL & " WHERE "
        'based on field try to match
        Select Case eSearch
          Case AdvancedTextBox.eSearchField.eSearch_Description
            sSQL = sSQL & " ManifestNumber = " & chlHandler.DatabaseObject.Str2SQL(sCode)

        End Select

        ' A sSearch2 of "1" restricts the search to manifests whose from and to depots are the
        ' same, and any other non-empty value to those where they differ. The comparison with 1
        ' converts the string to a number, so non-numeric text throws and the result is False.
        If sSearch2 <> "" Then
          If sSearch2 = 1 Then
            sSQL = sSQL & " AND TMS_Manifest.FromDepotID = TMS_Manifest.ToDepotID "
          Else
            sSQL = sSQL & " AND TMS_Manifest.FromDepotID <> TMS_Manifest.ToDepotID "
          End If
        End If
      End If


      dtsResults = chlHandler.DatabaseObject.GetDataSet(sSQL)
      Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsResults)
        Case LANTAVIA.Enums.TrueFalseErrorType.Error
          chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
          Return False

        Case LANTAVIA.Enums.TrueFalseErrorType.True 'no records
          Return False

        Case LANTAVIA.Enums.TrueFalseErrorType.Empty
          If dtsResults.Tables(0).Rows.Count > 1 Then
            'More than One Record
            Return False
          End If

          'load
          sCode = dtsResults.Tables(0).Rows(0)("ManifestNumber").ToString
          ' Manifests have no description here, so the out parameter is cleared rather than left
          ' with the caller's value.
          sDescription = ""
          lID = CType(dtsResults.Tables(0).Rows(0)("ID"), Int64)

          Return True
      End Select

    Catch ex As Exception
      chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
    End Try

    Return False
  End Function

#End Region

#Region "Get Methods"

  ''' <summary>
  ''' Checks if a manifets has any dangerous goods
  ''' </summary>
  ''' <param name="lManifestID"></param>
  ''' <param name="typConnection"></param>
  ''' <returns>True/False</returns>
  Public Shared Function GetManifest_AnyDangerousGoods(ByVal lManifestID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    Try
      Dim sSQL = ""
      ' Two queries joined by UNION ALL look for dangerous goods. The first covers lines that
      ' reference a consignment directly: the whole consignment when CNItemLineID is 0, or a
      ' single item line otherwise. The second covers lines that carry a transport package,
      ' through the package's own lines. A weight greater than zero in either query counts, and
      ' one row from either query is enough.
      sSQL = "SELECT TOP 1 TRK.ID " & vbNewLine
      sSQL &= "FROM TMS_ManifestLine AS TRK " & vbNewLine
      sSQL &= "LEFT JOIN TMS_ConsignmentLine AS ConLine ON ConLine.ConsignmentID = TRK.ConsignmentID AND TRK.CNItemLineID = 0 " & vbNewLine
      sSQL &= "LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TRK.CNItemLineID " & vbNewLine
      sSQL &= "LEFT JOIN TMS_ConsignmentLine AS ItemConLine ON ItemConLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
      sSQL &= " WHERE " & vbNewLine
      sSQL &= "   TRK.ManifestID  = " & lManifestID & vbNewLine
      sSQL &= " AND ((ConLine.ID IS NOT NULL AND ConLine.DGWeightValue > 0) OR (TMS_CNItemLine.ID IS NOT NULL AND TMS_CNItemLine.DGWeightValue > 0)) " & vbNewLine
      sSQL &= " UNION ALL " & vbNewLine
      sSQL &= "SELECT TOP 1 TRK.ID " & vbNewLine
      sSQL &= "FROM TMS_ManifestLine AS TRK " & vbNewLine
      sSQL &= "INNER JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.TransportPackageID = TRK.TransportPackageID " & vbNewLine
      sSQL &= "LEFT JOIN TMS_ConsignmentLine AS ConLine ON ConLine.ConsignmentID = TMS_TransportPackageLine.ConsignmentID AND TMS_TransportPackageLine.CNItemLineID = 0 " & vbNewLine
      sSQL &= "LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TMS_TransportPackageLine.CNItemLineID " & vbNewLine
      sSQL &= "LEFT JOIN TMS_ConsignmentLine AS ItemConLine ON ItemConLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
      sSQL &= " WHERE " & vbNewLine
      sSQL &= "   TRK.ManifestID  = " & lManifestID & vbNewLine
      sSQL &= " AND TRK.TransportPackageID > 0 "
      ' ISNULL takes the whole-consignment weight when that join matched and otherwise the
      ' item-line weight, so a package line is tested on whichever of the two it references.
      sSQL &= " AND ISNULL(ConLine.DGWeightValue, TMS_CNItemLine.DGWeightValue) > 0 " & vbNewLine

      Dim dst As DataSet
      dst = typConnection.dbcConnector.GetDataSet(sSQL)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
        Case LANTAVIA.Enums.TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          Return False

        Case LANTAVIA.Enums.TrueFalseErrorType.True 'no records
          Return False

        Case LANTAVIA.Enums.TrueFalseErrorType.Empty
          ' Any returned row means at least one dangerous-goods line; an error or no rows both
          ' give False.
          Return True
      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
    End Try

    Return False
  End Function

#End Region

  ''' <summary>
  ''' Whether a manifest can be cancelled is decided entirely by the database function
  ''' dbo.CanManifestBeCancelled. This method only runs it and reads back its value.
  ''' </summary>
  Public Shared Function CanManifestBeCancelled(ByVal lManifestID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    Dim bReturnValue As Boolean = False
    Try
      Dim sSQL As String = ""
      sSQL = " SELECT dbo.CanManifestBeCancelled(" & lManifestID & ") As ReturnValue "

      With typConnection.dbcConnector
        Dim dst As DataSet = .GetDataSet(sSQL)

        Select Case .DatasetIsEmpty(dst)
          Case LANTAVIA.Enums.TrueFalseErrorType.Empty
            ' The scalar is cast to Boolean, so a nonzero bit gives True. A query error or no row
            ' leaves the result False.
            bReturnValue = CType(dst.Tables(0).Rows(0)("ReturnValue"), Boolean)

          Case LANTAVIA.Enums.TrueFalseErrorType.Error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
        End Select
      End With

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
    End Try

    Return bReturnValue
  End Function

End Class
