''' <summary>
''' Reads the area to area links (AreaToArea), which give the charge zone between a sender area
''' and a receiver area for the debtors listed against them (AreaToAreaCustomer).
''' </summary>
Public Class clsAreaToArea

    ''' <summary>
    ''' The active link from the sender area to the receiver area (or the other way round when the
    ''' link is reciprocal) that lists the debtor; a new link (ID 0) when none.
    ''' </summary>
    Public Shared Function GetAreaToArea(ByVal lSenderAreaID As Long, ByVal lReceiverAreaID As Long, ByVal lDebtorID As Long, ByVal typConnection As IConnectionVars) As cls_AreaToArea
        Dim typAreaToArea As New cls_AreaToArea
        Try
            ' Matches a link stored in the asked direction or, when ReciprocalFlag is 1, one
            ' stored the other way round; the EXISTS keeps only links that list the debtor. The
            ' ORDER BY puts forward links first and then the lowest ID. With sender 5 and receiver
            ' 9, a link 5→9 is chosen over a reciprocal 9→5 even when 9→5 has the smaller ID.
            Dim sSQL As String = "SELECT A.* FROM [AreaToArea] AS A " &
                                 " WHERE A.[Active] = 1 " &
                                 " AND ((A.[SenderAreaID] = @SenderAreaID AND A.[ReceiverAreaID] = @ReceiverAreaID)" &
                                 "   OR (A.[ReciprocalFlag] = 1 AND A.[SenderAreaID] = @ReceiverAreaID AND A.[ReceiverAreaID] = @SenderAreaID))" &
                                 " AND EXISTS (SELECT 1 FROM [AreaToAreaCustomer] AS C WHERE C.[AreaToAreaID] = A.[ID] AND C.[DebtorID] = @DebtorID)" &
                                 " ORDER BY CASE WHEN A.[SenderAreaID] = @SenderAreaID THEN 0 ELSE 1 END, A.[ID]"
            Dim dtsLinks As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@SenderAreaID", lSenderAreaID}, {"@ReceiverAreaID", lReceiverAreaID}, {"@DebtorID", lDebtorID}})
            ' When no link qualifies, neither case runs and the new link with ID 0 is returned. An
            ' Error is reported and also ends with that empty link.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsLinks)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim drwLink As DataRow = dtsLinks.Tables(0).Rows(0)
                    With typAreaToArea
                        ' Val turns empty or non-numeric column text into 0, so any numeric column
                        ' that ColumnValue returns as empty reads as 0 instead of failing.
                        .ID = Val(clsCommonFunctions.ColumnValue(drwLink, "ID"))
                        .SenderAreaID = Val(clsCommonFunctions.ColumnValue(drwLink, "SenderAreaID"))
                        .ReceiverAreaID = Val(clsCommonFunctions.ColumnValue(drwLink, "ReceiverAreaID"))
                        .ChargeZoneID = Val(clsCommonFunctions.ColumnValue(drwLink, "ChargeZoneID"))
                        .NumberKMs = Val(clsCommonFunctions.ColumnValue(drwLink, "NumberKMs"))
                        .NumberHours = Val(clsCommonFunctions.ColumnValue(drwLink, "NumberHours"))
                        ' For a reversed reciprocal match, SenderAreaID and ReceiverAreaID are
                        ' copied as stored, so they come out swapped relative to the arguments.
                        .ReciprocalFlag = Val(clsCommonFunctions.ColumnValue(drwLink, "ReciprocalFlag"))
                        .Active = Val(clsCommonFunctions.ColumnValue(drwLink, "Active"))
                        .CreatedByID = Val(clsCommonFunctions.ColumnValue(drwLink, "CreatedByID"))
                        .UpdatedByID = Val(clsCommonFunctions.ColumnValue(drwLink, "UpdatedByID"))
                        ' A date is set only when its column text is not empty; otherwise the
                        ' object's default date stays. CDate converts the raw column value.
                        If clsCommonFunctions.ColumnValue(drwLink, "DateCreated") <> "" Then .DateCreated = CDate(drwLink("DateCreated"))
                        If clsCommonFunctions.ColumnValue(drwLink, "DateUpdated") <> "" Then .DateUpdated = CDate(drwLink("DateUpdated"))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typAreaToArea
    End Function


End Class
