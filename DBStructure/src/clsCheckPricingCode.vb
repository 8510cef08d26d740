' Checks a pricing code from the parameter store and repairs pricing headers whose table-type
' columns disagree with their pricing code's numeric fields. Building the class with an ID, or
' setting PricingCodeID, loads that code's parameter and its quantity-break flag. CheckIntegrity
' then works from that loaded state, and for quantity-break codes it queries for active effective
' dates that have no quantity-break rows. CorrectTableTypeCriteria does not use the loaded code:
' it lists mismatched headers for all codes, asks the user, and runs ReAlignPricingCodeTableTypes
' inside a transaction. Errors go to the connection's handler instead of being thrown, and
' failures come back as False.
Imports System.Reflection
Imports DBConnector
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

''' <summary>
''' Uses the pricing code loaded by LoadPricingCodeDetails for the integrity check. The table-type
''' alignment methods build their own queries and need only the connection.
''' </summary>
Public Class clsCheckPricingCode : Implements IDisposable
    Private _lPricingCodeID As Long = 0
    Private _typPricingCodeParam As cls_Param
    ''' <summary>
    ''' Holds whether the loaded code's FlagField1 equals 1. CheckIntegrity reads it to decide
    ''' whether the quantity-break query is needed.
    ''' </summary>
    Private _bIsQtyBreak As Boolean = False
    Private _bSilentMode As Boolean = False
    ''' <summary>
    ''' Becomes True when the parameter lookup finds no pricing code with this ID. Callers read it
    ''' through CriticalErrorsFound.
    ''' </summary>
    Private _bCriticalProblemsFound As Boolean = False
    Private _bSkipMessageIfNoErrorsFound As Boolean = False
    ''' <summary>
    ''' Provides the parameter lookup, the database connector and the message and error handler.
    ''' Every method here goes through it.
    ''' </summary>
    Private _typConnection As IConnectionVars

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Silent mode is assigned before LoadPricingCodeDetails runs, so a not-found message raised
    ''' during construction already honours it.
    ''' </summary>
    Public Sub New(ByVal PricingCodeID As Long, ByVal SilentMode As Boolean, ByVal typConnection As IConnectionVars)
        Try
            _lPricingCodeID = PricingCodeID
            _bSilentMode = SilentMode
            _bCriticalProblemsFound = False
            _typConnection = typConnection
            LoadPricingCodeDetails()

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Loads no pricing code, so CheckIntegrity returns False until PricingCodeID is set. The
    ''' alignment methods work without a loaded code.
    ''' </summary>
    Public Sub New(ByVal typConnection As IConnectionVars)
        Try
            _lPricingCodeID = 0
            _bSilentMode = False
            _bCriticalProblemsFound = False
            _typConnection = typConnection
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Property PricingCodeID As Long
        Get
            Return _lPricingCodeID
        End Get
        Set(ByVal value As Long)
            ' Assigning an ID reloads the code at once. Set SilentMode first if the not-found
            ' message should be suppressed.
            _lPricingCodeID = value
            LoadPricingCodeDetails()
        End Set
    End Property

    Public Property SilentMode As Boolean
        Get
            SilentMode = _bSilentMode
        End Get
        Set(ByVal value As Boolean)
            _bSilentMode = value
        End Set
    End Property

    Public ReadOnly Property CriticalErrorsFound As Boolean
        Get
            CriticalErrorsFound = _bCriticalProblemsFound
        End Get
    End Property

    Public ReadOnly Property PricingCodeParam As cls_Param
        Get
            PricingCodeParam = _typPricingCodeParam
        End Get
    End Property

    Public Property SkipMessageIfNoErrorsFound As Boolean
        Get
            SkipMessageIfNoErrorsFound = _bSkipMessageIfNoErrorsFound
        End Get
        Set(ByVal value As Boolean)
            _bSkipMessageIfNoErrorsFound = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True on every path, including a code that is not found and a caught exception.
    ''' Callers find out about a missing code only through CriticalErrorsFound.
    ''' </summary>
    Private Function LoadPricingCodeDetails()
        Try
            _typPricingCodeParam = _typConnection.prmParameters.GetParamClass("PRICING_CODE", SearchParam_SortByTypes.ByID, _lPricingCodeID.ToString)
            ' An ID of zero or less from the lookup means no pricing code matched. The message
            ' then shows the Code of that empty result.
            If _typPricingCodeParam.ID <= 0 Then
                If _bSilentMode = False Then _typConnection.chlHandler.MLMsg_Handler("clsCheckPricingCode_1", MsgBoxStyle.Critical, {(_typPricingCodeParam.Code)})
                _bCriticalProblemsFound = True
                Exit Try
            End If

            ' Only a FlagField1 value of exactly 1 marks a quantity-break code; for example, 0 or
            ' 2 both give False.
            _bIsQtyBreak = (_typPricingCodeParam.FlagField1 = 1)

            Return (True)
        Catch exError As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try

        Return (True)
    End Function

    ''' <summary>
    ''' The left join to PricingQuantityBreak, combined with PQB.ID IS NULL, keeps only effective
    ''' dates that have no quantity-break rows. For example, a code with three active dates, one of
    ''' which has breaks, returns two rows. The ID is a Long, so it is concatenated as a bare number
    ''' without quotes.
    ''' </summary>
    Private Function GetSQLDetectMissingQtyBreakLinks() As String
        Dim strSQL As String = String.Empty

        Try
            strSQL = "SELECT " & vbNewLine &
                     "   PED.* " & vbNewLine &
                     "   ,PH.* " & vbNewLine &
                     "   ,PQB.* " & vbNewLine &
                     "FROM PricingEffectiveDate PED " & vbNewLine &
                     "	LEFT JOIN PricingHeader PH ON PH.ID = PED.PricingHeaderID " & vbNewLine &
                     "	LEFT JOIN [Param] AS [PricingCode] ON PricingCode.ID = PH.PricingCodeID " & vbNewLine &
                     "	LEFT JOIN PricingQuantityBreak PQB ON PQB.PricingEffectiveDateID = PED.ID " & vbNewLine &
                     " WHERE " & vbNewLine &
                     "   [PricingCode].ID = " & _lPricingCodeID & vbNewLine &
                     "   AND PED.Active = 1 " & vbNewLine &
                     "   AND PQB.ID IS NULL " & vbNewLine

        Catch exError As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try

        Return (strSQL)
    End Function

    ''' <summary>
    ''' An empty result means every active effective date has quantity breaks, so the method returns
    ''' True. Any rows trigger a warning that carries the row count, and the method returns False. A
    ''' connector error is passed to the handler and also returns False.
    ''' </summary>
    Private Function CheckQtyBreakLinks() As Boolean
        Dim bRetVal As Boolean = False
        Try
            Dim strSQL As String = GetSQLDetectMissingQtyBreakLinks()
            Dim dstPricingEffectiveDate As DataSet = _typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstPricingEffectiveDate)
                Case TrueFalseErrorType.Error
                    ' error occurred, handle it
                    _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    If _bSilentMode = False Then _typConnection.chlHandler.MLMsg_Handler("clsCheckPricingCode_4", MsgBoxStyle.Exclamation, {_typPricingCodeParam.Code, dstPricingEffectiveDate.Tables(0).Rows.Count})
                Case TrueFalseErrorType.True
                    ' the pricing code is linked properly
                    bRetVal = True
            End Select

        Catch exError As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try

        Return (bRetVal)
    End Function

    ''' <summary>
    ''' Returns False when no code is loaded or the lookup failed. Codes that are not quantity
    ''' breaks pass without running a query. A failed link check ends the method before the success
    ''' message.
    ''' </summary>
    Public Function CheckIntegrity() As Boolean
        Dim bPassedIntegrity As Boolean = False

        Try
            'if the pricing code is a quantity break, then we need to make sure all 
            'quantity breaks are linked to an effective date
            If _typPricingCodeParam Is Nothing OrElse _typPricingCodeParam.ID <= 0 Then Exit Try
            If _bIsQtyBreak Then
                bPassedIntegrity = CheckQtyBreakLinks()
                If bPassedIntegrity = False Then Exit Try
            Else
                bPassedIntegrity = True
            End If
            ' The success message appears only when silent mode is off and
            ' SkipMessageIfNoErrorsFound is False.
            If _bSilentMode = False And bPassedIntegrity = True And _bSkipMessageIfNoErrorsFound = False Then _typConnection.chlHandler.MLMsg_Handler("clsCheckPricingCode_5", MsgBoxStyle.Exclamation, {_typPricingCodeParam.Code})
        Catch exError As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try

        Return (bPassedIntegrity)
    End Function

    ''' <summary>
    ''' Ignores silent mode, so the confirmation prompt is always shown when mismatches exist. The
    ''' method returns True when there are no mismatches or the user answers No. It returns the
    ''' update result when the user answers Yes.
    ''' </summary>
    Public Function CorrectTableTypeCriteria() As Boolean
        Dim bRetVal = False
        Try
            Dim dstPricingCodes As DataTable = GetAlignmentProblemsDataset()

            If dstPricingCodes IsNot Nothing AndAlso dstPricingCodes.Rows.Count > 0 Then
                Dim sMsg = ""
                ' Group the DataTable rows by the value of Column Code and count the number of rows in each group
                Dim rowsOfCodes = (From x In dstPricingCodes
                                   Group x By key = x.Field(Of String)("Code") Into grp = Group
                                   Select New With {.Code = key, .Count = grp.Count}).ToList()
                'Put the rowsOfCodes object into an IEnumerable
                Dim result = rowsOfCodes.Select(Function(row) row)

                For Each row In result
                    If sMsg <> "" Then sMsg += vbNewLine
                    sMsg += "Pricing code: " & row.Code.ToString & " - " & row.count.ToString & " rows"
                    ' Writes only the count to the debug output, not the code.
                    clsCommonFunctions.DebugWriteline(row.Count.ToString)
                Next
                ' The realignment runs only on a Yes answer. The same summary text goes into the
                ' prompt and into the log entry.
                If _typConnection.chlHandler.MLMsg_Handler("clsCheckPricingCode_7", MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.YesNo, {sMsg}) = MsgBoxResult.Yes Then
                    bRetVal = ReAlignPricingCodeTableTypes()

                    If bRetVal Then
                        _typConnection.chlHandler.MLMsg_Handler("clsCheckPricingCode_8", MsgBoxStyle.Information)
                        ' log all pricing codes that had the pricing table types changed
                        Dim logErrorMsg As String = _typConnection.chlHandler.GetMLMessage("clsCheckPricingCode_9", {sMsg})
                        _typConnection.chlHandler.LogError($"clsCheckPricingCode.{MethodInfo.GetCurrentMethod().Name}", logErrorMsg)
                    End If

                Else
                    'user choose not to update, so funciton returns true without making a change
                    bRetVal = True
                End If
            Else
                'tables had no conflicts to clear
                bRetVal = True
            End If

        Catch exError As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Covers pricing headers for every pricing code, not just _lPricingCodeID. It returns Nothing
    ''' if an exception is caught, and the caller treats that the same as having no rows.
    ''' </summary>
    Public Function GetAlignmentProblemsDataset() As DataTable
        Dim dstPricingCodes As DataTable = Nothing
        Try
            Dim sSelect As String = ""
            sSelect &= " SELECT TOP 100 PERCENT " & vbNewLine
            sSelect &= " PCODE.Code, PH.* " & vbNewLine
            sSelect &= " FROM PricingHeader PH " & vbNewLine
            ' Restricting PCODE to the PRICING_CODE group means a header with no matching
            ' parameter gets NULL fields. NULL comparisons in the criteria are never true, so such
            ' a header is never reported.
            sSelect &= " LEFT JOIN Param PCODE ON PCODE.ID = PH.PricingCodeID AND PCODE .Param = 'PRICING_CODE'" & vbNewLine
            sSelect &= " WHERE" & vbNewLine
            sSelect &= GetSQL_UnmatchedCriteria() & vbNewLine
            sSelect &= " ORDER BY PCODE.Code, PH.ID " & vbNewLine
            dstPricingCodes = _typConnection.dbcConnector.GetDataTable(sSelect)

        Catch exError As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try

        Return dstPricingCodes
    End Function

    ''' <summary>
    ''' Updates every mismatched header in one statement. It uses the same WHERE text as
    ''' GetAlignmentProblemsDataset, so the rows updated are the rows that were reported.
    ''' </summary>
    Public Function ReAlignPricingCodeTableTypes() As Boolean
        Dim bRetVal As Boolean = False
        Try
            'PricingTableTypeID_1 - 12 = NumField1-13 Except 10
            Dim sSQL = ""
            sSQL &= " UPDATE PricingHeader " & vbNewLine
            sSQL &= " SET " & vbNewLine
            sSQL &= " 	PricingTableTypeID_1 = PCODE.NumField1 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_2 = PCODE.NumField2 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_3 = PCODE.NumField3 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_4 = PCODE.NumField4 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_5 = PCODE.NumField5 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_6 = PCODE.NumField6 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_7 = PCODE.NumField7 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_8 = PCODE.NumField8 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_9 = PCODE.NumField9 " & vbNewLine
            ' Table types 10 to 12 map to NumField11 to NumField13, so NumField10 is skipped. This
            ' mapping must stay identical to the one in GetSQL_UnmatchedCriteria.
            sSQL &= " 	,PricingTableTypeID_10 = PCODE.NumField11 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_11 = PCODE.NumField12 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_12 = PCODE.NumField13 " & vbNewLine
            sSQL &= " FROM PricingHeader PH" & vbNewLine
            sSQL &= " LEFT JOIN Param PCODE ON PCODE.ID = PH.PricingCodeID AND PCODE .Param = 'PRICING_CODE'" & vbNewLine
            sSQL &= " WHERE" & vbNewLine
            sSQL &= GetSQL_UnmatchedCriteria() & vbNewLine

            bRetVal = _typConnection.dbcConnector.BeginTransaction()
            ' If the transaction cannot begin, the method returns False without reporting
            ' anything.
            If Not bRetVal Then Exit Try
            bRetVal = _typConnection.dbcConnector.ExecTransaction(sSQL)
            ' A failed execution is rolled back and reported. On success, the return value is the
            ' result of the commit.
            If Not bRetVal Then
                _typConnection.dbcConnector.RollbackTransaction()
                _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                bRetVal = _typConnection.dbcConnector.CommitTransaction()
            End If

        Catch exError As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Joins the twelve column comparisons with OR, so one differing column is enough to select a
    ''' header. Changing this text changes both the report and the update, and it must keep the same
    ''' column mapping as the SET list.
    ''' </summary>
    Private Function GetSQL_UnmatchedCriteria() As String
        Dim sCriteria As String = ""
        Try
            sCriteria &= " 	PH.PricingTableTypeID_1 <> PCODE.NumField1 " & vbNewLine
            sCriteria &= " 	OR PH.PricingTableTypeID_2 <> PCODE.NumField2 " & vbNewLine
            sCriteria &= " 	OR PH.PricingTableTypeID_3 <> PCODE.NumField3 " & vbNewLine
            sCriteria &= " 	OR PH.PricingTableTypeID_4 <> PCODE.NumField4 " & vbNewLine
            sCriteria &= " 	OR PH.PricingTableTypeID_5 <> PCODE.NumField5 " & vbNewLine
            sCriteria &= " 	OR PH.PricingTableTypeID_6 <> PCODE.NumField6 " & vbNewLine
            sCriteria &= " 	OR PH.PricingTableTypeID_7 <> PCODE.NumField7 " & vbNewLine
            sCriteria &= " 	OR PH.PricingTableTypeID_8 <> PCODE.NumField8 " & vbNewLine
            sCriteria &= " 	OR PH.PricingTableTypeID_9 <> PCODE.NumField9 " & vbNewLine
            sCriteria &= " 	OR PH.PricingTableTypeID_10 <> PCODE.NumField11 " & vbNewLine
            sCriteria &= " 	OR PH.PricingTableTypeID_11 <> PCODE.NumField12 " & vbNewLine
            sCriteria &= " 	OR PH.PricingTableTypeID_12 <> PCODE.NumField13 " & vbNewLine
        Catch exError As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
        Return sCriteria
    End Function
End Class
