''' <summary>
''' The [UserPrinterPreferences] table: the output destination and printer a user chose for a
''' report item (a LANTAVIA_FORMS_REPORT_ITEM parameter row).
''' </summary>
Public Class clsUserPrinterPreferences

    ''' <summary>
    ''' The logged-in user's preference for report item lReportItemID (the parameter row's ID); an
    ''' entity with ID 0 when the user has none.
    ''' </summary>
    Public Shared Function GetPrinterPreference(ByVal lReportItemID As Long, ByVal typConnection As IConnectionVars) As cls_UserPrinterPreferences
        Dim typReturn As New cls_UserPrinterPreferences
        Try
            Dim htParameters As New Hashtable
            htParameters.Add("UserID", typConnection.chlHandler.UserID)
            htParameters.Add("ReportItemID", lReportItemID)
            Dim dtsPreference As DataSet = typConnection.dbcConnector.GetDataSet("SELECT TOP 1 [ID], [UserID], [ReportItemID], [Destination], [PrinterName] FROM [UserPrinterPreferences] " &
                                                      "WHERE [UserID] = @UserID AND [ReportItemID] = @ReportItemID ORDER BY [ID]", "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPreference)
                Case TrueFalseErrorType.None
                    With dtsPreference.Tables(0).Rows(0)
                        typReturn.ID = CLng(Val(.Item("ID").ToString))
                        typReturn.UserID = CLng(Val(.Item("UserID").ToString))
                        typReturn.ReportItemID = CLng(Val(.Item("ReportItemID").ToString))
                        typReturn.Destination = CType(CInt(Val(.Item("Destination").ToString)), enumLANTAVIAFormsOutputDestination)
                        typReturn.PrinterName = .Item("PrinterName").ToString
                    End With
                Case TrueFalseErrorType.ErrorEncountered
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' The logged-in user's preference for the report item eReportItem names.
    ''' </summary>
    Public Shared Function GetPrinterPreference_ReportItem(ByVal eReportItem As enumLANTAVIAFormsReportItem, ByVal typConnection As IConnectionVars) As cls_UserPrinterPreferences
        Dim lReportItemID As Long = clsParamVar.GetID(typConnection, "LANTAVIA_FORMS_REPORT_ITEM", CInt(eReportItem), ReturnTypes.NumField1, False)
        Return GetPrinterPreference(lReportItemID, typConnection)
    End Function

End Class
