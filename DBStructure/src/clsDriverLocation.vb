' Loads driver GPS positions into cls_TMS_DriverLocation objects in three shapes: every live
' position from the last day, one driver's most recent position, and a history view that pairs
' each driver's latest logged position with recent manifests and consignments. Each public Get*
' method builds its query with the matching GetSQL_* function and runs it through
' typConnection.dbcConnector. Only a DataSet that has rows goes on to the matching Populate_*
' method, which maps rows and asks GetDriverImageName for a map icon. Failures are reported
' through typConnection.chlHandler rather than thrown, so callers get an empty list or a blank
' object instead.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Public Class clsDriverLocation
    ''' <summary>
    ''' Returns an empty list both when the query finds no rows and when the connector reports an
    ''' error; only the False (has rows) state reaches Populate_TMS_LiveDriverLocations.
    ''' </summary>
    Public Shared Function GetLiveDriverLocations(ByVal typConnection As IConnectionVars) As List(Of cls_TMS_DriverLocation)
        Dim lstDriverLocation As New List(Of cls_TMS_DriverLocation)

        Try
            Dim strSQL As String = ""
            Dim dts As DataSet
            strSQL = GetSQL_LiveDriverLocations(typConnection)
            dts = typConnection.dbcConnector.GetDataSet(strSQL)
            ' DatasetIsEmpty yields True, False or Error, and Exit Try jumps straight to the
            ' Return with the list still empty. The connector's stored exception is reported here
            ' but not cleared, unlike in the Populate methods.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.True
                    Exit Try
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
            End Select
            lstDriverLocation = Populate_TMS_LiveDriverLocations(dts, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstDriverLocation
    End Function
    ''' <summary>
    ''' Picks the icon from three row columns: LatDiff and LongDiff decide stationary or moving, and
    ''' PositionAge in minutes decides the colour. The checks run in order, so a later match
    ''' overwrites an earlier one.
    ''' </summary>
    Private Shared Function GetDriverImageName(ByVal dr As DataRow)
        Dim currentDateTime As DateTime = DateTime.Now
        Dim timeDifference As TimeSpan
        Dim strImageName As String = "InTransit32_OrangeTruck_OrangeCircle"

        ' A null Timestamp makes Field(Of DateTime) throw, which ends the caller's row loop and
        ' sends it to its Catch.
        timeDifference = currentDateTime - dr.Field(Of DateTime)("Timestamp")

        ' Stationary means both spreads are below 0.005. Val turns the text of each column into a
        ' number, so non-numeric text gives 0. Example: LatDiff 0.001, LongDiff 0.002 and
        ' PositionAge 7 fail the first check, pass the second, then the third (7 > 5) overwrites
        ' it with the grey truck and grey circle.
        If Val(dr("LatDiff").ToString) < 0.005 AndAlso Val(dr("LongDiff").ToString) < 0.005 AndAlso Val(dr("PositionAge").ToString) < 2 Then
            strImageName = "NotMoving32_OrangeTruck_OrangeCircle"
        End If
        If Val(dr("LatDiff").ToString) < 0.005 AndAlso Val(dr("LongDiff").ToString) < 0.005 AndAlso Val(dr("PositionAge").ToString) > 2 Then
            strImageName = "NotMoving32_GreyTruck_OrangeCircle"
        End If
        If Val(dr("LatDiff").ToString) < 0.005 AndAlso Val(dr("LongDiff").ToString) < 0.005 AndAlso Val(dr("PositionAge").ToString) > 5 Then
            strImageName = "NotMoving32_GreyTruck_GreyCircle"
        End If
        ' Moving means either spread is above 0.005, and the parentheses keep the Or from binding
        ' to the age check.
        If (Val(dr("LatDiff").ToString) > 0.005 Or Val(dr("LongDiff").ToString) > 0.005) AndAlso Val(dr("PositionAge").ToString) < 2 Then
            strImageName = "InTransit32_OrangeTruck_OrangeCircle"
        End If
        If (Val(dr("LatDiff").ToString) > 0.005 Or Val(dr("LongDiff").ToString) > 0.005) AndAlso Val(dr("PositionAge").ToString) > 2 Then
            strImageName = "InTransit32_GreyTruck_OrangeCircle"
        End If
        ' Boundary values match no check and keep the starting icon: PositionAge exactly 2 is
        ' neither below nor above 2, and a spread of exactly 0.005 is neither stationary nor
        ' moving.
        If (Val(dr("LatDiff").ToString) > 0.005 Or Val(dr("LongDiff").ToString) > 0.005) AndAlso Val(dr("PositionAge").ToString) > 5 Then
            strImageName = "InTransit32_GreyTruck_GreyCircle"
        End If
        Return strImageName
    End Function
    ''' <summary>
    ''' Maps every row of the first table to one object with its icon. An exception on any row ends
    ''' the loop, but the rows already added are still returned.
    ''' </summary>
    Public Shared Function Populate_TMS_LiveDriverLocations(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_DriverLocation)
        Dim lstDriverLocation As New List(Of cls_TMS_DriverLocation)

        Try
            Dim currentDateTime As DateTime = DateTime.Now
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True

                ' Reached only when this method is called with a DataSet the connector flags as an
                ' error. The stored exception is cleared after it is reported.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                Case TrueFalseErrorType.False
                    For Each dr As DataRow In dtsDataset.Tables(0).Rows
                        'get image name
                        Dim strImageName As String = GetDriverImageName(dr)


                        With dr
                            Dim c As New cls_TMS_DriverLocation

                            ' These assignments are plain late-bound conversions with no null
                            ' guard, so a DBNull in any of these columns throws for that row.
                            c.DeviceID = .Item("DeviceID")
                            c.UserID = .Item("UserID")
                            c.Timestamp = .Item("Timestamp")
                            c.Latitude = .Item("Latitude")
                            c.Longitude = .Item("Longitude")
                            c.ImageURL = strImageName
                            c.Speed = .Item("Speed")
                            c.PositionAge = .Item("PositionAge")
                            c.DriverName = .Item("DriverName")
                            lstDriverLocation.Add(c)
                        End With
                    Next

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstDriverLocation
    End Function
    ''' <summary>
    ''' ID arguments of 0 or less, an empty status list and unset dates each switch off that filter.
    ''' The two limits cap the manifests taken per driver and the consignments taken per manifest.
    ''' </summary>
    Public Shared Function GetDriverLocationHistory(ByVal lConsignmentID As Long, ByVal lManifestID As Long, ByVal lFleetID As Long, ByVal lDriverID As Long, ByVal lstManifestStatus As List(Of Long), ByVal dtManifestFrom As DateTime, ByVal dtManifestTo As DateTime, ByVal iManifestLimit As Integer, ByVal iConsignmentLimit As Integer, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_DriverLocation)
        Dim lstDriverLocation As New List(Of cls_TMS_DriverLocation)

        Try
            Dim strSQL As String = ""
            Dim dts As DataSet
            ' The SQL builder takes the driver ID first, before consignment, manifest and fleet,
            ' unlike this method's own parameter order.
            strSQL = GetSQL_DriverLocationHistory(lDriverID, lConsignmentID, lManifestID, lFleetID, lstManifestStatus, dtManifestFrom, dtManifestTo, iManifestLimit, iConsignmentLimit, typConnection)
            dts = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.True
                    Exit Try
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
            End Select
            lstDriverLocation = Populate_TMS_DriverLocationHistory(dts, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstDriverLocation
    End Function
    ''' <summary>
    ''' Same row mapping as the live list, plus manifest, consignment and package fields. Speed and
    ''' PositionAge are not read here.
    ''' </summary>
    Public Shared Function Populate_TMS_DriverLocationHistory(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_DriverLocation)
        Dim lstDriverLocation As New List(Of cls_TMS_DriverLocation)

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                Case TrueFalseErrorType.False
                    For Each dr As DataRow In dtsDataset.Tables(0).Rows
                        'get image name
                        Dim strImageName As String = GetDriverImageName(dr)

                        With dr
                            Dim c As New cls_TMS_DriverLocation
                            c.DeviceID = .Item("DeviceID")
                            c.UserID = .Item("UserID")
                            c.Timestamp = .Item("Timestamp")
                            c.Latitude = .Item("Latitude")
                            c.Longitude = .Item("Longitude")
                            c.ImageURL = strImageName
                            c.DriverName = .Item("DriverName")

                            ' The manifest and consignment columns come from OUTER APPLY and are
                            ' NULL for a driver with no matching manifest. Val(...ToString) turns
                            ' those into 0 and .ToString turns them into an empty string, so such
                            ' rows still map.
                            c.DriverID = .Item("DriverID")
                            c.TrackingStatus = Val(.Item("TrackingStatus").ToString)
                            c.ManifestStatus = .Item("ManifestStatus").ToString
                            c.ManifestID = Val(.Item("ManifestID").ToString)
                            c.ConsignmentID = Val(.Item("ConsignmentID").ToString)
                            c.ManifestNumber = .Item("ManifestNumber").ToString
                            c.ConsignmentNumber = .Item("Consignment_Number").ToString
                            c.Fleet = .Item("Fleet").ToString
                            c.TransportPackageID = Val(.Item("PackageID").ToString)
                            c.TransportPackageNumber = .Item("PackageNumber").ToString
                            ' IsPackage arrives as 1 or 0 from the query's CASE, and
                            ' Convert.ToBoolean maps it to True or False; NULL becomes False.
                            c.IsPackage = If(IsDBNull(.Item("IsPackage")), False, Convert.ToBoolean(.Item("IsPackage")))

                            lstDriverLocation.Add(c)
                        End With
                    Next

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstDriverLocation
    End Function
    ''' <summary>
    ''' Returns a new, unfilled cls_TMS_DriverLocation rather than Nothing when the driver has no
    ''' logged position or the query fails.
    ''' </summary>
    Public Shared Function GetLastDriverLocation(ByVal lDriverID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_DriverLocation
        Dim objDriverLocation As New cls_TMS_DriverLocation

        Try
            Dim strSQL As String = ""
            Dim dts As DataSet
            strSQL = GetSQL_LastDriverLocation(lDriverID, typConnection)
            dts = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.True
                    Exit Try
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
            End Select
            objDriverLocation = Populate_TMS_DriverLocation(dts, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return objDriverLocation
    End Function
    Public Shared Function Populate_TMS_DriverLocation(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As cls_TMS_DriverLocation
        Dim objDriverLocation As New cls_TMS_DriverLocation

        Try
            Dim currentDateTime As DateTime = DateTime.Now
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                Case TrueFalseErrorType.False
                    ' Only the first row is read. The query sorts by Timestamp descending with TOP
                    ' (1), so this is the driver's most recent position.
                    Dim dr As DataRow = dtsDataset.Tables(0).Rows(0)
                    'get image name
                    Dim strImageName As String = GetDriverImageName(dr)

                    With dr
                        objDriverLocation.DeviceID = .Item("DeviceID")
                        objDriverLocation.UserID = .Item("UserID")
                        objDriverLocation.Timestamp = .Item("Timestamp")
                        objDriverLocation.Latitude = .Item("Latitude")
                        objDriverLocation.Longitude = .Item("Longitude")
                        objDriverLocation.ImageURL = strImageName
                        objDriverLocation.Speed = .Item("Speed")
                        objDriverLocation.PositionAge = .Item("PositionAge")
                        objDriverLocation.DriverName = .Item("DriverName")

                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return objDriverLocation
    End Function
    Public Shared Function GetSQL_LiveDriverLocations(ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try

            ' The window starts one day before the database server's current time, not the
            ' client's.
            strSQL = " DECLARE @Start DateTime "
            strSQL += " SET @Start = DATEADD(day,-1,GETDATE()) "
            strSQL += " EXEC dbo.GetLiveDevicesLocations @StartDate = @Start "
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    Public Shared Function GetSQL_LastDriverLocation(ByVal lDriverID As Long, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try

            ' The driver is reached through User.DriverID, so positions logged by any user linked
            ' to the driver compete for the single TOP (1) row.
            strSQL = " SELECT TOP (1) PDA_LocationLog.ID, PDA_LocationLog.DeviceID, PDA_LocationLog.UserID, PDA_LocationLog.[Timestamp], PDA_LocationLog.Latitude, PDA_LocationLog.Longitude, PDA_LocationLog.Speed, PDA_LocationLog.Course, "
            ' LatDiff and LongDiff are fixed at 0 here, so GetDriverImageName always treats this
            ' position as stationary and picks its colour by age alone. For example, PositionAge 3
            ' gives NotMoving32_GreyTruck_OrangeCircle.
            strSQL += " PDA_LocationLog.Altitude, PDA_LocationLog.Accuracy, PDA_LocationLog.ServerDatetime, PDA_LocationLog.MachineName, PDA_LocationLog.LocationEventID, DATEDIFF(MINUTE, [TimeStamp], GetDate())  as PositionAge, TMS_Driver.[Name] as DriverName,  0 as LatDiff, 0 as LongDiff   "
            strSQL += " FROM PDA_LocationLog INNER JOIN "
            strSQL += " [User] On PDA_LocationLog.UserID = [User].ID INNER JOIN "
            strSQL += " TMS_Driver On [User].DriverID = TMS_Driver.ID "
            ' lDriverID is a Long, so the interpolated text can only be digits and an optional
            ' minus sign.
            strSQL += $" Where (TMS_Driver.ID = {lDriverID}) "
            strSQL += " ORDER BY PDA_LocationLog.[Timestamp] DESC "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Produces one row per driver user, manifest and consignment line. A driver with no manifests
    ''' still yields one row whose manifest and consignment columns are NULL, because both APPLY
    ''' blocks are OUTER.
    ''' </summary>
    Public Shared Function GetSQL_DriverLocationHistory(ByVal lDriverID As Long, ByVal lConsignmentID As Long, ByVal lManifestID As Long, ByVal lFleetID As Long, ByVal lstManifestStatus As List(Of Long), ByVal dtManifestFrom As DateTime, ByVal dtManifestTo As DateTime, ByVal iManifestLimit As Integer, ByVal iConsignmentLimit As Integer, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Dim lstFilters As New List(Of String)
        Try
            strSQL += "SELECT " & vbCrLf
            strSQL += "	 Manifests.ManifestID, Consignments.ConsignmentID, Consignments.PackageID, Consignments.PackageNumber, Manifests.ManifestNumber, " & vbCrLf
            strSQL += "	 Consignments.Consignment_Number, Consignments.TrackingStatus, Consignments.IsPackage, Manifests.Fleet, Manifests.ManifestStatus, " & vbCrLf
            strSQL += "	 [User].ID AS UserID, TMS_Driver.Name AS DriverName, TMS_Driver.ID AS DriverID, DeviceID,  " & vbCrLf
            strSQL += "	 [TimeStamp], Latitude, Longitude, LatDiff, LongDiff, DATEDIFF(MINUTE, [TimeStamp], GETDATE()) AS PositionAge " & vbCrLf
            strSQL += "FROM TMS_Driver " & vbCrLf
            strSQL += "JOIN [User] ON [User].DriverID = TMS_Driver.ID " & vbCrLf
            strSQL += "JOIN  " & vbCrLf
            strSQL += "( " & vbCrLf
            ' The latest position is the log row with the highest ID for each user, not the one
            ' with the latest Timestamp.
            strSQL += "	SELECT MAX(PDA_LocationLog.ID) AS ID " & vbCrLf
            ' STDEV runs only over the user's points from the last day, the same window as the live
            ' query. A user with at most one point in that window gets NULL, which the image choice
            ' reads as 0. Casting to 4 places
            ' rounds, so a spread of 0.00496 comes back as 0.0050, which is neither below nor
            ' above 0.005.
            strSQL += "		,CAST(STDEV(CASE WHEN [Timestamp] >= DATEADD(day,-1,GETDATE()) THEN Latitude END) AS DECIMAL(14, 4)) AS LatDiff " & vbCrLf
            strSQL += "		,CAST(STDEV(CASE WHEN [Timestamp] >= DATEADD(day,-1,GETDATE()) THEN Longitude END) AS DECIMAL(14, 4)) AS LongDiff " & vbCrLf
            strSQL += "		,UserID " & vbCrLf
            strSQL += "	FROM PDA_LocationLog " & vbCrLf
            strSQL += "	GROUP BY UserID " & vbCrLf
            strSQL += ")  AS LatestLocation ON LatestLocation.UserID = [User].ID " & vbCrLf
            strSQL += "JOIN PDA_LocationLog ON PDA_LocationLog.ID = LatestLocation.ID " & vbCrLf
            strSQL += "OUTER APPLY  " & vbCrLf
            strSQL += "( " & vbCrLf
            ' A limit of 0 makes the APPLY return nothing, so every driver row keeps NULL manifest
            ' columns.
            strSQL += $"	SELECT TOP {iManifestLimit}  " & vbCrLf
            strSQL += "		 TMS_Manifest.ID AS ManifestID " & vbCrLf
            strSQL += "		,TMS_Manifest.ManifestNumber " & vbCrLf
            strSQL += "		,TMS_Manifest.StatusID " & vbCrLf
            strSQL += "		,P_ManifestStatus.Description AS ManifestStatus " & vbCrLf
            strSQL += "		,TMS_Manifest.DateEntered " & vbCrLf
            ' Builds one comma-joined list of the manifest's fleets. For fleets A1 (RIG) and B2
            ' (VAN), FOR XML PATH('') gives ", A1 (RIG), B2 (VAN)" and STUFF removes the first two
            ' characters.
            strSQL += "       ,STUFF(( " & vbCrLf
            strSQL += "            SELECT ', ' + Fleet.FleetNo + ' (' + TMS_VehicleType.Code + ')' " & vbCrLf
            strSQL += "            FROM TMS_ManifestFleet " & vbCrLf
            strSQL += "            LEFT JOIN Fleet ON Fleet.ID = TMS_ManifestFleet.FleetID " & vbCrLf
            strSQL += "            LEFT JOIN TMS_VehicleType ON TMS_VehicleType.ID = Fleet.VehicleTypeID " & vbCrLf
            strSQL += "            WHERE TMS_ManifestFleet.ManifestId = TMS_Manifest.ID " & vbCrLf
            strSQL += "            ORDER BY TMS_ManifestFleet.ManifestId " & vbCrLf
            strSQL += "            FOR XML PATH('') " & vbCrLf
            strSQL += "        ), 1, 2, '') AS Fleet " & vbCrLf
            strSQL += "	FROM  " & vbCrLf
            strSQL += "	    TMS_Manifest  " & vbCrLf
            strSQL += "	JOIN Param P_ManifestStatus ON TMS_Manifest.StatusID = P_ManifestStatus.ID  " & vbCrLf
            strSQL += "	WHERE TMS_Manifest.DriverID = TMS_Driver.ID " & vbCrLf
            ' Filtering here, before TOP, means the manifest limit counts only manifests with a
            ' wanted status.
            If lstManifestStatus.Any Then strSQL += $" AND TMS_Manifest.StatusID IN ({String.Join(",", lstManifestStatus)}) "
            strSQL += "	ORDER BY ManifestID DESC " & vbCrLf
            strSQL += ") AS Manifests " & vbCrLf
            strSQL += "OUTER APPLY   " & vbCrLf
            strSQL += "(   " & vbCrLf
            strSQL += $"	SELECT TOP {iConsignmentLimit}  " & vbCrLf
            strSQL += "		 TMS_Consignment.ID AS ConsignmentID   " & vbCrLf
            strSQL += "		,TMS_Consignment.Consignment_Number   " & vbCrLf
            strSQL += "		,TMS_TransportPackage.ID AS PackageID   " & vbCrLf
            strSQL += "		,TMS_TransportPackage.PackageNumber   " & vbCrLf
            strSQL += "		,P_ManifestStatus.NumField1 AS TrackingStatus   " & vbCrLf
            ' A line counts as a package only when its TransportPackageID is greater than 0; a
            ' NULL ID is treated as 0.
            strSQL += "		,CASE WHEN ISNULL(ML.TransportPackageID, 0) > 0 THEN 1 ELSE 0 END AS IsPackage   " & vbCrLf
            strSQL += "	FROM    " & vbCrLf
            strSQL += "		TMS_Manifest  " & vbCrLf
            strSQL += "	JOIN  " & vbCrLf
            strSQL += "	(  " & vbCrLf
            strSQL += "		SELECT  " & vbCrLf
            strSQL += "		    ManifestID, ConsignmentID, LineStatusID, TransportPackageID  " & vbCrLf
            strSQL += "	    FROM TMS_ManifestLine  " & vbCrLf
            ' The GROUP BY removes duplicate lines. A consignment that has lines with different
            ' statuses or packages still appears once per combination.
            strSQL += "	    GROUP BY ManifestID, ConsignmentID, LineStatusID, TransportPackageID  " & vbCrLf
            strSQL += "     ) ML ON TMS_Manifest.ID = ML.ManifestID  " & vbCrLf
            strSQL += "	 LEFT JOIN Param P_ManifestStatus ON P_ManifestStatus.ID = ML.LineStatusID  " & vbCrLf
            strSQL += "	 LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = ML.ConsignmentID  " & vbCrLf
            strSQL += "	 LEFT JOIN TMS_TransportPackage ON TMS_TransportPackage.ID = ML.TransportPackageID  " & vbCrLf
            strSQL += "   WHERE ML.ManifestID = Manifests.ManifestID " & vbCrLf
            strSQL += "   ORDER BY ConsignmentID DESC  " & vbCrLf
            strSQL += ") AS Consignments  " & vbCrLf


            ' These filters test columns produced by OUTER APPLY. A NULL there fails every
            ' comparison, so once any manifest, consignment, fleet, status or date filter is set,
            ' drivers without a matching manifest drop out of the result.
            If lstManifestStatus.Any Then lstFilters.Add($"Manifests.StatusID IN ({String.Join(",", lstManifestStatus)})")
            If lConsignmentID > 0 Then lstFilters.Add($" Consignments.ConsignmentID = {lConsignmentID} ")
            If lManifestID > 0 Then lstFilters.Add($" Manifests.ManifestID = {lManifestID} ")
            If lFleetID > 0 Then lstFilters.Add($" Manifests.ManifestID IN (SELECT ManifestID FROM TMS_ManifestFleet WHERE FleetID = {lFleetID}) ")
            If lDriverID > 0 Then lstFilters.Add($" TMS_Driver.ID = {lDriverID} ")
            ' An unset DateTime equals Nothing, its default value, so passing Nothing or
            ' Date.MinValue leaves that end of the date range open. Date2SQL formats the date for
            ' the query.
            If dtManifestFrom <> Nothing Then lstFilters.Add($" Manifests.DateEntered >= {typConnection.dbcConnector.Date2SQL(dtManifestFrom)} ")
            If dtManifestTo <> Nothing Then lstFilters.Add($" Manifests.DateEntered <= {typConnection.dbcConnector.Date2SQL(dtManifestTo)} ")

            If lstFilters.Count > 0 Then
                strSQL += " WHERE " & String.Join(" AND ", lstFilters)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function


End Class
