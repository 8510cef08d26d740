' Builds the mail merge data for one email or export type and one record. GetMailMergeData gets a
' grid configuration name from the EXPORT_MAILING_TYPE parameter through GetGridConfigName. It
' then fetches that configuration's SQL from clsMailMerge_SQLStatement, fills in placeholders,
' adds a WHERE clause chosen by type, runs the query through the connector, and passes the result
' to SetDefaultValueToMailMergeDataview to tidy the numeric columns. Errors go to
' typConnection.chlHandler.Err_Handler and are not rethrown, and most failure paths leave the
' result as Nothing. The shared methods keep no state between calls.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.DBNull
Imports System.Text
Imports CentralHandlerLibrary.Handler
Imports ManageParameters
Imports Multilingual
Imports DBConnector.clsConnector

''' <summary>
''' All the working methods are Shared, so callers need no instance; the disposable part only keeps
''' a flag.
''' </summary>
Public Class clsMailMerge
    Implements IDisposable

    ''' <summary>
    ''' Only the first row of the view is changed. Numeric cells that are null become 0, and the
    ''' others are replaced by their "DecimalTwo" formatted form. Returns False only when an
    ''' exception is caught.
    ''' </summary>
    Private Shared Function SetDefaultValueToMailMergeDataview(ByRef dtvMailMerge As DataView, typConnection As IConnectionVars) As Boolean
        SetDefaultValueToMailMergeDataview = False
        Try
            With dtvMailMerge
                ' A missing view or table is reported here but still reaches Return True, so
                ' GetMailMergeData goes on and returns that Nothing view.
                If dtvMailMerge Is Nothing OrElse .Table Is Nothing Then
                    ' No local exception exists in this branch, so the connector's last error
                    ' exception is reported instead.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Else
                    ' An empty result has no row 0 to format and counts as success.
                    If .Count < 1 Then Return True

                    For i = 0 To .Table.Columns.Count - 1
                        ' Matching is on the .NET type name, so integer, string and date columns
                        ' are left as they are.
                        Select Case .Table.Columns(i).DataType.Name
                            Case "Double", "Single", "Decimal"
                                ' A null amount in row 0 becomes 0, so a merged document shows a
                                ' number rather than a blank.
                                If IsDBNull(.Item(0)(i)) Then
                                    .Item(0)(i) = 0
                                Else
                                    .Item(0)(i) = typConnection.mlpProcessor.FormatNumber(.Item(0)(i), "DecimalTwo")
                                End If
                        End Select
                    Next
                End If
            End With

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns TextField1 of the EXPORT_MAILING_TYPE parameter whose IntCode equals the enum value,
    ''' or "" when it is blank or the lookup fails.
    ''' </summary>
    Private Shared Function GetGridConfigName(eMailMergeInfoType As EnumEmailAndExportType, typConnection As IConnectionVars) As String
        GetGridConfigName = ""
        Try
            Dim strTableName As String = ""

            'Use Params to manage Table Name for eMail Mail Merge.
            strTableName = typConnection.prmParameters.GetParamClass("EXPORT_MAILING_TYPE", SearchParam_SortByTypes.IntCode, eMailMergeInfoType).TextField1
            ' If TextField1 is Nothing, Trim throws and the Catch reports it, so the result stays
            ' "" in that case too.
            If strTableName.Trim = "" Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "EXPORT_MAILING_TYPE".ToString & " for [" & eMailMergeInfoType.ToString & "] cannot be found.", MsgBoxStyle.Critical)
                Exit Function
            End If

            GetGridConfigName = strTableName

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' lReferenceID is the key record, or a notification ID for the event types. lReferenceID_2
    ''' only fills %DocumentID_2%. The result is Nothing on any failure except the case noted in
    ''' SetDefaultValueToMailMergeDataview.
    ''' </summary>
    Public Shared Function GetMailMergeData(eMailMergeInfoType As EnumEmailAndExportType, lReferenceID As Int64, typConnection As IConnectionVars, Optional lReferenceID_2 As Int64 = 0) As DataView
        GetMailMergeData = Nothing
        Try
            Dim strGridConfigName As String = ""
            Dim strSQLStatement As StringBuilder
            Dim strWhereStatement As String = ""
            Dim lCustomerID As Int64
            Dim bDataReady As Boolean = True
            Dim dtvMailMergeData As DataView

            'Get Grid Configuration
            strGridConfigName = GetGridConfigName(eMailMergeInfoType, typConnection)
            ' An empty name has already been reported by GetGridConfigName, so this exits without
            ' a second message.
            If strGridConfigName.Trim = "" Then Exit Function

            'Get SQL Statement
            strSQLStatement = clsMailMerge_SQLStatement.GetSQLStatement(strGridConfigName, typConnection)
            'Replace Variable in SQL Script
            strSQLStatement.Replace("%DocumentID%", lReferenceID)
            ' "%DocumentID%" is not a substring of "%DocumentID_2%", so these two replacements do
            ' not disturb each other.
            strSQLStatement.Replace("%DocumentID_2%", lReferenceID_2)

            If strSQLStatement.Length < 1 Then Exit Function

            ' Each branch sets the WHERE clause added at the end. Some branches also call a second
            ' placeholder pass, and its result decides bDataReady.
            Select Case eMailMergeInfoType
                Case EnumEmailAndExportType.InvoicePackingListDocument, EnumEmailAndExportType.InvoiceDocument, EnumEmailAndExportType.HouseAirWayBill, _
                        EnumEmailAndExportType.eMailStatus_PostInvoice, EnumEmailAndExportType.DMS_FinanceDocument

                    ' For invoice-related types the reference is an invoice header ID. The
                    ' customer ID used by the placeholder pass is read from that header.
                    lCustomerID = clsInvoiceHeader.GetFMS_InvoiceHeader(lReferenceID, typConnection).CustID
                    strWhereStatement = " WHERE [fms_invoiceheader].[ID] = " & lReferenceID
                    bDataReady = clsMailMerge_SQLStatement.ReplaceMailMergeSQL(strGridConfigName, strSQLStatement, lCustomerID, eMailMergeInfoType, typConnection)

                Case EnumEmailAndExportType.Debtor
                    ' For Debtor the reference ID is the customer ID itself.
                    lCustomerID = lReferenceID
                    strWhereStatement = " WHERE [Debtor].[ID] = " & lCustomerID
                    bDataReady = clsMailMerge_SQLStatement.ReplaceMailMergeSQL(strGridConfigName, strSQLStatement, lCustomerID, eMailMergeInfoType, typConnection)

                Case EnumEmailAndExportType.ConsignmentList, EnumEmailAndExportType.Consignment, EnumEmailAndExportType.eMailStatus_PreInvoiceCharge, EnumEmailAndExportType.AutoEmail_ABMNotification
                    'Consignment List
                    strWhereStatement = " WHERE [TMS_Consignment].[ID] = " & lReferenceID
                    bDataReady = clsMailMerge_SQLStatement.ReplaceMailMergeSQL_Consignment(strGridConfigName, strSQLStatement, lReferenceID, eMailMergeInfoType, typConnection)

                Case EnumEmailAndExportType.AutoEmail_DailyJobCompletedNightly
                    strWhereStatement = " WHERE [ID] = " & lReferenceID
                    bDataReady = clsMailMerge_SQLStatement.ReplaceMailMergeSQL_Consignment(strGridConfigName, strSQLStatement, lReferenceID, eMailMergeInfoType, typConnection)

                Case EnumEmailAndExportType.POD
                    strWhereStatement = " WHERE [ID] = " & lReferenceID

                Case EnumEmailAndExportType.eMailStatus_PreDOCUMENT, EnumEmailAndExportType.eMailStatus_PreNotifyPOD
                    strWhereStatement = " WHERE [ID] = " & lReferenceID

                Case EnumEmailAndExportType.PALLET_LOAD
                    strWhereStatement = " WHERE [WMS_PalletLoad].[ID] = " & lReferenceID
                    ' The placeholder pass is given the literal 99 in the customer ID position,
                    ' not a value read from data.
                    bDataReady = clsMailMerge_SQLStatement.ReplaceMailMergeSQL(strGridConfigName, strSQLStatement, 99, eMailMergeInfoType, typConnection)

                Case EnumEmailAndExportType.JobJobTypeErrors
                    strWhereStatement = " WHERE [ID] = " & lReferenceID

                Case EnumEmailAndExportType.AutoEmail_MissedDocumentCharges
                    strWhereStatement = " WHERE [ID] = " & lReferenceID

                Case EnumEmailAndExportType.REPORT_SQL
                    strWhereStatement = " WHERE [ID] = " & lReferenceID

                'Stock Management
                Case EnumEmailAndExportType.eMailStatus_PickingList, EnumEmailAndExportType.eMailStatus_PalletList, EnumEmailAndExportType.PalletList
                    strWhereStatement = " WHERE [ID] = " & lReferenceID

                Case EnumEmailAndExportType.Mod, EnumEmailAndExportType.ModelCheckSheet
                    strWhereStatement = " WHERE [ID] = " & lReferenceID

                Case EnumEmailAndExportType.eMailStatus_PostModCheck
                    strWhereStatement = " WHERE [ID] = " & lReferenceID

                Case EnumEmailAndExportType.CostCode
                    strWhereStatement = " WHERE [ID] = " & lReferenceID

                Case EnumEmailAndExportType.JobMKD, EnumEmailAndExportType.eMailStatus_PostPODCheck, EnumEmailAndExportType.eMailStatus_PostClearanceUpdate
                    strWhereStatement = " WHERE [ID] = " & lReferenceID

                Case EnumEmailAndExportType.eMailStatus_PostUserDefined
                    strWhereStatement = " WHERE EmailLogLines.ID = " & lReferenceID

                Case EnumEmailAndExportType.EmailSMSReports
                    strWhereStatement = " WHERE [ID] = " & lReferenceID

                Case EnumEmailAndExportType.Camera
                    strWhereStatement = " WHERE [ID] = " & lReferenceID

                Case EnumEmailAndExportType.CameraImage
                    strWhereStatement = " WHERE [ID] = " & lReferenceID

                Case EnumEmailAndExportType.Location
                    strWhereStatement = " WHERE [ID] = " & lReferenceID

                Case EnumEmailAndExportType.User
                    strWhereStatement = " WHERE [ID] = " & lReferenceID

                ' For these event ranges the reference is a notification ID. Its event supplies
                ' the IDs for the placeholders below. strWhereStatement stays "", so the query
                ' runs with no added filter.
                Case EnumEmailAndExportType.eMailStatus_PostAutoATD To EnumEmailAndExportType.eMailStatus_PostAutoValidations, _
                        EnumEmailAndExportType.AutoEmail_EventFirst To EnumEmailAndExportType.AutoEmail_EventLast, _
                        EnumEmailAndExportType.AutoSMS_EventFirst To EnumEmailAndExportType.AutoSMS_EventLast
                    Dim typEvent = clsEvent.GetEvent(clsNotification.GetNotification(lReferenceID, typConnection).EventID, typConnection)
                    Dim bReferenceTypeID = CInt(clsParam.GetParam(typEvent.ReferenceTypeID, "REFERENCE_TYPE", typConnection.chlHandler).NumField1)
                    strSQLStatement.Replace("%ConsignmentID%", typEvent.ConsignmentID)
                    strSQLStatement.Replace("%ManifestID%", typEvent.ManifestID)
                    strSQLStatement.Replace("%CNItemLineID%", typEvent.CNItemLineID)
                    strSQLStatement.Replace("%StockOrderID%", typEvent.StockOrderID)
                    strSQLStatement.Replace("%CustomerOrderID%", typEvent.CustomerOrderID)
                    strSQLStatement.Replace("%ReferenceID%", typEvent.ReferenceID)
                    strSQLStatement.Replace("%ReferenceID2%", typEvent.ReferenceID2)
                    ' Only the GUID goes through Str2SQL; the other IDs are inserted as bare
                    ' numbers.
                    strSQLStatement.Replace("%EventGroupGuid%", typConnection.dbcConnector.Str2SQL(typEvent.EventGroupGuid.ToString))

                Case Else
                    ' Types with no branch of their own filter on a plain [ID] column.
                    strWhereStatement = " WHERE [ID] = " & lReferenceID
            End Select


            ' Only a branch that ran a placeholder pass can set this to False; every other branch
            ' keeps the initial True.
            If Not bDataReady Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "System failed to replace internal variable for SQL Statement [" & strGridConfigName & "].", MsgBoxStyle.Critical)
                Exit Function
            End If


            ' The filter is appended to the very end, so the stored SQL must be able to take a
            ' trailing WHERE. For example, "SELECT * FROM X" with reference 42 becomes "SELECT *
            ' FROM X WHERE [ID] = 42".
            strSQLStatement.Append(strWhereStatement)
            dtvMailMergeData = typConnection.dbcConnector.GetDataView(strSQLStatement.ToString)
            ' The builder is emptied once the text has been sent, since it is not used again.
            strSQLStatement.Clear()

            ' A failure while formatting numbers discards the whole view rather than returning
            ' rows that are only partly formatted.
            If Not SetDefaultValueToMailMergeDataview(dtvMailMergeData, typConnection) Then Exit Function

            GetMailMergeData = dtvMailMergeData
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Set on the first Dispose call so that later calls can be told apart.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Nothing is released here, so disposing only sets the flag.
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' No finalizer is declared in this class, so this call only keeps to the usual dispose
        ' pattern.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
