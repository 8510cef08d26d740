Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Time zones ([TimeZone]: Offset from UTC in minutes, DSTUsedFlag) with their daylight saving
''' periods ([TimeZoneDSTDate], one hour more between StartDate and EndDate), and the conversion
''' of a local time to UTC.
''' </summary>
Public Class clsTimeZone

    ''' <summary>The time zone; a new one (ID 0, offset 0) when none is found.</summary>
    Public Shared Function GetTimeZone(ByVal lTimeZoneID As Long, ByVal bLoadDSTDates As Boolean, ByVal typConnection As IConnectionVars) As cls_TimeZone
        Dim typTimeZone As New cls_TimeZone
        Try
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [ID], [Offset], [DSTUsedFlag] FROM [TimeZone] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lTimeZoneID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return typTimeZone
                Case TrueFalseErrorType._True
                    Return typTimeZone
            End Select
            With dtsData.Tables(0).Rows(0)
                typTimeZone.ID = CLng(.Item("ID"))
                If Not IsDBNull(.Item("Offset")) Then typTimeZone.Offset = CInt(.Item("Offset"))
                If Not IsDBNull(.Item("DSTUsedFlag")) Then typTimeZone.DSTUsedFlag = CType(CInt(.Item("DSTUsedFlag")), YesNoType)
            End With
            If bLoadDSTDates Then
                Dim dtsDates As DataSet = typConnection.dbcConnector.GetDataSet(clsTimeZoneDSTDate.GetSQL_TimeZoneDSTDate(typConnection, " WHERE [TimeZoneID] = @TimeZoneID"), "Table", New Hashtable From {{"@TimeZoneID", lTimeZoneID}})
                If typConnection.dbcConnector.DatasetIsEmpty(dtsDates) = TrueFalseErrorType._False Then
                    Dim dtvDates As New DataView(dtsDates.Tables(0))
                    For lRow As Long = 0 To dtvDates.Count - 1
                        typTimeZone.DSTDates.Add(clsTimeZoneDSTDate.Populate_TimeZoneDSTDate(dtvDates, typConnection, lRow))
                    Next
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTimeZone
    End Function

    ''' <summary>
    ''' The UTC time of a local time of the zone: its offset, plus an hour inside one of its
    ''' daylight saving periods. Without a zone (ID 0) the time is returned as it is.
    ''' </summary>
    Public Shared Function GetDateInUTC(ByVal dteLocal As Date, ByVal lTimeZoneID As Long, ByVal typConnection As IConnectionVars) As Date
        Try
            If lTimeZoneID <= 0 OrElse dteLocal = Date.MinValue Then Return dteLocal
            Dim typTimeZone As cls_TimeZone = GetTimeZone(lTimeZoneID, True, typConnection)
            Dim iOffset As Integer = typTimeZone.Offset
            If typTimeZone.DSTUsedFlag = YesNoType.Yes Then
                For Each typDST As cls_TimeZoneDSTDate In typTimeZone.DSTDates
                    If dteLocal >= typDST.StartDate AndAlso dteLocal < typDST.EndDate Then
                        iOffset += 60
                        Exit For
                    End If
                Next
            End If
            Return dteLocal.AddMinutes(-iOffset)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dteLocal
    End Function

End Class
