' Reads and writes rows of the TMS_Subcontractor table by building SQL text through string
' concatenation and running it through the dbcConnector on the supplied connection. Select, update
' and insert text come from the GetSQL_ builders. Update and Insert run that text directly.
' Fetched datasets go through Populate_TMS_Subcontractor to become cls_TMS_Subcontractor objects,
' and the linked creditor is then attached. Failures are reported to the connection's
' chlHandler.Err_Handler and then turned into default results (False, 0, Nothing or an empty
' object), so callers must check return values. The non-shared GetDetails lets an AdvancedTextBox
' resolve a subcontractor by ID, creditor code or name.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Public Class clsSubcontractor
    Implements AdvancedTextBox.iGetDetails
#Region "Class: TMS_Subcontractor"
#Region "Functions: TMS_Subcontractor Update, Insert & Get (Selected)"
    ''' <summary>
    ''' Builds the UPDATE text from every property of the object and executes it as one statement
    ''' keyed on its ID. ExecSQL returning False is reported here, using the connector's last error,
    ''' before the False is passed back.
    ''' </summary>
    Public Shared Function UpdateSubcontractor(ByVal typSubcontractor As cls_TMS_Subcontractor, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_TMS_Subcontractor(typSubcontractor, typConnection)
            Dim bReturn As Boolean = typConnection.dbcConnector.ExecSQL(strSQL)
            If bReturn = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return bReturn
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Nothing converted to Boolean is False, so a thrown exception and a failed ExecSQL
            ' look the same to the caller.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same flow as UpdateSubcontractor but with the INSERT text. The object's ID is not written,
    ''' and nothing read back from the database is copied into the object.
    ''' </summary>
    Public Shared Function InsertSubcontractor(ByVal typSubcontractor As cls_TMS_Subcontractor, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Insert_TMS_Subcontractor(typSubcontractor, typConnection)
            Dim bReturn As Boolean = typConnection.dbcConnector.ExecSQL(strSQL)
            If bReturn = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return bReturn
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Turns the numeric ID into a condition for the string overload. For example, 42 becomes "
    ''' WHERE [ID] = 42" appended to the SELECT built by GetSQL_TMS_Subcontractor.
    ''' </summary>
    Public Shared Function GetSubcontractor(ByVal lSubcontractorID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_Subcontractor
        Dim typSubcontractor As New cls_TMS_Subcontractor
        Try
            typSubcontractor = GetSubcontractor(" WHERE [ID] = " & lSubcontractorID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSubcontractor
    End Function
    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must begin with a space and
    ''' contain its own WHERE keyword. Only the first row of the result is mapped.
    ''' </summary>
    Public Shared Function GetSubcontractor(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As cls_TMS_Subcontractor
        Dim typSubcontractor As New cls_TMS_Subcontractor
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_TMS_Subcontractor(sCondition, typConnection)
            Dim dstDataSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            typSubcontractor = Populate_TMS_Subcontractor(dstDataSet, typConnection)

            ' populate associated creditor
            typSubcontractor.Creditor = clsCreditor.GetCreditor(typSubcontractor.CreditorID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSubcontractor
    End Function
    ''' <summary>
    ''' Looks up by CreditorID, not by the subcontractor's own ID, and answers whether any
    ''' subcontractor row references that creditor.
    ''' </summary>
    Public Shared Function IsExist_Subcontractor(ByVal lCreditorID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_TMS_Subcontractor(" WHERE CreditorID = " & lCreditorID, typConnection)
            Dim dstDataSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            ' DatasetIsEmpty returns 0 when rows exist, 1 when empty and -1 on a query error. Here
            ' 0 maps to True and both other cases map to False, so an error cannot be told apart
            ' from "not found".
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)
                Case 0 'False
                    Return True
                Case 1 'True
                    Return False
                Case -1 'Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Resolves a creditor code to a subcontractor ID by joining through Creditor. It returns 0
    ''' when nothing matches or when any error occurs, so callers treat 0 as "none".
    ''' </summary>
    Public Shared Function FindFirstSubcontractor(ByVal sSubcontractorCode As String, ByVal typConnection As IConnectionVars) As Long
        Dim lSubcontractorID As Long
        Try
            Dim strSQL As String = ""
            ' TOP 1 has no ORDER BY, so if several subcontractors share one creditor code, which
            ' ID comes back is up to the database.
            strSQL = "SELECT TOP 1 TMS_Subcontractor.ID FROM TMS_Subcontractor"
            strSQL &= " INNER JOIN Creditor ON Creditor.ID = TMS_Subcontractor.CreditorID"
            ' Str2SQL wraps the code as a SQL string literal before it is joined into the query
            ' text.
            strSQL &= " WHERE Creditor.Code = " & typConnection.dbcConnector.Str2SQL(sSubcontractorCode)
            Dim dstDataSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)
                Case 0 'False
                    lSubcontractorID = dstDataSet.Tables(0).Rows(0)("ID")
                Case 1 'True
                    lSubcontractorID = 0
                Case -1 'Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    lSubcontractorID = 0
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            lSubcontractorID = 0
        End Try
        Return lSubcontractorID
    End Function
    ''' <summary>
    ''' Maps one row of the dataset, chosen by lRow (default 0), onto a fresh cls_TMS_Subcontractor.
    ''' When the dataset is empty the new object comes back with no fields set, and on error it is
    ''' also reported.
    ''' </summary>
    Public Shared Function Populate_TMS_Subcontractor(ByVal dstDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_Subcontractor
        Dim typSubcontractor As New cls_TMS_Subcontractor
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case 0 'False
                    ' Column names read here must match the aliases produced by
                    ' GetSQL_TMS_Subcontractor. A renamed column there makes .Item throw, and the
                    ' catch then returns a partly filled object.
                    With dstDataset.Tables(0).Rows(lRow)
                        typSubcontractor.ID = .Item("ID")
                        typSubcontractor.CreditorID = .Item("CreditorID")
                        typSubcontractor.AdminFeePercentage = .Item("AdminFeePercentage")
                        typSubcontractor.Active = .Item("Active")
                        ' These optional columns are copied only when not DBNull, so a NULL leaves
                        ' the property at whatever default the entity gives it.
                        If IsDBNull(.Item("Licence")) = False Then typSubcontractor.Licence = .Item("Licence")
                        If IsDBNull(.Item("ExpiryDate")) = False Then typSubcontractor.ExpiryDate = .Item("ExpiryDate")
                        If IsDBNull(.Item("VehicleMake")) = False Then typSubcontractor.VehicleMake = .Item("VehicleMake")
                        If IsDBNull(.Item("VehicleModel")) = False Then typSubcontractor.VehicleModel = .Item("VehicleModel")
                        If IsDBNull(.Item("VehicleYear")) = False Then typSubcontractor.VehicleYear = .Item("VehicleYear")
                        If IsDBNull(.Item("VehicleRegistration")) = False Then typSubcontractor.VehicleRegistration = .Item("VehicleRegistration")
                        If IsDBNull(.Item("VehicleRadioSerialNo")) = False Then typSubcontractor.VehicleRadioSerialNo = .Item("VehicleRadioSerialNo")
                        If IsDBNull(.Item("VehicleCom")) = False Then typSubcontractor.VehicleCom = .Item("VehicleCom")
                        If IsDBNull(.Item("Incorporated")) = False Then typSubcontractor.Incorporated = .Item("Incorporated")
                        ' Val of ToString tolerates NULL: DBNull.ToString is an empty string and
                        ' Val of that is 0. A NULL method ID therefore becomes 0, while "3"
                        ' becomes 3.
                        typSubcontractor.CostCalculationMethodPID = Val(.Item("CostCalculationMethodPID").ToString)
                        typSubcontractor.WebAddress = .Item("WebAddress")
                        typSubcontractor.ConsignmentLabelFormatID = Val(.Item("ConsignmentLabelFormatID").ToString)
                        typSubcontractor.RequiresFreightDimensions = Val(.Item("RequiresFreightDimensions").ToString)
                        ' ToString turns a NULL prefix into an empty string instead of throwing on
                        ' the DBNull-to-String assignment.
                        typSubcontractor.ConnotePrefix = .Item("ConnotePrefix").ToString
                        typSubcontractor.ConnoteNumberLength = .Item("ConnoteNumberLength").ToString
                        typSubcontractor.ConnoteNumberStartAt = .Item("ConnoteNumberStartAt").ToString
                        typSubcontractor.RequiresPackageWeight = .Item("RequiresPackageWeight")
                        typSubcontractor.ServiceCodeID = .Item("ServiceCodeID").ToString
                        ' The flag column is compared with True and converted to the YesNoType
                        ' enum. The SELECT wraps PostagePaid in ISNULL(...,0), so a NULL here
                        ' becomes No rather than failing the comparison.
                        typSubcontractor.PostagePaid = IIf(.Item("PostagePaid") = True, LANTAVIA.Enums.YesNoType.Yes, LANTAVIA.Enums.YesNoType.No)
                        typSubcontractor.DoNotAutoPrintLabels = .Item("DoNotAutoPrintLabels")
                        typSubcontractor.LabelPrinterName = .Item("LabelPrinterName").ToString
                        typSubcontractor.ImportConsignmentCost = IIf(.Item("ImportConsignmentCost") = True, LANTAVIA.Enums.YesNoType.Yes, LANTAVIA.Enums.YesNoType.No)
                        typSubcontractor.APITypeID = .Item("APITypeID")
                        typSubcontractor.AccountNumber = .Item("AccountNumber").ToString
                        typSubcontractor.TrackAndTraceURL = .Item("TrackAndTraceURL").ToString
                        typSubcontractor.UseOwnLabels = IIf(.Item("UseOwnLabels") = True, LANTAVIA.Enums.YesNoType.Yes, LANTAVIA.Enums.YesNoType.No)
                    End With
                Case -1 'Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSubcontractor
    End Function
    ''' <summary>
    ''' Uses the dataset only for its ID column: each row is reloaded in full through
    ''' GetSubcontractor, which runs one query per row plus one for its creditor. It returns a list
    ''' only when rows exist, and Nothing when the dataset is empty or on error.
    ''' </summary>
    Public Shared Function Populate_TMS_Subcontractors(ByVal dstDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_Subcontractor)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    Dim lstSubcontractors As New List(Of cls_TMS_Subcontractor)
                    For Each rowData As DataRow In dstDataset.Tables(0).Rows
                        Dim typSubcontractor As New cls_TMS_Subcontractor
                        typSubcontractor = GetSubcontractor(rowData.Item("ID"), typConnection)
                        lstSubcontractors.Add(typSubcontractor)
                        rowData = Nothing
                    Next
                    Return lstSubcontractors
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function
#End Region
#Region "Functions: TMS_Subcontractor Get (Single)"
    ''' <summary>
    ''' Produces a single UPDATE that overwrites every column for the row whose ID equals the
    ''' object's ID. Text values pass through Str2SQL and the expiry date through Date2SQL. Numbers,
    ''' flags and enums are concatenated as their string form.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Subcontractor(ByVal typTMS_Subcontractor As cls_TMS_Subcontractor, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typTMS_Subcontractor
                strSQL = " UPDATE [TMS_Subcontractor] "
                strSQL &= " SET "
                strSQL &= "  [CreditorID] = " & .CreditorID
                strSQL &= ", [AdminFeePercentage] = " & .AdminFeePercentage
                strSQL &= ", [Active] = " & .Active
                strSQL &= ", [Licence] = " & typConnection.dbcConnector.Str2SQL(.Licence)
                strSQL &= ", [ExpiryDate] = " & typConnection.dbcConnector.Date2SQL(.ExpiryDate)
                strSQL &= ", [VehicleMake] = " & typConnection.dbcConnector.Str2SQL(.VehicleMake)
                strSQL &= ", [VehicleModel] = " & typConnection.dbcConnector.Str2SQL(.VehicleModel)
                strSQL &= ", [VehicleYear] = " & typConnection.dbcConnector.Str2SQL(.VehicleYear)
                strSQL &= ", [VehicleRegistration] = " & typConnection.dbcConnector.Str2SQL(.VehicleRegistration)
                strSQL &= ", [VehicleRadioSerialNo] = " & typConnection.dbcConnector.Str2SQL(.VehicleRadioSerialNo)
                strSQL &= ", [VehicleCom] = " & typConnection.dbcConnector.Str2SQL(.VehicleCom)
                strSQL &= ", [Incorporated] = " & .Incorporated
                strSQL &= ", [CostCalculationMethodPID] = " & .CostCalculationMethodPID
                strSQL &= ", [WebAddress] = " & typConnection.dbcConnector.Str2SQL(.WebAddress)
                strSQL &= ", [ConsignmentLabelFormatID] = " & .ConsignmentLabelFormatID
                strSQL &= ", [RequiresFreightDimensions] = " & .RequiresFreightDimensions
                strSQL &= ", [ConnotePrefix] = " & typConnection.dbcConnector.Str2SQL(.ConnotePrefix)
                strSQL &= ", [ConnoteNumberLength] = " & typConnection.dbcConnector.Str2SQL(.ConnoteNumberLength)
                strSQL &= ", [ConnoteNumberStartAt] = " & typConnection.dbcConnector.Str2SQL(.ConnoteNumberStartAt)
                strSQL &= ", [RequiresPackageWeight] = " & .RequiresPackageWeight
                strSQL &= ", [ServiceCodeID] = " & .ServiceCodeID
                strSQL &= ", [PostagePaid] = " & .PostagePaid
                strSQL &= ", [DoNotAutoPrintLabels] = " & .DoNotAutoPrintLabels
                strSQL &= ", [LabelPrinterName] = " & typConnection.dbcConnector.Str2SQL(.LabelPrinterName)
                strSQL &= ", [ImportConsignmentCost] = " & .ImportConsignmentCost
                strSQL &= ", [APITypeID] = " & .APITypeID
                strSQL &= ", [AccountNumber] = " & typConnection.dbcConnector.Str2SQL(.AccountNumber)
                strSQL &= ", [TrackAndTraceURL] = " & typConnection.dbcConnector.Str2SQL(.TrackAndTraceURL)
                strSQL &= ", [UseOwnLabels] = " & .UseOwnLabels
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                ' Without this ID condition the statement would update every row in the table, so
                ' the object's ID must be that of an existing row.
                strSQL &= .ID
            End With
        Catch ex As Exception
            ' When building fails, the returned text becomes a call to the LogCriticalError
            ' procedure naming this method. The caller's ExecSQL therefore still runs a statement
            ' instead of the partial UPDATE.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' The column list and the VALUES list are positional. Any column added, removed or moved in
    ''' one list must change at the same place in the other. Note that Active sits after
    ''' CostCalculationMethodPID here, unlike in the UPDATE.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_Subcontractor(ByVal typTMS_Subcontractor As cls_TMS_Subcontractor, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typTMS_Subcontractor
                strSQL = " INSERT INTO [TMS_Subcontractor] "
                strSQL &= " ( "
                strSQL &= "  [CreditorID] "
                strSQL &= ", [AdminFeePercentage] "
                strSQL &= ", [Licence] "
                strSQL &= ", [ExpiryDate] "
                strSQL &= ", [VehicleMake] "
                strSQL &= ", [VehicleModel] "
                strSQL &= ", [VehicleYear] "
                strSQL &= ", [VehicleRegistration] "
                strSQL &= ", [VehicleRadioSerialNo] "
                strSQL &= ", [VehicleCom] "
                strSQL &= ", [Incorporated] "
                strSQL &= ", [CostCalculationMethodPID] "
                strSQL &= ", [Active] "
                strSQL &= ", [WebAddress] "
                strSQL &= ", [ConsignmentLabelFormatID] "
                strSQL &= ", [RequiresFreightDimensions] "
                strSQL &= ", [ConnotePrefix] "
                strSQL &= ", [ConnoteNumberLength]"
                strSQL &= ", [ConnoteNumberStartAt] "
                strSQL &= ", [RequiresPackageWeight] "
                strSQL &= ", [ServiceCodeID] "
                strSQL &= ", [PostagePaid] "
                strSQL &= ", [DoNotAutoPrintLabels] "
                strSQL &= ", [LabelPrinterName] "
                strSQL &= ", [ImportConsignmentCost] "
                strSQL &= ", [APITypeID] "
                strSQL &= ", [AccountNumber] "
                strSQL &= ", [TrackAndTraceURL] "
                strSQL &= ", [UseOwnLabels] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .CreditorID
                strSQL &= ", " & .AdminFeePercentage
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Licence)
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ExpiryDate)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.VehicleMake)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.VehicleModel)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.VehicleYear)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.VehicleRegistration)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.VehicleRadioSerialNo)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.VehicleCom)
                strSQL &= ", " & .Incorporated
                strSQL &= ", " & .CostCalculationMethodPID
                strSQL &= ", " & .Active
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.WebAddress)
                strSQL &= ", " & .ConsignmentLabelFormatID
                strSQL &= ", " & .RequiresFreightDimensions
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ConnotePrefix)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ConnoteNumberLength)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ConnoteNumberStartAt)
                strSQL &= ", " & .RequiresPackageWeight
                strSQL &= ", " & .ServiceCodeID
                strSQL &= ", " & .PostagePaid
                strSQL &= ", " & .DoNotAutoPrintLabels
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LabelPrinterName)
                strSQL &= ", " & .ImportConsignmentCost
                strSQL &= ", " & .APITypeID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.AccountNumber)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TrackAndTraceURL)
                strSQL &= ", " & .UseOwnLabels
                strSQL &= " ) "
            End With
        Catch ex As Exception
            ' Same fallback as the update builder: the caller ends up executing a LogCriticalError
            ' call rather than a partial INSERT.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Returns the fixed column list for TMS_Subcontractor followed by whatever condition text the
    ''' caller supplies. IsExist_Subcontractor and GetSubcontractor both rely on it, and
    ''' Populate_TMS_Subcontractor reads these exact column names.
    ''' </summary>
    Public Shared Function GetSQL_TMS_Subcontractor(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [CreditorID] "
            strSQL &= ", [AdminFeePercentage] "
            strSQL &= ", [Licence] "
            strSQL &= ", [ExpiryDate] "
            strSQL &= ", [VehicleMake] "
            strSQL &= ", [VehicleModel] "
            strSQL &= ", [VehicleYear] "
            strSQL &= ", [VehicleRegistration] "
            strSQL &= ", [VehicleRadioSerialNo] "
            strSQL &= ", [VehicleCom] "
            strSQL &= ", [Incorporated] "
            strSQL &= ", [CostCalculationMethodPID] "
            strSQL &= ", [Active] "
            strSQL &= ", [WebAddress] "
            strSQL &= ", [ConsignmentLabelFormatID] "
            strSQL &= ", [RequiresFreightDimensions] "
            strSQL &= ", [ConnotePrefix] "
            strSQL &= ", [ConnoteNumberLength] "
            strSQL &= ", [ConnoteNumberStartAt] "
            strSQL &= ", [RequiresPackageWeight] "
            strSQL &= ", [ServiceCodeID] "
            ' Aliasing keeps the column named PostagePaid so Populate can still read it by name,
            ' while NULLs arrive as 0.
            strSQL &= ", ISNULL([PostagePaid],0) AS PostagePaid "
            strSQL &= ", [DoNotAutoPrintLabels] "
            strSQL &= ", [LabelPrinterName] "
            strSQL &= ", [ImportConsignmentCost] "
            strSQL &= ", [APITypeID] "
            strSQL &= ", [AccountNumber] "
            strSQL &= ", [TrackAndTraceURL] "
            strSQL &= ", [UseOwnLabels] "
            strSQL &= " FROM [TMS_Subcontractor] "
            strSQL &= sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Implements the AdvancedTextBox lookup. On success it writes the resolved ID, creditor code
    ''' and creditor name back through the ByRef arguments and returns True. It returns False,
    ''' leaving those arguments unchanged, when nothing or more than one row matches, or on error.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim strSQL As String = ""
            Dim dstData As New DataSet
            'If User Searches by Code OR Description OR ID, perform the Returns Code, Name & DBID
            If eSearch <> AdvancedTextBox.eSearchField.ID Then strSQL &= " SELECT TOP 2 * FROM ("
            strSQL &= " SELECT "
            strSQL &= "  [TMS_Subcontractor].[ID] "
            ' Code and Name are produced by clsCommonFunctions.GetSQL_MLField from Creditor and
            ' its Creditor_ML language table. The outer WHERE can filter on them by the names Code
            ' and Name.
            strSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "Code", "Creditor", "Creditor_ML", "Code")
            strSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "Name", "Creditor", "Creditor_ML", "Name")
            strSQL &= " FROM "
            strSQL &= "   [TMS_Subcontractor] "
            strSQL &= "   LEFT JOIN "
            strSQL &= "   [Creditor]  "
            strSQL &= "   ON [Creditor].[ID] = TMS_Subcontractor.CreditorID "
            strSQL &= "   LEFT JOIN "
            strSQL &= "   [Creditor_ML] "
            strSQL &= "   ON "
            strSQL &= "   ( "
            strSQL &= "      [Creditor_ML].CreditorID = [Creditor].[ID]  "
            ' The language join uses sysInfo.CurrentLanguageID. It is a LEFT JOIN, so a creditor
            ' without a row in that language still appears.
            strSQL &= "      AND [Creditor_ML].[LanguageID] = " & sysInfo.CurrentLanguageID
            strSQL &= "   ) "
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' An ID lookup goes straight to the row and does not apply the Active filter, so
                ' inactive subcontractors still resolve by ID.
                strSQL &= " WHERE [TMS_Subcontractor].[ID] = " & lID
            Else
                ' Code and name searches only consider subcontractors whose Active flag equals
                ' YesNoType.Yes.
                strSQL &= " WHERE TMS_SubContractor.Active = " & LANTAVIA.Enums.YesNoType.Yes
                strSQL &= " ) As [Creditor] "
                strSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        ' sCode is matched when searching by code, sDescription when searching by
                        ' name. Each is quoted through the handler's Str2SQL.
                        strSQL &= " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Name
                        strSQL &= " [Name] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If
            dstData = chlHandler.DatabaseObject.GetDataSet(strSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstData)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' More than one row means the code or name is ambiguous. For example, two
                    ' active subcontractors whose creditor code is "ABC" give two rows, and the
                    ' lookup fails rather than picking one.
                    If dstData.Tables(0).Rows.Count > 1 Then Return False
                    sCode = dstData.Tables(0).Rows.Item(0)("Code").ToString
                    sDescription = dstData.Tables(0).Rows.Item(0)("Name").ToString
                    ' The ID is written back even for code or name searches, which is how the text
                    ' box learns the database ID of what the user typed.
                    lID = dstData.Tables(0).Rows.Item(0)("ID")
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
#End Region
#End Region
    ''' <summary>
    ''' Finds the creditor linked to a subcontractor by placing a subquery inside the condition
    ''' passed to clsCreditor.GetCreditor. For subcontractor 7, that condition becomes " WHERE [ID]
    ''' = ( SELECT CreditorID FROM TMS_Subcontractor WHERE ID = 7 )". bHeaderOnly is passed straight
    ''' through to clsCreditor.GetCreditor.
    ''' </summary>
    Public Shared Function GetCreditor(ByVal lSubcontractorID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_Creditor
        Dim typCreditor As New cls_Creditor
        Try
            typCreditor = clsCreditor.GetCreditor("" & _
                                " WHERE [ID] = ( " & _
                                "     SELECT CreditorID " & _
                                "     FROM TMS_Subcontractor " & _
                                "     WHERE ID = " & lSubcontractorID & _
                                " ) " _
                                , typConnection, bHeaderOnly)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCreditor
    End Function

End Class
