' Builds and runs the SQL for a driver payment made of a header and its detail lines, loads those
' lines into a grid, cancels a payment and prints it to PDF. Writes go through
' clsCommonFunctions.CompleteTransaction as one batch, so the header and all of its lines succeed
' or fail together. An insert declares a header-ID variable, inserts the header, stores its new
' identity and inserts each line against that variable. An update rewrites the header, deletes all
' of its lines and inserts them again from the in-memory array. InitialiseGrid gives the grid an
' empty table whose column names match the aliases used by the detail query, so both bind the same
' way.
Option Explicit On

Imports System.Reflection
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports DevExpress.XtraGrid.Columns


Public Class clsDriverPaymt

#Region "Private Class Variables"

    ''' <summary>
    ''' Created on the first read of SubcontractorVar and then shared by every later caller in the
    ''' process.
    ''' </summary>
    Private Shared _typSubcontractorVar As clsSubcontractorVar

#End Region

#Region "Public Properties"

    Public Shared ReadOnly Property SubcontractorVar(typConnection As IConnectionVars) As clsSubcontractorVar
        Get
            ' Only the first caller's connection is used to build the instance; later calls get
            ' the same object whatever connection they pass.
            If _typSubcontractorVar Is Nothing Then
                _typSubcontractorVar = New clsSubcontractorVar(typConnection)
            End If
            Return _typSubcontractorVar
        End Get
    End Property

#End Region

#Region "Subcontractor Payment Header"

    ''' <summary>
    ''' Binds an empty table to the grid so it can be shown before any payment is loaded; returns
    ''' False and logs if anything throws.
    ''' </summary>
    Public Shared Function InitialiseGrid(ByRef grdGrid As LANTAVIAGrid.XtraDBGrid, ByVal typConnection As IConnectionVars) As Boolean
        InitialiseGrid = False

        Try
            ' Create Dataset
            Dim dtsDataset As New DataSet
            ' A new DataSet has no tables, so on this path the "Table" table is always added.
            If dtsDataset.Tables("Table") Is Nothing Then
                dtsDataset.Tables.Add("Table")
            End If

            ' Add columns to dataset
            With dtsDataset.Tables("Table").Columns
                ' Binding is by name, so the column order here need not match the SELECT, which
                ' returns TypeID before Override.
                .Add("ID", GetType(Long))
                .Add("Day", GetType(String))
                .Add("WorkingDate", GetType(Date))
                .Add("HourlyRate", GetType(Decimal))
                .Add("HoursWorked", GetType(Decimal))
                .Add("Type", GetType(String))
                .Add("LineNotes", GetType(String))
                .Add("LineTotalCost", GetType(Decimal))
                .Add("Override", GetType(Integer))
                .Add("TypeID", GetType(Long))

            End With

            ' Set dataset as the default
            Call gcmlFunction.SetDefault(dtsDataset, "Table")

            ' Bind the grid to sort mode
            grdGrid.DataSource = New DataView(dtsDataset.Tables(0))
            InitialiseGrid = True

        Catch ex As Exception
            ' Error Handler
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function ' InitialiseGrid

    ''' <summary>
    ''' Day comes back as an empty string for the caller to fill in. The LEFT JOIN keeps lines whose
    ''' TypeID has no Param row, and for those Type is Null.
    ''' </summary>
    Private Shared Function GetSQL_DriverPaymtDetail(lDriverPaymtHeaderID As Long, ByVal typConnection As IConnectionVars) As String
        GetSQL_DriverPaymtDetail = ""

        Try
            ' Building SQL to get the data to load in the grid
            GetSQL_DriverPaymtDetail &= " SELECT "
            GetSQL_DriverPaymtDetail &= "   SPD.ID "
            GetSQL_DriverPaymtDetail &= " , '' AS [Day] "
            GetSQL_DriverPaymtDetail &= " , SPD.[WorkingDate] "
            GetSQL_DriverPaymtDetail &= " , SPD.[HourlyRate] "
            GetSQL_DriverPaymtDetail &= " , SPD.[WorkingHours] AS [HoursWorked] "
            GetSQL_DriverPaymtDetail &= " , TP.Description AS [Type] "
            GetSQL_DriverPaymtDetail &= " , SPD.LineNotes "
            GetSQL_DriverPaymtDetail &= " , SPD.LineTotalCost "
            GetSQL_DriverPaymtDetail &= " , SPD.TypeID "
            GetSQL_DriverPaymtDetail &= " , SPD.Override "
            GetSQL_DriverPaymtDetail &= " FROM "
            GetSQL_DriverPaymtDetail &= "   [TMS_DriverPaymtDetail] AS [SPD] "
            GetSQL_DriverPaymtDetail &= "   LEFT JOIN [Param] AS [TP] ON SPD.TypeID = TP.ID "
            ' The header ID is appended as a number, for example 42 gives "WHERE
            ' SPD.[DriverPaymtHeaderID] = 42".
            GetSQL_DriverPaymtDetail &= " WHERE SPD.[DriverPaymtHeaderID] = " & lDriverPaymtHeaderID


        Catch ex As Exception
            ' Error Handler
            GetSQL_DriverPaymtDetail = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Replaces the grid's data source with a fresh result. If the dataset has no table, Tables(0)
    ''' throws, the error is logged and False is returned.
    ''' </summary>
    Public Shared Function LoadDriverPaymtDetailToGrid(ByRef grdGrid As LANTAVIAGrid.XtraDBGrid, lDriverPaymtHeaderID As Long, ByVal typConnection As IConnectionVars) As Boolean
        LoadDriverPaymtDetailToGrid = False

        Try
            Dim dtsDataset As DataSet
            dtsDataset = typConnection.dbcConnector.GetDataSet(
                                GetSQL_DriverPaymtDetail(lDriverPaymtHeaderID, typConnection)
                                )

            ' Bind the grid to sort mode
            grdGrid.DataSource = New DataView(dtsDataset.Tables(0))
            LoadDriverPaymtDetailToGrid = True

        Catch ex As Exception
            ' Error Handler
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Returns the result of the single transaction. If Detail is Nothing, .Length throws and False
    ''' is returned after logging.
    ''' </summary>
    Public Shared Function UpdateDriverPaymt(typDriverPaymtHeader As cls_TMS_DriverPaymtHeader, ByVal typConnection As IConnectionVars) As Boolean
        UpdateDriverPaymt = False

        Try
            Dim sSQL As String = ""

            ' Getting SQL For Header 
            Dim typTempHeader As cls_TMS_DriverPaymtHeader = typDriverPaymtHeader
            ' The header UPDATE, the DELETE of every line and the reinserts go into one batch. The
            ' DELETE must come before the inserts, or it would remove the lines just written.
            sSQL = clsDriverPaymtHeader.GetSQL_Update_DriverPaymtHeader(typDriverPaymtHeader, typConnection)

            ' Delete Details records
            sSQL &= clsDriverPaymtDetail.GetSQL_Delete_DriverPaymtDetail(typTempHeader.ID, typConnection)

            ' Getting SQL For Details
            With typTempHeader
                ' An empty Detail array leaves the header updated and the payment with no lines.
                For i As Integer = 0 To .Detail.Length - 1
                    ' typTempHeader is the caller's object, so this sets the header ID on the
                    ' caller's detail records too.
                    .Detail(i).DriverPaymtHeaderID = .ID
                    sSQL &= clsDriverPaymtDetail.GetSQL_Insert_DriverPaymtDetail(.Detail(i), typConnection, "")
                Next
            End With

            ' Execute Query 
            UpdateDriverPaymt = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            ' Error Handler
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    Public Shared Function InsertDriverPaymt(typDriverPaymtHeader As cls_TMS_DriverPaymtHeader, ByVal typConnection As IConnectionVars) As Boolean
        InsertDriverPaymt = False

        Try
            Dim sSQL As String = ""
            ' The same variable name appears in DECLARE, in SET and in every detail insert, so
            ' changing it here keeps all three in step.
            Dim sHeaderID As String = " @HeaderID " ' So can easily be changed
            With typDriverPaymtHeader
                ' Declare 
                sSQL &= "DECLARE " & sHeaderID & " AS BIGINT "

                ' Getting SQL
                sSQL &= clsDriverPaymtHeader.GetSQL_Insert_DriverPaymtHeader(typDriverPaymtHeader, typConnection)

                ' Get Header ID
                sSQL &= " SET " & sHeaderID & " = @@IDENTITY "

                ' Getting SQL For Details
                For i As Integer = 0 To .Detail.Length - 1
                    ' Each line insert takes the variable name instead of a literal ID, so it
                    ' points at the header inserted earlier in the same batch.
                    sSQL &= clsDriverPaymtDetail.GetSQL_Insert_DriverPaymtDetail(
                        typDriverPaymtHeader.Detail(i), typConnection, sHeaderID)
                Next

            End With
            ' Execute Query 
            If clsCommonFunctions.CompleteTransaction(typConnection, sSQL) = True Then
                InsertDriverPaymt = True

            Else
                ' On failure this logs the connector's last error, while UpdateDriverPaymt and
                ' CancelDriverPaymt only return False.
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' Error Handler
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Only builds the statement; the caller must run it, for example within its own transaction.
    ''' On an exception it returns an empty string instead of a LogCriticalError call.
    ''' </summary>
    Public Shared Function GetSQL_UpdateDriverPaymtStatusAndInvoiceID(lPaymentID As Long, lStatusID As Long, lInvoiceID As Long, ByVal typConnection As IConnectionVars) As String
        GetSQL_UpdateDriverPaymtStatusAndInvoiceID = ""

        Try
            GetSQL_UpdateDriverPaymtStatusAndInvoiceID = " UPDATE [TMS_DriverPaymtHeader] " &
                "SET [StatusID] = " & lStatusID &
                ", [InvoiceID] = " & lInvoiceID &
                " WHERE [ID] = " & lPaymentID

        Catch ex As Exception
            ' Error Handler
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function GetSQL_CancelDriverPaymtByID(lDriverPaymtID As Long, ByVal typConnection As IConnectionVars) As String
        GetSQL_CancelDriverPaymtByID = ""

        Try
            ' Get the status id for Cancelled
            Dim typStatusVar As New clsSubcontractorPaymentStatusVar(typConnection)
            ' Val turns the looked-up value into a number; a value that is not numeric gives 0, so
            ' StatusID would be set to 0.
            Dim lCancelledStatusID As Long = Val(clsSubcontractorPaymentStatusVar.GetValue(eSubcontractorPaymentStatus.Cancelled, ReturnTypes.ID, typConnection))

            ' Update TMS_DriverPaymtHeader to status cancelled
            GetSQL_CancelDriverPaymtByID &= " UPDATE [TMS_DriverPaymtHeader] "
            GetSQL_CancelDriverPaymtByID &= " SET [StatusID] = " & lCancelledStatusID
            GetSQL_CancelDriverPaymtByID &= " WHERE [ID] = " & lDriverPaymtID

        Catch ex As Exception
            ' Error Handler
            GetSQL_CancelDriverPaymtByID = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' If building the SQL failed, the string holds the LogCriticalError statement and that
    ''' statement is what the transaction runs.
    ''' </summary>
    Public Shared Function CancelDriverPaymt(lDriverPaymtID As Long, ByVal typConnection As IConnectionVars) As Boolean
        CancelDriverPaymt = False

        Try
            Dim sSQL As String = ""

            ' Getting SQL For Header 
            sSQL = GetSQL_CancelDriverPaymtByID(lDriverPaymtID, typConnection)

            ' Execute Query 
            CancelDriverPaymt = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            ' Error Handler
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    Public Shared Function PrintPaymentToPDF(lPaymentID As Long, sFilePathAndFilename As String,
                                             typConnection As IConnectionVars) As Boolean
        PrintPaymentToPDF = False

        Try
            ' Declarations
            Dim typPrinterSettings As New Drawing.Printing.PrinterSettings
            ' Each key is a placeholder that the report template replaces with the value given.
            Dim htbParameters As New Hashtable

            ' Build Collection
            With htbParameters
                ' We need to pass parameters to the report so it knows what to print
                ' Should always be the PK that relates to the Report Designer parameter
                .Item("%DriverPaymtID%") = lPaymentID

            End With

            ' As all payment statuses (PIF Template) are the same, using "FMS_RecipientCreatedInvoice" as they have SubcontractorID as a param.

            ' Print to PDF
            PrintPaymentToPDF = clsPrinting.PrintToPDF(sFilePathAndFilename, "FMS_RecipientCreatedInvoice", typConnection, htbParameters)

        Catch ex As Exception
            ' Error Handler
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

#End Region

End Class
