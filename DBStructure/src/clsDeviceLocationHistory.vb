' Loads a device's or driver's location history for a date range and turns each result row into a
' cls_TMS_DeviceLocationHistory object. GetDeviceLocationHistory gets the statement text from
' GetSQL_DeviceLocationHistory, runs it through the connector held by typConnection, and passes a
' dataset that has rows to Populate_DeviceLocationHistory. Connector errors and exceptions go to
' typConnection's error handler instead of being thrown, so callers get a list back, empty when
' nothing was found or the query failed.
Imports DBConnector
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports System.Text

Public Class clsDeviceLocationHistory

    ''' <summary>
    ''' DatasetIsEmpty gives a three-way status, and only the False status, meaning rows are
    ''' present, is mapped. Empty and Error both leave the list empty. The date range goes both into
    ''' the SQL and to the mapper, which filters again on the start date.
    ''' </summary>
    Public Shared Function GetDeviceLocationHistory(sDeviceID As String, lDriverID As Long, dteDateFrom As Date, dteDateTo As Date, typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_TMS_DeviceLocationHistory)

        Dim lstDeviceLocations As New List(Of cls_TMS_DeviceLocationHistory)

        Try

            Dim sSQL As String = GetSQL_DeviceLocationHistory(sDeviceID, lDriverID, dteDateFrom, dteDateTo, typConnection)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Empty
                    'No results found
                Case TrueFalseErrorType.Error
                    ' The connector's stored exception is reported here but not cleared;
                    ' Populate_DeviceLocationHistory clears it in the same case.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    'Report error and exit
                Case TrueFalseErrorType.False
                    lstDeviceLocations = Populate_DeviceLocationHistory(dtsDataset, dteDateFrom, dteDateTo, typConnection)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstDeviceLocations

    End Function

    ''' <summary>
    ''' Reduces the ImageURL column to a bare image name by removing a leading "../Images/", a
    ''' trailing ".png", then any trailing dots. For example, "../Images/truck.png" becomes "truck"
    ''' and "marker..png" becomes "marker". A null column gives Nothing.
    ''' </summary>
    Private Shared Function GetLocationImageName(dr As DataRow)
        Dim imageUrl As String = dr.Field(Of String)("ImageURL")
        If imageUrl Is Nothing Then Return Nothing
        If imageUrl.StartsWith("../Images/") Then
            imageUrl = imageUrl.Substring("../Images/".Length)
        End If

        If imageUrl.EndsWith(".png") Then
            ' Keeps the first Len - 4 characters, so "car.png" (7 characters) keeps "car".
            imageUrl = imageUrl.Substring(0, Len(imageUrl) - ".png".Length)
        End If

        imageUrl = imageUrl.TrimEnd("."c)
        Return imageUrl
    End Function

    ''' <summary>
    ''' Used for every column except ImageURL.
    ''' </summary>
    Private Shared Function NullToNothing(value As Object) As Object
        If IsDBNull(value) Then Return Nothing
        Return value
    End Function

    ''' <summary>
    ''' Public so that a dataset fetched elsewhere can be mapped, which is why the emptiness check
    ''' is repeated here. Only rows whose Timestamp is on or after dteDateFrom are kept.
    ''' </summary>
    Public Shared Function Populate_DeviceLocationHistory(ByVal dtsDataset As DataSet, dteDateFrom As Date, dteDateTo As Date, typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_TMS_DeviceLocationHistory)

        Dim lstDeviceLocations As New List(Of cls_TMS_DeviceLocationHistory)

        Try

            Dim start As Date = DateTime.Now
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Empty
                    'No results found
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Clears the connector's stored exception after it has been reported.
                    typConnection.dbcConnector.ClearErrorException()
                    'Report error and exit
                Case TrueFalseErrorType.False
                    For Each dr As DataRow In dtsDataset.Tables(0).Rows
                        ' Late-bound comparison on the raw column value. An exception on any row
                        ' ends the loop in the Catch, which reports it and returns the rows mapped
                        ' so far.
                        If dr("Timestamp") >= dteDateFrom Then

                            With dr


                                ' A null column is read as Nothing, so the property gets its
                                ' default value and the row is still added.
                                Dim clsDeviceLocationHistory As New cls_TMS_DeviceLocationHistory

                                clsDeviceLocationHistory.ID = NullToNothing(.Item("ID"))
                                clsDeviceLocationHistory.Timeslot = NullToNothing(.Item("Timeslot"))
                                clsDeviceLocationHistory.DeviceID = NullToNothing(.Item("DeviceID"))
                                clsDeviceLocationHistory.UserID = NullToNothing(.Item("UserID"))
                                clsDeviceLocationHistory.Timestamp = NullToNothing(.Item("Timestamp"))
                                clsDeviceLocationHistory.Latitude = NullToNothing(.Item("Latitude"))
                                clsDeviceLocationHistory.Longitude = NullToNothing(.Item("Longitude"))
                                clsDeviceLocationHistory.Speed = NullToNothing(.Item("Speed"))
                                clsDeviceLocationHistory.Course = NullToNothing(.Item("Course"))
                                clsDeviceLocationHistory.Altitude = NullToNothing(.Item("Altitude"))
                                clsDeviceLocationHistory.Accuracy = NullToNothing(.Item("Accuracy"))
                                clsDeviceLocationHistory.ServerDatetime = NullToNothing(.Item("ServerDatetime"))
                                clsDeviceLocationHistory.DriverName = NullToNothing(.Item("DriverName"))
                                clsDeviceLocationHistory.DeviceName = NullToNothing(.Item("DeviceName"))
                                clsDeviceLocationHistory.MachineName = NullToNothing(.Item("MachineName"))
                                ' The source column is named "Event", not "EventID".
                                clsDeviceLocationHistory.EventID = NullToNothing(.Item("Event"))
                                ' Gets the trimmed name from GetLocationImageName instead of the
                                ' raw column text.
                                clsDeviceLocationHistory.ImageURL = GetLocationImageName(dr)
                                clsDeviceLocationHistory.Timestep = NullToNothing(.Item("Timestep"))


                                lstDeviceLocations.Add(clsDeviceLocationHistory)
                            End With
                        End If
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstDeviceLocations

    End Function

    ''' <summary>
    ''' Builds an EXEC call with named parameters. The device ID and both dates go through the
    ''' connector's Str2SQL and Date2SQL, and the driver ID is written as a plain number. Each
    ''' parameter is on its own line, with a trailing comma on every line except the last.
    ''' </summary>
    Public Shared Function GetSQL_DeviceLocationHistory(sDeviceID As String, lDriverID As Long, dteDateFrom As Date, dteDateTo As Date, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As New StringBuilder

        Try
            sSQL.AppendLine(" EXEC dbo.GetDeviceLocationsV2 ")
            sSQL.AppendLine($" @DeviceID = {typConnection.dbcConnector.Str2SQL(sDeviceID)}, ")
            sSQL.AppendLine($" @DriverID = {lDriverID}, ")
            sSQL.AppendLine($" @StartDateTime = {typConnection.dbcConnector.Date2SQL(dteDateFrom)}, ")
            sSQL.AppendLine($" @EndDateTime = {typConnection.dbcConnector.Date2SQL(dteDateTo)}, ")
            ' Fixed value; it does not depend on any argument.
            sSQL.AppendLine(" @MaxTimeSlots = 1440")

            Return sSQL.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception, and returns whatever text was built before it.
        Return sSQL.ToString()

    End Function

End Class
