' Reads, builds SQL for and saves manual Thai tax entries kept in the ThaiTax_ManualEntry table.
' The GetSQL_ functions only assemble statement text, while Insert and Update run that text
' through the connection's connector. Lookups go from the ID overload of GetThaiTax_ManualEntry to
' the clause overload, which builds a SELECT and passes the returned dataset to
' Populate_ThaiTax_ManualEntry. SaveManualTax splits one entry into detail rows with GetTaxDetail
' and sends a single batch that generates the tax number, inserts the entry and then inserts the
' details keyed to the entry's new identity. Failures are reported through the connection's
' handler rather than thrown, so callers receive default objects, empty or substitute SQL, or
' False.
Imports System.Reflection
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports DBStructure.clsCommonFunctions
Imports DBStructure.clsThaiTax_Detail

Public Class clsThaiTax_ManualEntry
        ''' <summary>
        ''' Maps one row of the first table into a new entry, with lRow choosing the row (0 by
        ''' default). An empty dataset returns the untouched new object. An Unknown emptiness
        ''' result, an out-of-range row or a failed conversion is reported, and the object is still
        ''' returned with whatever fields were set before the failure.
        ''' </summary>
        Public Shared Function Populate_ThaiTax_ManualEntry(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_ThaiTax_ManualEntry
        Dim typThaiTax_ManualEntry As New cls_ThaiTax_ManualEntry
        Try
            Dim dtrData As DataRow
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Unknown
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True '  Dataset is empty
                ' do nothing!
                Case TrueFalseErrorType.False '  Dataset has data
                    ' CInt narrows the Long row index, so an index above the Integer range throws
                    ' and lands in the catch below.
                    dtrData = dtsDataset.Tables(0).Rows(CInt(lRow))
                    ' CLng and CDbl throw on DBNull, so every numeric column must be non-null; the
                    ' string columns read through ToString and become "" when null.
                    typThaiTax_ManualEntry.ID = CLng(dtrData("ID"))
                    typThaiTax_ManualEntry.ManualTaxNo = dtrData("ManualTaxNo").ToString()
                    typThaiTax_ManualEntry.GLPeriodID = CLng(dtrData("GLPeriodID"))
                    typThaiTax_ManualEntry.TaxCategory = CInt(dtrData("TaxCategory"))
                    typThaiTax_ManualEntry.TaxCodeID = CLng(dtrData("TaxCodeID"))
                    typThaiTax_ManualEntry.GrossAmount = CDbl(dtrData("GrossAmount"))
                    typThaiTax_ManualEntry.NetAmount = CDbl(dtrData("NetAmount"))
                    typThaiTax_ManualEntry.TaxAmount = CDbl(dtrData("TaxAmount"))
                    typThaiTax_ManualEntry.Percentage = CDbl(dtrData("Percentage"))
                    typThaiTax_ManualEntry.TaxFreeAmount = CDbl(dtrData("TaxFreeAmount"))
                    typThaiTax_ManualEntry.TaxFreeCodeID = CLng(dtrData("TaxFreeCodeID"))
                    typThaiTax_ManualEntry.DocTypeID = CLng(dtrData("DocTypeID"))
                    typThaiTax_ManualEntry.DocNo = dtrData("DocNo").ToString()
                    ' DocDate is the only column checked for null; when it is null, the object
                    ' keeps its own default for that field.
                    If Not IsDBNull(dtrData("DocDate")) Then
                        typThaiTax_ManualEntry.DocDate = CDate(dtrData("DocDate"))
                    End If
                    typThaiTax_ManualEntry.RefCode = dtrData("RefCode").ToString()
                    typThaiTax_ManualEntry.RefName = dtrData("RefName").ToString()
                    typThaiTax_ManualEntry.TaxIDCode = dtrData("TaxIDCode").ToString()
                    typThaiTax_ManualEntry.Description = dtrData("Description").ToString()
                    ' UserID and LastUpdated go through ToString first, so a null here becomes ""
                    ' and the conversion fails into the catch.
                    typThaiTax_ManualEntry.UserID = CLng(dtrData("UserID").ToString())
                    typThaiTax_ManualEntry.LastUpdated = CDate(dtrData("LastUpdated").ToString())
                    dtrData = Nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typThaiTax_ManualEntry
    End Function

    ''' <summary>
    ''' Executes the UPDATE produced by GetSQL_Update_ThaiTax_ManualEntry and returns ExecSQL's
    ''' result. When execution returns False, the connector's stored exception is reported as well,
    ''' so the caller only needs to check the Boolean.
    ''' </summary>
    Public Shared Function UpdateThaiTax_ManualEntry(ByVal typThaiTax_ManualEntry As cls_ThaiTax_ManualEntry, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSql As String = ""
            sSql = GetSQL_Update_ThaiTax_ManualEntry(typThaiTax_ManualEntry, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSql)
            If Not bResult Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Same flow as the update, using the insert builder without sManualTaxNo, so the entry's own
    ''' ManualTaxNo is quoted through Str2SQL. ID is not part of the column list, so its value comes
    ''' from the database.
    ''' </summary>
    Public Shared Function InsertThaiTax_ManualEntry(ByVal typThaiTax_ManualEntry As cls_ThaiTax_ManualEntry, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSql As String = ""
            sSql = GetSQL_Insert_ThaiTax_ManualEntry(typThaiTax_ManualEntry, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSql)
            If Not bResult Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    Public Shared Function GetSQL_Insert_ThaiTax_ManualEntry(ByVal typThaiTax_ManualEntry As cls_ThaiTax_ManualEntry, ByVal typConnection As IConnectionVars, Optional ByVal sManualTaxNo As String = "") As String
        Dim sSql As String = ""
        Try
            With typThaiTax_ManualEntry
                ' Example: .ManualTaxNo = "" with sManualTaxNo = "@ManualTaxNo" passes, while both
                ' being "" stops here.
                If .ManualTaxNo = "" And sManualTaxNo = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, "[ManualTaxNo] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSql
                End If
                sSql = " INSERT INTO [ThaiTax_ManualEntry] "
                sSql += " ( "
                sSql += "  [ManualTaxNo] "
                sSql += ", [GLPeriodID] "
                sSql += ", [TaxCategory] "
                sSql += ", [TaxCodeID] "
                sSql += ", [GrossAmount] "
                sSql += ", [NetAmount] "
                sSql += ", [TaxAmount] "
                sSql += ", [Percentage] "
                sSql += ", [TaxFreeAmount] "
                sSql += ", [TaxFreeCodeID] "
                sSql += ", [DocTypeID] "
                sSql += ", [DocNo] "
                sSql += ", [DocDate] "
                sSql += ", [RefCode] "
                sSql += ", [RefName] "
                sSql += ", [TaxIDCode] "
                sSql += ", [Description] "
                sSql += ", [UserID] "
                sSql += ", [LastUpdated] "
                sSql += " ) "
                sSql += " VALUES "
                sSql += " ( "
                ' The explicit argument wins over the object's field whenever it is non-empty.
                If sManualTaxNo = "" Then
                    sSql += "  " & typConnection.dbcConnector.Str2SQL(.ManualTaxNo)
                Else
                    sSql += "  " & sManualTaxNo
                End If
                ' Numeric fields are appended unquoted through VB's default string conversion, in
                ' the same order as the column list above.
                sSql += ", " & .GLPeriodID
                sSql += ", " & .TaxCategory
                sSql += ", " & .TaxCodeID
                sSql += ", " & .GrossAmount
                sSql += ", " & .NetAmount
                sSql += ", " & .TaxAmount
                sSql += ", " & .Percentage
                sSql += ", " & .TaxFreeAmount
                sSql += ", " & .TaxFreeCodeID
                sSql += ", " & .DocTypeID
                sSql += ", " & typConnection.dbcConnector.Str2SQL(.DocNo)
                ' Dates are rendered by Date2SQL. DocDate is written as the object holds it,
                ' including its default when Populate left it unset.
                sSql += ", " & typConnection.dbcConnector.Date2SQL(.DocDate)
                sSql += ", " & typConnection.dbcConnector.Str2SQL(.RefCode)
                sSql += ", " & typConnection.dbcConnector.Str2SQL(.RefName)
                sSql += ", " & typConnection.dbcConnector.Str2SQL(.TaxIDCode)
                sSql += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSql += ", " & .UserID
                sSql += ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSql += " ) "
            End With
        Catch ex As Exception
            ' On an exception, the returned text becomes a call to LogCriticalError with this
            ' method's name, so an executor runs that instead of a half-built statement.
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column of the row whose ID matches the entry's ID.
    ''' ManualTaxNo must be non-empty; otherwise "" is returned after reporting. An ID that matches
    ''' no row leaves the table unchanged.
    ''' </summary>
    Public Shared Function GetSQL_Update_ThaiTax_ManualEntry(ByVal typThaiTax_ManualEntry As cls_ThaiTax_ManualEntry, ByVal typConnection As IConnectionVars) As String
        Dim sSql As String = ""
        Try
            With typThaiTax_ManualEntry
                If .ManualTaxNo = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, "[ManualTaxNo] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSql
                End If
                sSql = " UPDATE [ThaiTax_ManualEntry] "
                sSql += " SET "
                sSql += "  [ManualTaxNo] = " & typConnection.dbcConnector.Str2SQL(.ManualTaxNo)
                sSql += ", [GLPeriodID] = " & .GLPeriodID
                sSql += ", [TaxCategory] = " & .TaxCategory
                sSql += ", [TaxCodeID] = " & .TaxCodeID
                sSql += ", [GrossAmount] = " & .GrossAmount
                sSql += ", [NetAmount] = " & .NetAmount
                sSql += ", [TaxAmount] = " & .TaxAmount
                sSql += ", [Percentage] = " & .Percentage
                sSql += ", [TaxFreeAmount] = " & .TaxFreeAmount
                sSql += ", [TaxFreeCodeID] = " & .TaxFreeCodeID
                sSql += ", [DocTypeID] = " & .DocTypeID
                sSql += ", [DocNo] = " & typConnection.dbcConnector.Str2SQL(.DocNo)
                sSql += ", [DocDate] = " & typConnection.dbcConnector.Date2SQL(.DocDate)
                sSql += ", [RefCode] = " & typConnection.dbcConnector.Str2SQL(.RefCode)
                sSql += ", [RefName] = " & typConnection.dbcConnector.Str2SQL(.RefName)
                sSql += ", [TaxIDCode] = " & typConnection.dbcConnector.Str2SQL(.TaxIDCode)
                sSql += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSql += ", [UserID] = " & .UserID
                sSql += ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSql += " WHERE "
                sSql += " [ID] "
                sSql += " = "
                ' The ID is appended as a bare number; for example, ID 42 ends the statement with
                ' "[ID]  = 42".
                sSql &= .ID
            End With
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' Only the entry's ID is read; the statement is built without any further checks on the entry.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ThaiTax_ManualEntry(ByVal typThaiTax_ManualEntry As cls_ThaiTax_ManualEntry, ByVal typConnection As IConnectionVars) As String
        Dim sSql As String = ""
        Try
            sSql = " DELETE [ThaiTax_ManualEntry] "
            sSql += " WHERE "
            sSql += " [ID] = " & typThaiTax_ManualEntry.ID
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must bring its own leading space and
    ''' keyword, for example " WHERE [ID] = 5"; an empty condition selects every row. The column
    ''' names match the fields that Populate_ThaiTax_ManualEntry reads.
    ''' </summary>
    Public Shared Function GetSQL_ThaiTax_ManualEntry(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSql As String = ""
        Try
            sSql = " SELECT "
            sSql += "  [ID] "
            sSql += ", [ManualTaxNo] "
            sSql += ", [GLPeriodID] "
            sSql += ", [TaxCategory] "
            sSql += ", [TaxCodeID] "
            sSql += ", [GrossAmount] "
            sSql += ", [NetAmount] "
            sSql += ", [TaxAmount] "
            sSql += ", [Percentage] "
            sSql += ", [TaxFreeAmount] "
            sSql += ", [TaxFreeCodeID] "
            sSql += ", [DocTypeID] "
            sSql += ", [DocNo] "
            sSql += ", [DocDate] "
            sSql += ", [RefCode] "
            sSql += ", [RefName] "
            sSql += ", [TaxIDCode] "
            sSql += ", [Description] "
            sSql += ", [UserID] "
            sSql += ", [LastUpdated] "
            sSql += " FROM [ThaiTax_ManualEntry] "
            sSql += sCondition
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' Turns the ID into a clause and delegates; for example, 7 becomes " WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetThaiTax_ManualEntry(ByVal lThaiTax_ManualEntryID As Long, ByVal typConnection As IConnectionVars) As cls_ThaiTax_ManualEntry
        Dim typThaiTax_ManualEntry As New cls_ThaiTax_ManualEntry
        Try
            typThaiTax_ManualEntry = GetThaiTax_ManualEntry(" WHERE [ID] = " & lThaiTax_ManualEntryID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typThaiTax_ManualEntry
    End Function

    ''' <summary>
    ''' Only the first matching row is mapped, because Populate is called with its default lRow of
    ''' 0. When nothing matches, a default object is returned.
    ''' </summary>
    Public Shared Function GetThaiTax_ManualEntry(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_ThaiTax_ManualEntry
        Dim typThaiTax_ManualEntry As New cls_ThaiTax_ManualEntry
        Try
            Dim sSql As String = ""
            sSql = GetSQL_ThaiTax_ManualEntry(typConnection, sSearchClause)
            typThaiTax_ManualEntry = Populate_ThaiTax_ManualEntry(typConnection.dbcConnector.GetDataSet(sSql), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typThaiTax_ManualEntry
    End Function

    ''' <summary>
    ''' Copies the header fields of the manual entry onto a new detail and takes the tax code and
    ''' the three amounts from the arguments, so one entry can produce several details. DocID is
    ''' copied from the entry's ID. TxnDate is the local time at which the detail is built.
    ''' </summary>
    Private Shared Function GetSingleTaxDetail(ByVal typManualTax As cls_ThaiTax_ManualEntry, _
                                        ByVal lTaxCodeID As Long, _
                                        ByVal decGrossAmount As Decimal, _
                                        ByVal decNetAmount As Decimal, _
                                        ByVal decTaxAmount As Decimal, _
                                        ByVal typConnection As IConnectionVars) As cls_ThaiTax_Detail
        Dim typTaxDetail As New cls_ThaiTax_Detail
        Try
            With typTaxDetail
                .TaxCategory = typManualTax.TaxCategory
                .TaxCodeID = lTaxCodeID
                .GLPeriodID = typManualTax.GLPeriodID
                .DocDate = typManualTax.DocDate
                .DocID = typManualTax.ID
                .DocTypeID = typManualTax.DocTypeID
                .GrossAmount = decGrossAmount
                .TaxAmount = decTaxAmount
                .NetAmount = decNetAmount
                .RefCode = typManualTax.RefCode
                .RefName = typManualTax.RefName
                .TaxIDCode = typManualTax.TaxIDCode
                .TxnDate = Now
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTaxDetail
    End Function

    ''' <summary>
    ''' Always creates one detail for TaxCodeID with the entry's gross, net and tax amounts. A
    ''' second detail is added for TaxFreeCodeID only when TaxFreeAmount &gt; 0, using that amount
    ''' as both gross and net, with tax 0. Example: gross 1070, net 1000, tax 70 and tax-free 200
    ''' yield (1070, 1000, 70) and (200, 200, 0). The Double fields are converted with CDec.
    ''' </summary>
    Private Shared Function GetTaxDetail(ByVal typManualTax As cls_ThaiTax_ManualEntry, _
                                         ByVal typConnection As IConnectionVars) As cls_ThaiTax_Detail()
        ' Starts as an empty array; each ReDim Preserve below uses the current Length as the new
        ' upper bound, which adds exactly one slot for the next assignment.
        Dim typTaxDetail(-1) As cls_ThaiTax_Detail
        Try
            With typManualTax
                ReDim Preserve typTaxDetail(typTaxDetail.Length)
                typTaxDetail(typTaxDetail.Length - 1) = GetSingleTaxDetail(typManualTax, .TaxCodeID, CDec(.GrossAmount), CDec(.NetAmount), CDec(.TaxAmount), typConnection)
                If .TaxFreeAmount > 0 Then
                    ReDim Preserve typTaxDetail(typTaxDetail.Length)
                    typTaxDetail(typTaxDetail.Length - 1) = GetSingleTaxDetail(typManualTax, .TaxFreeCodeID, CDec(.TaxFreeAmount), CDec(.TaxFreeAmount), CDec(0), typConnection)
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTaxDetail
    End Function

    Public Shared Function SaveManualTax(ByVal typManualTax As cls_ThaiTax_ManualEntry, _
                                         ByVal bInTransaction As Boolean, _
                                         ByVal typConnection As IConnectionVars) As Boolean
        Dim isSaved As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim typTaxDetail() As cls_ThaiTax_Detail = GetTaxDetail(typManualTax, typConnection)

            'Generate Manual Tax No
            sSQL &= "DECLARE @ManualTaxNo AS Nvarchar(20)"
            sSQL &= " SET @ManualTaxNo = ("
            ' The text returned by GenerateNumber is wrapped in parentheses as the value assigned
            ' to @ManualTaxNo, so it must form a single scalar expression or subquery.
            sSQL &= GenerateNumber("MANUAL_TAX", typConnection)
            sSQL &= " ) "

            'Insert ThaiTax_ManualEntry
            sSQL &= "DECLARE @ManualTaxID AS BIGINT "
            ' Passing the variable name makes the insert reference @ManualTaxNo unquoted instead
            ' of a literal number.
            sSQL &= GetSQL_Insert_ThaiTax_ManualEntry(typManualTax, typConnection, "@ManualTaxNo")
            ' @@IDENTITY holds the last identity value created on the connection, which at this
            ' point is the new entry's ID.
            sSQL &= " SET @ManualTaxID = @@IDENTITY "

            For i As Integer = 0 To typTaxDetail.Length - 1
                ' Each detail insert receives "@ManualTaxID" to link the detail to the new entry.
                ' Blank lines keep the statements apart inside the batch.
                sSQL &= clsThaiTax_Detail.GetSQL_Insert_ThaiTax_Detail(typTaxDetail(i), typConnection, "@ManualTaxID") & ControlChars.NewLine & ControlChars.NewLine
            Next

            If bInTransaction Then
                isSaved = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                isSaved = CompleteTransaction(typConnection, sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return isSaved
    End Function

End Class
