' Keeps one running total row per batch card and part key in [VALLATRO_BatchCardPartsUsed].
' GetSQL_SaveBatchCardPartsUsed only builds a script, which the caller runs. That script declares
' the key as T-SQL variables with literal values, then adds to the matching row or inserts one.
' PopulateBatchCardPartID runs afterwards and finds the row's ID through the same WHERE_SAME_PART
' clause, this time with real parameters. After quantities have been adjusted,
' GetSQL_DeleteBlankLines removes the rows left at zero.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Stock picked for and used by batch cards ([VALLATRO_BatchCardPartsUsed]): one row a batch card,
''' product, serial batch, grade, dates, mix and issue, holding the picked and used quantities.
''' </summary>
Public Class clsBatchCardPartsUsed

    ''' <summary>
    ''' The same clause serves both the DECLAREd variables and bound parameters, so both paths match
    ''' the same row. ISNULL on both dates makes a NULL date on both sides count as equal, which a
    ''' plain = would not.
    ''' </summary>
    Private Const WHERE_SAME_PART As String = " WHERE [BatchCardID] = @BatchCardID AND [ProductID] = @ProductID AND [SerialBatch] = @SerialBatch AND [GradeID] = @GradeID " &
                                              " AND ISNULL([UseByDate], 0) = ISNULL(@UseByDate, 0) AND ISNULL([MfgDate], 0) = ISNULL(@MfgDate, 0) AND [MixName] = @MixName AND [IssueNo] = @IssueNo "

    ''' <summary>
    ''' The parts picked for one batch card: every column of the table.
    ''' </summary>
    Public Shared Function GetVALLATRO_BatchCardPartsUsed(ByVal lBatchCardID As Long, ByVal typConnection As IConnectionVars) As DataSet
        Dim dtsPartsUsed As DataSet = Nothing
        Try
            dtsPartsUsed = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [VALLATRO_BatchCardPartsUsed] WHERE [BatchCardID] = @BatchCardID ORDER BY [ID] ", "Table", New Hashtable From {{"@BatchCardID", lBatchCardID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsPartsUsed) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsPartsUsed
    End Function

    ''' <summary>
    ''' The variable names must match those in WHERE_SAME_PART. Because these are DECLAREs, two such
    ''' scripts cannot share one T-SQL batch, since a second declaration of the same name is
    ''' rejected there.
    ''' </summary>
    Private Shared Function GetSQL_Declare(ByVal typPart As cls_VALLATRO_BatchCardPartsUsed, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String
        With typPart
            sSQL = " DECLARE @BatchCardID BIGINT = " & .BatchCardID & vbNewLine
            sSQL &= " DECLARE @ProductID BIGINT = " & .ProductID & vbNewLine
            sSQL &= " DECLARE @SerialBatch NVARCHAR(100) = " & typConnection.dbcConnector.Str2SQL(.SerialBatch) & vbNewLine
            sSQL &= " DECLARE @GradeID BIGINT = " & .GradeID & vbNewLine
            sSQL &= " DECLARE @UseByDate DATETIME = " & typConnection.dbcConnector.Date2SQL(.UseByDate) & vbNewLine
            sSQL &= " DECLARE @MfgDate DATETIME = " & typConnection.dbcConnector.Date2SQL(.MfgDate) & vbNewLine
            sSQL &= " DECLARE @MixName NVARCHAR(100) = " & typConnection.dbcConnector.Str2SQL(.MixName) & vbNewLine
            sSQL &= " DECLARE @IssueNo INT = " & .IssueNo & vbNewLine
        End With
        Return sSQL
    End Function

    ''' <summary>
    ''' Adds the picked and used quantities to the batch card's row for the same part (same product,
    ''' serial batch, grade, dates, mix and issue), or inserts a row when there is none.
    ''' </summary>
    Public Shared Function GetSQL_SaveBatchCardPartsUsed(ByVal typPart As cls_VALLATRO_BatchCardPartsUsed, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPart
                sSQL = GetSQL_Declare(typPart, typConnection)
                sSQL &= " IF EXISTS (SELECT [ID] FROM [VALLATRO_BatchCardPartsUsed] " & WHERE_SAME_PART & ") " & vbNewLine
                ' Quantities are added, not replaced, while UOMID takes the latest value. For
                ' example, a row with PickedQty 10 and UsedQty 3, saved with PickedQty 4 and
                ' UsedQty -1, becomes 14 and 2.
                sSQL &= "    UPDATE [VALLATRO_BatchCardPartsUsed] SET [PickedQty] = [PickedQty] + " & .PickedQty.ToString(Globalization.CultureInfo.InvariantCulture) & ", [UsedQty] = [UsedQty] + " & .UsedQty.ToString(Globalization.CultureInfo.InvariantCulture) & ", [UOMID] = " & .UOMID & WHERE_SAME_PART & vbNewLine
                sSQL &= " ELSE " & vbNewLine
                sSQL &= "    INSERT INTO [VALLATRO_BatchCardPartsUsed] ([BatchCardID], [ProductID], [GradeID], [UOMID], [UseByDate], [MfgDate], [UsedQty], [PickedQty], [SerialBatch], [IssueNo], [MixName]) "
                ' InvariantCulture writes the decimal separator as a dot whatever the machine's
                ' locale, so 2,5 on a comma locale is written as 2.5.
                sSQL &= "    VALUES (@BatchCardID, @ProductID, @GradeID, " & .UOMID & ", @UseByDate, @MfgDate, " & .UsedQty.ToString(Globalization.CultureInfo.InvariantCulture) & ", " & .PickedQty.ToString(Globalization.CultureInfo.InvariantCulture) & ", @SerialBatch, @IssueNo, @MixName) " & vbNewLine
            End With
        Catch ex As Exception
            ' On error the caller gets an empty script rather than a partial one.
            sSQL = ""
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Sets typPart.ID to the ID of its row (after GetSQL_SaveBatchCardPartsUsed). False when the row
    ''' cannot be read.
    ''' </summary>
    Public Shared Function PopulateBatchCardPartID(ByVal typPart As cls_VALLATRO_BatchCardPartsUsed, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Dates with a year of 1900 or earlier are sent as DBNull, so an unset Date (year 1)
            ' matches rows stored with a NULL date through the ISNULL comparison.
            Dim htParameters As New Hashtable From {{"@BatchCardID", typPart.BatchCardID}, {"@ProductID", typPart.ProductID}, {"@SerialBatch", typPart.SerialBatch}, {"@GradeID", typPart.GradeID},
                                                    {"@UseByDate", If(typPart.UseByDate.Year > 1900, CObj(typPart.UseByDate), DBNull.Value)}, {"@MfgDate", If(typPart.MfgDate.Year > 1900, CObj(typPart.MfgDate), DBNull.Value)},
                                                    {"@MixName", typPart.MixName}, {"@IssueNo", typPart.IssueNo}}
            Dim dtsPart As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [ID] FROM [VALLATRO_BatchCardPartsUsed] " & WHERE_SAME_PART, "Table", htParameters)
            ' Only a result with rows counts as success, and the first row's ID is used. Both no
            ' rows and a read error fall through to the error report and return False.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsPart) = TrueFalseErrorType.False Then
                typPart.ID = CLng(dtsPart.Tables(0).Rows(0)("ID"))
                Return True
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Removes the batch card's rows that hold neither a picked nor a used quantity.
    ''' </summary>
    Public Shared Function GetSQL_DeleteBlankLines(ByVal lBatchCardID As Long, ByVal typConnection As IConnectionVars) As String
        ' This removes rows whose picked and used totals have netted out to zero, for example
        ' picked 5 and later adjusted by -5.
        Return " DELETE FROM [VALLATRO_BatchCardPartsUsed] WHERE [BatchCardID] = " & lBatchCardID & " AND [PickedQty] = 0 AND [UsedQty] = 0 " & vbNewLine
    End Function

End Class
