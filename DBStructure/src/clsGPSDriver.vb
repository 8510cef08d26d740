' Handles TMS_GPSDriver rows, each of which ties a driver (DriverID) to a GPS driver ID within one
' fleet (FleetID). SaveGPSDriver replaces the whole set for a driver: it deletes by DriverID, then
' inserts each entry of typDriver.DriverFleetGroups. For reading, GetGPSDrivers returns a raw
' DataSet whose query joins the Param table's FLEET_GROUP rows, adding the fleet group's ID, code
' and description in the session's current language. Populate_TMS_GPSDriver turns one row of such
' a DataSet into a cls_TMS_GPSDriver. The SQL builders return a LogCriticalError call when
' building fails.
Imports LANTAVIA.DTC.Interfaces
Imports LANTAVIA.Enums
Imports System.Data.SqlClient

Public Class clsGPSDriver
  ''' <summary>
  ''' Reads row lRow of the first table. An empty DataSet returns a blank object without any report.
  ''' A query error is reported with the connector's stored error. An lRow beyond the row count
  ''' throws inside the With and is reported by the Catch.
  ''' </summary>
  Public Shared Function Populate_TMS_GPSDriver(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_GPSDriver
    Dim typTMS_GPSDriver As New cls_TMS_GPSDriver
    Try
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.ErrorTypeNotEmpty
          With dtsDataset.Tables(0).Rows(CInt(lRow))
            typTMS_GPSDriver.ID = CLng(.Item("ID"))
            typTMS_GPSDriver.DriverID = CLng(.Item("DriverID"))
            typTMS_GPSDriver.GPSDriverID = CLng(.Item("GPSDriverID"))
            typTMS_GPSDriver.FleetID = CLng(.Item("FleetID"))
            ' Keeps the FleetID as loaded in _OrigFleetID, separate from any later change to
            ' FleetID.
            typTMS_GPSDriver._OrigFleetID = typTMS_GPSDriver.FleetID
          End With
        Case TrueFalseErrorType.ErrorTypeReturn
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End Select
    Catch objException As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    Return (typTMS_GPSDriver)
  End Function

  ''' <summary>
  ''' Returns True only if the delete and every insert succeed. With no fleet groups in the list,
  ''' the result is that of the delete alone.
  ''' </summary>
  Public Shared Function SaveGPSDriver(typDriver As LANTAVIA.Entities.cls_TMS_Driver, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    Dim bExecOK As Boolean
    Try
      Dim iCount As Integer
      Dim sSQL As String = ""

      sSQL = GetSQL_Delete_TMS_GPSDriver(typDriver.ID, typConnection)

      bExecOK = typConnection.dbcConnector.ExecTransaction(sSQL)
      ' Exit Try skips the loop and goes straight to the Return, carrying the False from the
      ' failed delete.
      If bExecOK = False Then Exit Try

      For iCount = 0 To typDriver.DriverFleetGroups.Count - 1
        ' Each fleet-group entry is changed in place to take the driver's current ID before its
        ' insert is built.
        typDriver.DriverFleetGroups(iCount).DriverID = typDriver.ID

        sSQL = GetSQL_Insert_TMS_GPSDriver(typDriver.DriverFleetGroups(iCount), typConnection)
        bExecOK = typConnection.dbcConnector.ExecTransaction(sSQL)
        ' Each statement is its own ExecTransaction call. A failed insert stops the loop, but the
        ' delete and any earlier inserts have already been issued.
        If bExecOK = False Then Exit For
      Next
    Catch objException As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
      bExecOK = False
    End Try
    Return (bExecOK)
  End Function

  ''' <summary>
  ''' ID is not in the column list, so the table supplies it. All three values are numbers written
  ''' with CStr.
  ''' </summary>
  Public Shared Function GetSQL_Insert_TMS_GPSDriver(ByVal typTMS_GPSDriver As cls_TMS_GPSDriver, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typTMS_GPSDriver
        sSQL = " INSERT INTO [TMS_GPSDriver] "
        sSQL &= " ( "
        sSQL &= "  [DriverID] "
        sSQL &= ", [GPSDriverID] "
        sSQL &= ", [FleetID] "
        sSQL &= " ) "
        sSQL &= " VALUES "
        sSQL &= " ( "
        sSQL &= "  " & CStr(.DriverID)
        sSQL &= ", " & CStr(.GPSDriverID)
        sSQL &= ", " & CStr(.FleetID)
        sSQL &= " ) "
      End With
    Catch objException As Exception : sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Matches on the row's own ID and can change all three links, including which driver the row
  ''' belongs to.
  ''' </summary>
  Public Shared Function GetSQL_Update_TMS_GPSDriver(ByVal typTMS_GPSDriver As cls_TMS_GPSDriver, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typTMS_GPSDriver
        sSQL = " UPDATE [TMS_GPSDriver] "
        sSQL &= " SET "
        sSQL &= "  [DriverID] = " & CStr(.DriverID)
        sSQL &= ", [GPSDriverID] = " & CStr(.GPSDriverID)
        sSQL &= ", [FleetID] = " & CStr(.FleetID)
        sSQL &= " WHERE "
        sSQL &= " [ID] "
        sSQL &= " = "
        sSQL &= CStr(.ID)
      End With
    Catch objException As Exception : sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Removes every GPS link of the driver. SaveGPSDriver relies on this before reinserting the
  ''' list.
  ''' </summary>
  Public Shared Function GetSQL_Delete_TMS_GPSDriver(lDriverID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " DELETE [TMS_GPSDriver] "
      sSQL &= " WHERE "
      sSQL &= " [DriverID] = " & CStr(lDriverID)
    Catch objException As Exception : sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  Public Shared Function GetSQL_TMS_GPSDriver(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " SELECT "
      sSQL &= "  [TMS_GPSDriver].[ID] "
      sSQL &= ", [TMS_GPSDriver].[DriverID] "
      sSQL &= ", [TMS_GPSDriver].[GPSDriverID] "
      sSQL &= ", [TMS_GPSDriver].[FleetID] "
      ' P_FleetGroup.ID is returned as FleetGroupID. Because of the LEFT JOIN, it is null when no
      ' FLEET_GROUP Param row has NumField1 equal to the row's FleetID.
      sSQL &= ", P_FleetGroup.ID AS FleetGroupID "
      ' Code and description are built by clsCommonFunctions.GetSQL_MLField from the Param row and
      ' its ML row, under the aliases FleetGroupCode and FleetGroupDesc.
      sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_FleetGroup", "P_FleetGroup_ML", "FleetGroupCode")
      sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_FleetGroup", "P_FleetGroup_ML", "FleetGroupDesc")
      sSQL &= " FROM [TMS_GPSDriver] "
      sSQL &= " LEFT JOIN Param AS P_FleetGroup ON (P_FleetGroup.Param = 'FLEET_GROUP' AND P_FleetGroup.NumField1 = TMS_GPSDriver.FleetID) "
      ' The language test sits in the ON clause rather than in WHERE. A missing translation
      ' therefore leaves the ML columns null instead of dropping the GPS row.
      sSQL &= " LEFT JOIN Param_ML AS P_FleetGroup_ML ON (P_FleetGroup_ML.ParamID = P_FleetGroup.ID AND P_FleetGroup_ML.LanguageID = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID) & ")"
      ' Both Param and TMS_GPSDriver have an ID column, so a condition must qualify its columns
      ' with the table name, as GetGPSDrivers does with [TMS_GPSDriver].[DriverID].
      sSQL &= sCondition
    Catch objException As Exception : sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Returns the driver's GPS rows as a DataSet rather than as objects, so callers can bind it
  ''' directly or pass it to Populate_TMS_GPSDriver.
  ''' </summary>
  Public Shared Function GetGPSDrivers(ByVal lDriverID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataSet
    Dim dtsGPSDriver As New DataSet
    Try
      Dim sSQL As String = ""

      sSQL = GetSQL_TMS_GPSDriver(" WHERE [TMS_GPSDriver].[DriverID] = " & CStr(lDriverID), typConnection)
      dtsGPSDriver = typConnection.dbcConnector.GetDataSet(sSQL)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsGPSDriver)
        Case TrueFalseErrorType.ErrorTypeReturn
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        ' SetDefault is applied to empty and non-empty results alike. After a query error, the
        ' DataSet is returned as GetDataSet produced it.
        Case Else
          gcmlFunction.SetDefault(dtsGPSDriver, "")
      End Select
    Catch objException As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    Return (dtsGPSDriver)
  End Function

End Class
