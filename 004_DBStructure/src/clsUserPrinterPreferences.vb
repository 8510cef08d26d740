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
            Dim dtsPreference As DataSet = GetDataSet("SELECT TOP 1 [ID], [UserID], [ReportItemID], [Destination], [PrinterName] FROM [UserPrinterPreferences] " &
                                                      "WHERE [UserID] = @UserID AND [ReportItemID] = @ReportItemID ORDER BY [ID]", htParameters, typConnection)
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

    Private Shared Function GetDataSet(ByVal sSQL As String, ByVal htParameters As Hashtable, ByVal typConnection As IConnectionVars) As DataSet
        Dim dtsReturn As New DataSet
        Using cnnConnection As System.Data.Common.DbConnection = typConnection.dbcConnector.GetNewConnection()
            Using cmdCommand As System.Data.Common.DbCommand = cnnConnection.CreateCommand()
                cmdCommand.CommandText = sSQL
                For Each dicEntry As DictionaryEntry In htParameters
                    Dim prmParameter As System.Data.Common.DbParameter = cmdCommand.CreateParameter()
                    prmParameter.ParameterName = "@" & CStr(dicEntry.Key)
                    prmParameter.Value = dicEntry.Value
                    cmdCommand.Parameters.Add(prmParameter)
                Next
                If cnnConnection.State <> ConnectionState.Open Then cnnConnection.Open()
                Dim dtbTable As New DataTable("Table")
                Using rdrReader As System.Data.Common.DbDataReader = cmdCommand.ExecuteReader()
                    dtbTable.Load(rdrReader)
                End Using
                dtsReturn.Tables.Add(dtbTable)
            End Using
        End Using
        Return dtsReturn
    End Function

End Class
