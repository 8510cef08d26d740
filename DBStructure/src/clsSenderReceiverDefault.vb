''' <summary>
''' Reads the pricing defaults set for a sender, receiver and debtor (SenderReceiverDefault), such
''' as whether the consignment minimum and hand unload charges apply.
''' </summary>
Public Class clsSenderReceiverDefault

    ''' <summary>
    ''' The active defaults for the sender, receiver and debtor. 0 in a stored column stands for any
    ''' value, and the row naming the most of the three wins; a new (empty) set when none.
    ''' </summary>
    Public Shared Function GetSenderReceiverDefault(ByVal lSenderID As Long, ByVal lReceiverID As Long, ByVal lDebtorID As Long, ByVal typConnection As IConnectionVars) As cls_SenderReceiverDefault
        ' Returned unchanged when no row matches, when the connector reports an error, or when an
        ' exception is caught, so callers always get an object and never Nothing.
        Dim typDefault As New cls_SenderReceiverDefault
        Try
            ' A 0 column matches any ID, and the last condition excludes the all-zero row. Rows
            ' are ranked by debtor match, then sender match, then receiver match. For sender 5,
            ' receiver 7 and debtor 9, row (0,0,9) outranks (5,7,0), because DebtorID is compared
            ' first. The lowest ID settles ties.
            Dim sSQL As String = "SELECT * FROM [SenderReceiverDefault] WHERE [Active] = 1" &
                                 " AND [SenderID] IN (0, @SenderID) AND [ReceiverID] IN (0, @ReceiverID) AND [DebtorID] IN (0, @DebtorID)" &
                                 " AND ([SenderID] <> 0 OR [ReceiverID] <> 0 OR [DebtorID] <> 0)" &
                                 " ORDER BY [DebtorID] DESC, [SenderID] DESC, [ReceiverID] DESC, [ID]"
            ' The three IDs go in as named parameters rather than being joined into the SQL text.
            Dim dtsDefaults As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@SenderID", lSenderID}, {"@ReceiverID", lReceiverID}, {"@DebtorID", lDebtorID}})
            ' Only False (rows found) fills the object. True leaves the new empty set, and Error
            ' reports the connector's exception but still returns the empty set.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDefaults)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Only the first row is read, so the ORDER BY above alone decides which
                    ' default applies.
                    Dim drwDefault As DataRow = dtsDefaults.Tables(0).Rows(0)
                    With typDefault
                        ' Val turns empty or non-numeric text into 0, so a missing value reads as
                        ' 0.
                        .ID = Val(clsCommonFunctions.ColumnValue(drwDefault, "ID"))
                        .SenderID = Val(clsCommonFunctions.ColumnValue(drwDefault, "SenderID"))
                        .ReceiverID = Val(clsCommonFunctions.ColumnValue(drwDefault, "ReceiverID"))
                        .DebtorID = Val(clsCommonFunctions.ColumnValue(drwDefault, "DebtorID"))
                        .ApplyConMinimumFlag = Val(clsCommonFunctions.ColumnValue(drwDefault, "ApplyConMinimumFlag"))
                        .DoNotApplyConMinimumFlag = Val(clsCommonFunctions.ColumnValue(drwDefault, "DoNotApplyConMinimumFlag"))
                        .ApplyHandUnloadFlag = Val(clsCommonFunctions.ColumnValue(drwDefault, "ApplyHandUnloadFlag"))
                        .DoNotApplyHandUnloadFlag = Val(clsCommonFunctions.ColumnValue(drwDefault, "DoNotApplyHandUnloadFlag"))
                        .MandatoryCubicFlag = Val(clsCommonFunctions.ColumnValue(drwDefault, "MandatoryCubicFlag"))
                        .MandatoryWeightFlag = Val(clsCommonFunctions.ColumnValue(drwDefault, "MandatoryWeightFlag"))
                        .ConsolidateInwardConsignments = Val(clsCommonFunctions.ColumnValue(drwDefault, "ConsolidateInwardConsignments"))
                        .Active = Val(clsCommonFunctions.ColumnValue(drwDefault, "Active"))
                        .CreatedByID = Val(clsCommonFunctions.ColumnValue(drwDefault, "CreatedByID"))
                        .UpdatedByID = Val(clsCommonFunctions.ColumnValue(drwDefault, "UpdatedByID"))
                        ' The dates are set only when the column has text. Otherwise the
                        ' properties keep their defaults instead of CDate failing on an empty
                        ' value.
                        If clsCommonFunctions.ColumnValue(drwDefault, "DateCreated") <> "" Then .DateCreated = CDate(drwDefault("DateCreated"))
                        If clsCommonFunctions.ColumnValue(drwDefault, "LastUpdated") <> "" Then .LastUpdated = CDate(drwDefault("LastUpdated"))
                    End With
            End Select
        Catch ex As Exception
            ' After the error is reported, the object is still returned and may be partly filled.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDefault
    End Function


End Class
