Public Class clsSubcontractorPayment
	
    ''' <summary>
    ''' This one instance is shared by all callers. It is created from the connection passed on the
    ''' first access, and later accesses return it whatever connection they pass.
    ''' </summary>
    Private Shared _typSubcontractorVar As clsSubcontractorVar
    Public Shared ReadOnly Property SubcontractorVar(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As clsSubcontractorVar
        Get
            If _typSubcontractorVar Is Nothing Then
                _typSubcontractorVar = New clsSubcontractorVar(typConnection)
            End If
            Return _typSubcontractorVar
        End Get
    End Property


	#Region " TIME SHEET DETAIL "


    ''' <summary>
    ''' Gives the grid its column layout before any payment is loaded. The columns marked hidden
    ''' (ID, Override, TypeID) are still present for code that reads them. Returns False if any step
    ''' throws, after reporting the error.
    ''' </summary>
    Public Shared Function InitialiseGrid(ByRef grdGrid As LANTAVIAGrid.XtraDBGrid, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bInitialised As Boolean = False
        Try
            Dim ds As DataSet = New DataSet

            If ds.Tables("Table") Is Nothing Then
                ds.Tables.Add("Table")
            End If

            With ds.Tables("Table").Columns
                .Add("ID", System.Type.GetType("System.Int64"))                 'hidden
                .Add("Day", System.Type.GetType("System.String"))
                .Add("WorkingDate", System.Type.GetType("System.DateTime"))
                .Add("HourlyRate", System.Type.GetType("System.Decimal"))
                .Add("HoursWorked", System.Type.GetType("System.Decimal"))
                .Add("Type", System.Type.GetType("System.String"))
                .Add("LineNotes", System.Type.GetType("System.String"))
                .Add("LineTotalCost", System.Type.GetType("System.Decimal"))
                .Add("Override", System.Type.GetType("System.Int32"))       'hidden
                .Add("TypeID", System.Type.GetType("System.Int64"))     'hidden
            End With

            gcmlFunction.SetDefault(ds, "Table")
            grdGrid.DataSource = New DataView(ds.Tables(0))
            bInitialised = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bInitialised
    End Function


    ''' <summary>
    ''' Day is returned as an empty string and WorkingHours is aliased HoursWorked, so the result
    ''' has the same column names as InitialiseGrid's table. The LEFT JOIN keeps lines whose TypeID
    ''' has no Param row; their Type comes back null.
    ''' </summary>
    Private Shared Function GetSQL_SubcontractorPaymentDetail(ByVal lSubcontractorPaymentHeaderID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL += " SELECT "
            sSQL += "   SPD.ID "
            sSQL += " , '' AS [Day] "
            sSQL += " , SPD.[WorkingDate] "
            sSQL += " , SPD.[HourlyRate] "
            sSQL += " , SPD.[WorkingHours] AS [HoursWorked] "
            sSQL += " , TP.Description AS [Type] "
            sSQL += " , SPD.LineNotes "
            sSQL += " , SPD.LineTotalCost "
            sSQL += " , SPD.TypeID "
            sSQL += " , SPD.Override "
            sSQL += " FROM "
            sSQL += "   [SubcontractorPaymentDetail] AS [SPD] "
            sSQL += "   LEFT JOIN [Param] AS [TP] ON SPD.TypeID = TP.ID "
            sSQL += " WHERE SPD.[SubcontractorPaymentHeaderID] = " & lSubcontractorPaymentHeaderID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Replaces the grid's data source with a view of the first result table. If the query or
    ''' binding throws, the grid keeps its previous source and the method returns False.
    ''' </summary>
    Public Shared Function LoadSubcontractorPaymentDetailToGrid(ByRef grdGrid As LANTAVIAGrid.XtraDBGrid, ByVal lSubcontractorPaymentHeaderID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bPopulated As Boolean = False
        Try
            Dim ds As DataSet
            ds = typConnection.dbcConnector.GetDataSet(GetSQL_SubcontractorPaymentDetail(lSubcontractorPaymentHeaderID, typConnection))
            grdGrid.DataSource = New DataView(ds.Tables(0))
            bPopulated = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bPopulated
    End Function


    ''' <summary>
    ''' Sends one batch: the header update, a delete of all of the header's lines, then one insert
    ''' per current line. A header with ID 15 and three lines gives five statements. An empty Detail
    ''' array updates the header and leaves it with no lines. A Detail of Nothing throws on Length,
    ''' which is reported, and the method returns False.
    ''' </summary>
    Public Shared Function UpdateSubcontractorPayment(ByVal typSubcontractorPaymentHeader As LANTAVIA.Entities.cls_SubcontractorPaymentHeader, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bUpdated As Boolean = False
        Try
            Dim sSQL As String = ""

            With typSubcontractorPaymentHeader
                sSQL = clsSubcontractorPaymentHeader.GetSQL_Update_SubcontractorPaymentHeader(typSubcontractorPaymentHeader, typConnection)
                sSQL += clsSubcontractorPaymentDetail.GetSQL_Delete_SubcontractorPaymentDetail(.ID, typConnection)
                For i As Integer = 0 To .Detail.Length - 1
                    ' Each line is stamped with the header's ID before its insert is built. The
                    ' third argument is empty here, whereas InsertSubcontractorPayment passes the
                    ' SQL variable name.
                    .Detail(i).SubcontractorPaymentHeaderID = .ID
                    sSQL += clsSubcontractorPaymentDetail.GetSQL_Insert_SubcontractorPaymentDetail(.Detail(i), typConnection, "")
                Next
            End With

            bUpdated = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bUpdated
    End Function


    Public Shared Function InsertSubcontractorPayment(ByVal typSubcontractorPaymentHeader As LANTAVIA.Entities.cls_SubcontractorPaymentHeader, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bInserted As Boolean = False

        Try
            Dim sSQL As String = ""
            ' The name carries surrounding spaces so it can be concatenated straight into the SQL
            ' without extra separators.
            Dim sHeaderID As String = " @HeaderID "
            With typSubcontractorPaymentHeader
                sSQL = sSQL & "DECLARE " & sHeaderID & " AS BIGINT " '@HeaderID  AS BIGINT
                sSQL = sSQL & clsSubcontractorPaymentHeader.GetSQL_Insert_SubcontractorPaymentHeader(typSubcontractorPaymentHeader, typConnection)
                sSQL += " SET " & sHeaderID & " = @@IDENTITY " '@HeaderID =@@IDENTITY
                For i As Integer = 0 To .Detail.Length - 1
                    sSQL = sSQL & clsSubcontractorPaymentDetail.GetSQL_Insert_SubcontractorPaymentDetail(typSubcontractorPaymentHeader.Detail(i), typConnection, sHeaderID)
                Next
            End With

            If clsCommonFunctions.CompleteTransaction(typConnection, sSQL) = True Then
                bInserted = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bInserted
    End Function
	#End Region


	#Region "INVOICE CANCELLING"


    ''' <summary>
    ''' Plain numeric concatenation. Payment 7, status 3 and invoice 90 give "UPDATE
    ''' [SubcontractorPaymentHeader] SET [StatusID] = 3, [InvoiceID] = 90 WHERE [ID] = 7". On an
    ''' exception this builder returns an empty string rather than a LogCriticalError call.
    ''' </summary>
    Public Shared Function GetSQL_UpdateSubcontractorPaymentStatusAndInvoiceID(ByVal lPaymentID As Long, ByVal lStatusID As Long, ByVal lInvoiceID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE [SubcontractorPaymentHeader] SET [StatusID] = " & lStatusID & ", " &
            "[InvoiceID] = " & lInvoiceID &
            " WHERE [ID] = " & lPaymentID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
	
	
	Public Shared Function GetSQL_CancelSubcontractorPaymentByID(ByVal lSubcontractorPaymentID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
		Dim sSQL As String = ""
		
		Try
			' The Cancelled status ID is read at call time. Val then CLng turns a non-numeric
			' result into 0.
			Dim lLANTAVIAStatusCancelledID As Long = CLng(Val(clsSubcontractorPaymentStatusVar.GetValue(eSubcontractorPaymentStatus.Cancelled, LANTAVIA.Enums.ReturnTypes.ID, typConnection)))
			
			sSQL += " UPDATE [SubcontractorPaymentHeader] "
			sSQL += " SET [StatusID] = " & lLANTAVIAStatusCancelledID
			sSQL += " WHERE [ID] = " & lSubcontractorPaymentID
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		Return sSQL
	End Function
	
	
	''' <summary>
	''' Runs only the status change through CompleteTransaction. Detail lines and the invoice link
	''' are left as they are.
	''' </summary>
	Public Shared Function CancelSubcontractorPayment(ByVal lSubcontractorPaymentID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		Dim bCancelled As Boolean = False
		
		Try
			Dim sSQL As String = ""
			
			sSQL = GetSQL_CancelSubcontractorPaymentByID(lSubcontractorPaymentID, typConnection)
			
			bCancelled = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		
		Return bCancelled
	End Function
	
	
	#End Region


	#Region "Printing"


    ''' <summary>
    ''' The payment ID is passed as the %SubcontractorPaymentID% parameter of the
    ''' FMS_RecipientCreatedInvoice report, and the result of PrintToPDF is returned. An exception
    ''' is reported, and the method returns False.
    ''' </summary>
    Public Shared Function PrintPaymentToPDF(ByVal lPaymentID As Long, ByVal sFilePathAndFilename As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bPrinted As Boolean = False

        Try
            Dim tmpTypPrintOptions As New System.Drawing.Printing.PrinterSettings

            Dim htParameters As New Hashtable
            htParameters("%SubcontractorPaymentID%") = lPaymentID

            bPrinted = clsPrinting.PrintToPDF(sFilePathAndFilename, "FMS_RecipientCreatedInvoice", typConnection, htParameters)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bPrinted
    End Function

	#End Region
End Class
