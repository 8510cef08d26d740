' Builds, stores, re-exports and cancels FCM registers, which collect consignment invoices into
' one exportable file. Insert_FCMRegister has Build_FCMFile_Lines fill the FCM lines from
' TMS_Consignment rows selected by GetSQL_GetConsignmentIDs. It then inserts the header and detail
' rows in one transaction, marks the invoices, generates the file, stores it against the header
' and offers it for saving to disk. LoadFCMTxnToGrid fills the selection grid with eligible
' invoices, ExportFCMFile re-saves a stored file, and CancelFCMFile releases a register's
' invoices. Two shared fields cache lookups across calls.
Imports System.Windows.Forms
Imports LANTAVIA
Imports LANTAVIA.Entities

Public Class clsFCMRegister


    ''' <summary>
    ''' Status lookup that CancelFCMFile creates on first use; it is then reused by every later call
    ''' in the process.
    ''' </summary>
    Public Shared typFCMRegisterStatusVar As clsFCMRegisterStatusVar
    ''' <summary>
    ''' Cached ID of the invoice record type. Zero means it has not been looked up yet, and
    ''' GetSQL_LoadInvoiceTxnToGrid fills it on first use.
    ''' </summary>
    Public Shared lInvCredType_Invoice As Long


    ''' <summary>
    ''' Returns True only when the final commit succeeds. Through ByRef it writes the new header ID,
    ''' the RegisterNo and each detail's FCMRegisterHeaderID back into the caller's object. The
    ''' caller must supply .Detail entries carrying InvoiceID, plus the .FCM object.
    ''' </summary>
    Public Shared Function Insert_FCMRegister(ByRef typFCMRegisterHeader As cls_FCMRegisterHeader,
                                              ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim fdlg As New SaveFileDialog
            Dim lRegisterID As Long = 0
            Dim sRegisterNo As String = ""
            Dim sRegisterNo_Variable As String = " @RegisterNo "

            ' The lines are built before any transaction starts. A failure here, including the
            ' case where no consignments match, returns without touching the database.
            If Build_FCMFile_Lines(typFCMRegisterHeader, typConnection) = False Then
                Return False
            End If

            sSQL = sSQL & " DECLARE " & sRegisterNo_Variable & " AS Nvarchar(50)" & vbNewLine
            ' The register number is produced by an SQL expression assigned to a T-SQL variable,
            ' so the header insert in the same batch can use it. VB only learns the value when it
            ' is read back after the details are saved.
            sSQL = sSQL & " SET " & sRegisterNo_Variable & " = (" & clsCommonFunctions.GenerateNumber(typConnection, "FCM_REGISTER", "", "", False) & " ) " & vbNewLine

            sSQL = sSQL & clsFCMRegisterHeader.GetSQL_Insert_FCMRegisterHeader(typFCMRegisterHeader, typConnection, sRegisterNo_Variable) & vbNewLine

            typConnection.dbcConnector.BeginTransaction()

            If typConnection.dbcConnector.ExecTransaction(sSQL) Then

                ' Identity is read straight after the header batch, so it holds the new header's
                ' ID, and every detail row below is linked to it.
                lRegisterID = typConnection.dbcConnector.Identity
                typFCMRegisterHeader.ID = lRegisterID

                With typFCMRegisterHeader

                    sSQL = ""

                    ' Each detail adds its insert plus an exported-flag update on its invoice. All
                    ' of these go out as one second batch inside the same transaction.
                    For i = 0 To .Detail.Length - 1

                        .Detail(i).FCMRegisterHeaderID = lRegisterID

                        sSQL = sSQL & clsFCMRegisterDetail.GetSQL_Insert_FCMRegisterDetail(.Detail(i), typConnection) & vbNewLine

                        sSQL = sSQL & clsInvoiceHeader.GetSQL_UpdateExportedFlag(.Detail(i).InvoiceID, LANTAVIA.Enums.YesNoType.Yes, typConnection)

                    Next

                End With

                ' If this batch fails, bReturnValue stays False and the transaction is rolled back
                ' below, without an error message from this method.
                If typConnection.dbcConnector.ExecTransaction(sSQL) Then

                    With typFCMRegisterHeader

                        ' The number was generated on the server, so it is read back by header ID
                        ' before the file is built.
                        sRegisterNo = clsFCMRegisterHeader.GetRegisterNo(lRegisterID, typConnection)

                        .RegisterNo = sRegisterNo

                        ' GenerateFCMFile works on the .FCM lines that Build_FCMFile_Lines filled
                        ' at the start.
                        If clsFCM.GenerateFCMFile(.FCM, sRegisterNo, typConnection) Then

                            ' Storing the file in the database decides the result. The disk save
                            ' that follows does not change it.
                            bReturnValue = clsFCMRegisterHeader.SaveFCMFileToDatabase(.FCM.FileContent, .FCM.Filename_ForExport, lRegisterID, typConnection)

                            If bReturnValue Then

                                'get a file to save to
                                fdlg.Filter = "ABA Files (*.ABA)|*.ABA"
                                fdlg.FileName = .FCM.Filename_ForExport

                                ' Cancelling this dialog does not undo anything: bReturnValue is
                                ' already True, so the transaction still commits. Any disk file is
                                ' written before the commit.
                                If fdlg.ShowDialog(typConnection.chlHandler.ApplicationObject) = DialogResult.OK Then

                                    Dim writer As New System.IO.StreamWriter(fdlg.FileName, False)
                                    writer.Write(.FCM.FileContent.ToString)
                                    writer.Close()

                                End If

                            End If

                        End If

                    End With

                End If

            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                bReturnValue = False

            End If

            If bReturnValue = True Then

                ' The commit's own result becomes the return value.
                bReturnValue = typConnection.dbcConnector.CommitTransaction()

            Else

                'rollback the transaction
                typConnection.dbcConnector.RollbackTransaction()

            End If

        Catch Ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)

            typConnection.dbcConnector.RollbackTransaction()

        End Try

        Return bReturnValue

    End Function


    ''' <summary>
    ''' Returns True only when at least one consignment row was read into .FCM.Detail. An empty
    ''' result returns False without a message, and a database error is reported and also returns
    ''' False.
    ''' </summary>
    Public Shared Function Build_FCMFile_Lines(ByRef typFCMRegisterHeader As cls_FCMRegisterHeader,
                                               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_GetConsignmentIDs(typFCMRegisterHeader, typConnection)

            Dim myDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim i As Integer
            Dim myResultState As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(myDataSet)

            If myResultState = LANTAVIA.Enums.TrueFalseErrorType.TrueVal Then

                Return False

            ElseIf myResultState = LANTAVIA.Enums.TrueFalseErrorType.ErrorOccured Then

                'error in a stored procedure
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            Else

                ' Resetting the array keeps lines from an earlier call on the same header from
                ' surviving.
                typFCMRegisterHeader.FCM.Detail = {}

                For i = 0 To myDataSet.Tables(0).Rows.Count - 1

                    ' The array grows by one for each row. Before the ReDim, Length equals i, so
                    ' the new upper bound is i. For the first row, Length 0 gives ReDim(0), which
                    ' is one element.
                    ReDim Preserve typFCMRegisterHeader.FCM.Detail(typFCMRegisterHeader.FCM.Detail.Length)

                    With myDataSet.Tables(0).Rows(i)

                        typFCMRegisterHeader.FCM.Detail(i) = New cls_FCM_Detail

                        typFCMRegisterHeader.FCM.Detail(i).ConsignmentNo = .Item("Consignment_Number")
                        ' Net combines two columns: SubTotal 100 with ExtraCharges 15 gives
                        ' NetAmount 115. Gross is taken from the stored Total, not recomputed.
                        typFCMRegisterHeader.FCM.Detail(i).NetAmount = CDec(.Item("SubTotal") + .Item("ExtraCharges"))
                        typFCMRegisterHeader.FCM.Detail(i).TaxAmount = CDec(.Item("Tax"))
                        typFCMRegisterHeader.FCM.Detail(i).GrossAmount = CDec(.Item("Total"))

                        typFCMRegisterHeader.FCM.Detail(i)._InvoiceID = CLng(.Item("InvoiceID"))

                    End With

                Next

                bReturnValue = True

            End If

        Catch Ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)

        End Try

        Return bReturnValue

    End Function


    ''' <summary>
    ''' Selects every consignment whose InvoiceID is among the header's detail invoices. An invoice
    ''' with several consignments yields one row for each of them.
    ''' </summary>
    Public Shared Function GetSQL_GetConsignmentIDs(ByVal typFCMRegisterHeader As cls_FCMRegisterHeader,
                                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Dim sReturnValue As String = ""
        Try
            Dim sInvoiceIDs As String = ""

            With typFCMRegisterHeader

                For i = 0 To .Detail.Length - 1

                    With .Detail(i)

                        ' A separator is added only between IDs, so invoices 12, 15 and 20 give
                        ' "12, 15, 20".
                        If sInvoiceIDs <> "" Then
                            sInvoiceIDs = sInvoiceIDs & ", "
                        End If
                        sInvoiceIDs = sInvoiceIDs & .InvoiceID

                    End With

                Next

            End With

            sReturnValue = sReturnValue & " SELECT "
            sReturnValue = sReturnValue & "   ID "
            sReturnValue = sReturnValue & " , Consignment_Number "
            sReturnValue = sReturnValue & " , InvoiceID "
            sReturnValue = sReturnValue & " , SubTotal "
            sReturnValue = sReturnValue & " , ExtraCharges "
            sReturnValue = sReturnValue & " , Tax "
            sReturnValue = sReturnValue & " , Total "
            sReturnValue = sReturnValue & " FROM "
            sReturnValue = sReturnValue & "   TMS_Consignment "
            sReturnValue = sReturnValue & " WHERE InvoiceID IN ( " & sInvoiceIDs & " ) "

        Catch Ex As Exception
            ' On error the caller receives a logging call in place of the SELECT and runs that
            ' instead.
            sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sReturnValue
    End Function


    ''' <summary>
    ''' Writes the content to a user-chosen .FCM file, replacing any existing file. Returns True
    ''' only when the user confirms the dialog and the write completes; cancelling returns False
    ''' without a message.
    ''' </summary>
    Private Shared Function SaveFCMFile(ByRef sFileContent As String,
                                        ByVal sDefaultFilename As String,
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False

        Try
            Dim fdlg As New SaveFileDialog

            'get a file to save to
            fdlg.Filter = "FCM Files (*.FCM)|*.FCM"
            fdlg.FileName = sDefaultFilename

            If fdlg.ShowDialog(typConnection.chlHandler.ApplicationObject) = DialogResult.OK Then

                Dim writer As New System.IO.StreamWriter(fdlg.FileName, False)
                writer.Write(sFileContent)

                writer.Close()

                bReturnValue = True

            End If

        Catch Ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)

        End Try

        Return bReturnValue

    End Function


    ''' <summary>
    ''' Gives the grid its full column layout with no rows. It is used when there is nothing to
    ''' search for yet.
    ''' </summary>
    Friend Shared Function GetInitialisedDataview(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView
        'Create initialised dataview for the search grid
        Dim dstSearchReturn As New DataSet

        Try
            With dstSearchReturn

                If .Tables("Table") Is Nothing Then
                    .Tables.Add("Table")
                End If
                'This set of code determines the structure of the dataset (the columns it contains), and the column order
                With .Tables("Table").Columns
                    .Add("InvoiceNo", GetType(String))
                    .Add("InvoiceDate", GetType(Date))
                    .Add("DebtorNo", GetType(String))
                    .Add("DebtorName", GetType(String))
                    .Add("TotalNetAmount", GetType(String))
                    .Add("TotalTaxAmount", GetType(String))
                    .Add("TotalGrossAmount", GetType(String))
                    .Add("Select", GetType(Integer))
                    .Add("DebtorID", GetType(Long))
                    .Add("InvoiceID", GetType(Long))
                    .Add("ID", GetType(Long))
                End With

                gcmlFunction.SetDefault(dstSearchReturn, "Table")

            End With

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return New DataView(dstSearchReturn.Tables(0))
    End Function

    ''' <summary>
    ''' Returns True unless an exception occurs. An eType other than the two handled values leaves
    ''' the grid's DataSource as it was. lFCMRegisterID is not used here.
    ''' </summary>
    Public Shared Function LoadFCMTxnToGrid(ByVal eType As LANTAVIA.Enums.eSearchFCMTxnType,
                                            ByRef grdGrid As LANTAVIAGrid.XtraDBGrid,
                                            ByVal lFCMRegisterID As Long,
                                            ByVal lDebtorID As Long,
                                            ByVal dtDateFrom As Date,
                                            ByVal dtDateTo As Date,
                                            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False

        Try
            Dim sSQL As String = ""

            Select Case eType

                Case LANTAVIA.Enums.eSearchFCMTxnType.SearchByInvoiceTxn

                    ' A debtor ID below 1 means none is chosen, so the grid gets the empty layout
                    ' instead of running a query.
                    If lDebtorID < 1 Then

                        grdGrid.DataSource = GetInitialisedDataview(typConnection)

                    Else
                        sSQL = GetSQL_LoadInvoiceTxnToGrid(lDebtorID, dtDateFrom, dtDateTo, typConnection)
                        grdGrid.DataSource = typConnection.dbcConnector.GetDataView(sSQL)

                    End If

                Case LANTAVIA.Enums.eSearchFCMTxnType.LoadFromHire

                    grdGrid.DataSource = GetInitialisedDataview(typConnection)

            End Select

            ' The resize runs after every branch, whichever data source was set.
            gcmlFunction.ResizeGrid(grdGrid, grdGrid.ColIndex("CustName"), 300)

            bReturnValue = True

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function


    Private Shared Function GetSQL_LoadInvoiceTxnToGrid(ByVal lDebtorID As Long,
                                                        ByVal dtDateFrom As Date,
                                                        ByVal dtDateTo As Date,
                                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sReturnValue As String = ""
        Try

            ' LoadData fills clsDebtorBAS_Variables.lInvoiceTypeID_Consignment, which the
            ' Numfield10 filter below relies on.
            clsDebtorBAS_Variables.LoadData(typConnection)

            ' The parameter is looked up only once and then kept in the shared field for later
            ' searches.
            If lInvCredType_Invoice = 0 Then
                lInvCredType_Invoice = typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", LANTAVIA.Enums.SearchParam_Types.FmsInvoiceType, 1, LANTAVIA.Enums.SearchParam_SortByTypes.None)
            End If

            sReturnValue = sReturnValue & " SELECT * "
            ' Wrapping the select as a derived table lets the outer ORDER BY use the InvoiceNo
            ' column by name.
            sReturnValue = sReturnValue & " FROM ( " & vbNewLine
            sReturnValue = sReturnValue & " SELECT " & vbNewLine
            sReturnValue = sReturnValue & "   [FMS_InvoiceHeader].ID AS [InvoiceID] " & vbNewLine
            sReturnValue = sReturnValue & " , [FMS_InvoiceHeader].CustID " & vbNewLine
            sReturnValue = sReturnValue & " , [FMS_InvoiceHeader].InvoiceNo " & vbNewLine
            sReturnValue = sReturnValue & " , [FMS_InvoiceHeader].DateField1 AS [InvoiceDate] " & vbNewLine
            ' Net amount is SubTotal plus extras, the same split Build_FCMFile_Lines uses for
            ' NetAmount.
            sReturnValue = sReturnValue & " , SubTotal + TotalExtras AS [TotalNetAmount] " & vbNewLine
            sReturnValue = sReturnValue & " , TotalTax               AS [TotalTaxAmount] " & vbNewLine
            sReturnValue = sReturnValue & " , TotalAmount            AS [TotalGrossAmount] " & vbNewLine
            sReturnValue = sReturnValue & " , " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorNo", "Debtor", "Debtor_ML", "DebtorNo") & vbNewLine
            sReturnValue = sReturnValue & " , " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorName", "Debtor", "Debtor_ML", "DebtorName") & vbNewLine
            ' Every row starts unselected, with 0 in the Integer Select column defined in
            ' GetInitialisedDataview.
            sReturnValue = sReturnValue & " , 0 AS [Select] " & vbNewLine
            sReturnValue = sReturnValue & " FROM "
            sReturnValue = sReturnValue & "   [FMS_InvoiceHeader] " & vbNewLine
            sReturnValue = sReturnValue & "   LEFT JOIN [Debtor] ON [Debtor].[ID] = [FMS_InvoiceHeader].CustID " & vbNewLine
            sReturnValue = sReturnValue & "   LEFT JOIN [Debtor_ML] ON [Debtor_ML].[DebtorID] = [Debtor].[ID] "
            ' Debtor number and name come from the multilingual table in the user's current
            ' language.
            sReturnValue = sReturnValue & "         AND [Debtor_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            sReturnValue = sReturnValue & " WHERE "
            sReturnValue = sReturnValue & "       [FMS_InvoiceHeader].[CustID] = " & lDebtorID & vbNewLine
            ' Both date bounds are inclusive and go through Date2SQL for formatting.
            sReturnValue = sReturnValue & "   AND [FMS_InvoiceHeader].[DateField1] >= " & typConnection.dbcConnector.Date2SQL(dtDateFrom) & vbNewLine
            sReturnValue = sReturnValue & "   AND [FMS_InvoiceHeader].[DateField1] <= " & typConnection.dbcConnector.Date2SQL(dtDateTo) & vbNewLine
            sReturnValue = sReturnValue & "   AND [FMS_InvoiceHeader].[Type_InvCred] = " & lInvCredType_Invoice & vbNewLine
            sReturnValue = sReturnValue & "   AND [FMS_InvoiceHeader].[Numfield10] = " & clsDebtorBAS_Variables.lInvoiceTypeID_Consignment
            ' CancelFCMFile sets FlagField3 back to 0, which makes a cancelled register's invoices
            ' match this filter again.
            sReturnValue = sReturnValue & "   AND [FMS_InvoiceHeader].[FlagField3] = " & 0 & vbNewLine
            ' Invoices in Draft or Cancelled status are never offered.
            sReturnValue = sReturnValue & "   AND [FMS_InvoiceHeader].[StatusID] NOT IN ( "
            sReturnValue = sReturnValue & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Draft, typConnection) & " , "
            sReturnValue = sReturnValue & clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Cancelled, typConnection) & " ) " & vbNewLine
            sReturnValue = sReturnValue & " ) AS [Invoices] " & vbNewLine
            sReturnValue = sReturnValue & " ORDER BY [InvoiceNo] "

        Catch Ex As Exception
            sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sReturnValue
    End Function


    ''' <summary>
    ''' Re-saves a register's stored file to disk. If the query errors or finds no row, empty
    ''' strings reach SaveFCMFile, so the dialog still opens with no default name. The result is
    ''' SaveFCMFile's.
    ''' </summary>
    Public Shared Function ExportFCMFile(ByVal lFCMRegisterID As Long,
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bReturnValue As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim dstReturn As DataSet
            Dim sFCMfilename As String = ""
            Dim sFCMFile As String = ""

            sSQL = "SELECT [FCM_File], [FCM_Filename] FROM [FCMRegisterHeader] WHERE [ID] = " & lFCMRegisterID
            dstReturn = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim eResultState As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstReturn)

            If eResultState = LANTAVIA.Enums.TrueFalseErrorType.ErrorOccured Then

                'error in a stored procedure
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            ElseIf eResultState = LANTAVIA.Enums.TrueFalseErrorType.FalseVal Then

                sFCMfilename = dstReturn.Tables(0).Rows(0)("FCM_Filename").ToString
                sFCMFile = dstReturn.Tables(0).Rows(0)("FCM_File").ToString

            End If

            bReturnValue = SaveFCMFile(sFCMFile, sFCMfilename, typConnection)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function


    ''' <summary>
    ''' Marks a register cancelled and clears FlagField3 on its invoices. Returns the ExecSQL
    ''' result, or False when the Cancelled status cannot be resolved.
    ''' </summary>
    Public Shared Function CancelFCMFile(ByVal lFCMRegisterID As Long,
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bReturnValue As Boolean = False

        Try

            Dim sSQL As String = ""

            ' The status lookup is created on first use and shared by later calls.
            If typFCMRegisterStatusVar Is Nothing Then
                typFCMRegisterStatusVar = New clsFCMRegisterStatusVar(typConnection)
            End If

            ' Val turns the returned value into a number, and a non-numeric value becomes 0.
            Dim lCancStatusId As Long = CLng(Val(typFCMRegisterStatusVar.GetValue(eFCMRegisterStatus.Cancelled, LANTAVIA.Enums.ReturnTypes.ID, typConnection)))

            ' A negative ID means the Cancelled status could not be resolved. Exit Try skips both
            ' updates and the method returns False.
            If lCancStatusId < 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsFCMRegister_1", MsgBoxStyle.Critical)
                Exit Try
            End If

            ' Clears FlagField3 on every invoice linked through the register's details. This
            ' happens only while the header is not yet cancelled, so a repeat cancel leaves the
            ' invoices alone. It must come before the header update in the batch, because once the
            ' header holds the cancelled status this join matches nothing.
            sSQL = " UPDATE Invoice "
            sSQL = sSQL & "   SET [FlagField3] = " & 0
            sSQL = sSQL & " FROM "
            sSQL = sSQL & " [FCMRegisterHeader] AS FCMH "
            sSQL = sSQL & " INNER JOIN [FCMRegisterDetail] AS FCMD ON FCMH.ID = FCMD.FCMRegisterHeaderID "
            sSQL = sSQL & " INNER JOIN [FMS_InvoiceHeader] AS Invoice ON Invoice.ID = FCMD.InvoiceID "
            sSQL = sSQL & " WHERE FCMH.[ID] = " & lFCMRegisterID
            sSQL = sSQL & " AND   FCMH.[StatusID] <> " & lCancStatusId

            ' The header update has no status condition, so cancelling an already cancelled
            ' register writes the same status again.
            sSQL = sSQL & " UPDATE [FCMRegisterHeader] "
            sSQL = sSQL & "     SET [StatusID] = " & lCancStatusId
            sSQL = sSQL & " WHERE [ID] = " & lFCMRegisterID

            ' Both statements are sent together in one ExecSQL call.
            bReturnValue = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function


End Class
