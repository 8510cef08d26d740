''' <summary>
''' The [PricingQuantityBreak] table: the quantity bands (QtyFrom up to, not including, QtyTo) of a
''' pricing effective date, each with its fixed value and value per unit.
''' </summary>
Public Class clsPricingQuantityBreak

    ''' <summary>
    ''' The columns Populate_PricingQuantityBreak reads; each must be present, as none is checked.
    ''' </summary>
    Private Const SQL_SELECT As String = " SELECT [ID], [PricingEffectiveDateID], [QtyFrom], [QtyTo], [FixedValue], [ValuePerUnit] FROM [PricingQuantityBreak] "

    ''' <summary>
    ''' Each numeric value goes through Val then CDec, so DBNull (empty text) or non-numeric text
    ''' gives 0.
    ''' </summary>
    Public Shared Function Populate_PricingQuantityBreak(ByVal drRow As DataRow) As cls_PricingQuantityBreak
        Dim typReturn As New cls_PricingQuantityBreak
        With drRow
            typReturn.ID = CLng(Val(.Item("ID").ToString))
            typReturn.PricingEffectiveDateID = CLng(Val(.Item("PricingEffectiveDateID").ToString))
            typReturn.QtyFrom = CDec(Val(.Item("QtyFrom").ToString))
            typReturn.QtyTo = CDec(Val(.Item("QtyTo").ToString))
            typReturn.FixedValue = CDec(Val(.Item("FixedValue").ToString))
            typReturn.ValuePerUnit = CDec(Val(.Item("ValuePerUnit").ToString))
        End With
        Return typReturn
    End Function

    ''' <summary>
    ''' The breaks that sWhere (" WHERE ...", its values in htParameters) selects, in QtyFrom order.
    ''' </summary>
    Public Shared Function GetPricingQuantityBreaks(ByVal sWhere As String, ByVal typConnection As IConnectionVars, Optional ByVal htParameters As Hashtable = Nothing) As cls_PricingQuantityBreak()
        Dim lstReturn As New List(Of cls_PricingQuantityBreak)
        Try
            ' sWhere sits between FROM and the ORDER BY added here, so it must not carry its own
            ' ORDER BY; htParameters supplies any @names it uses.
            Dim dtsBreaks As DataSet = typConnection.dbcConnector.GetDataSet(SQL_SELECT & sWhere & " ORDER BY [QtyFrom] ", "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBreaks)
                Case TrueFalseErrorType.None
                    For Each drRow As DataRow In dtsBreaks.Tables(0).Rows
                        lstReturn.Add(Populate_PricingQuantityBreak(drRow))
                    Next
                Case TrueFalseErrorType.ErrorEncountered
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Never Nothing: an empty array when no rows are read, on an error or on an exception.
        Return lstReturn.ToArray
    End Function

    ''' <summary>
    ''' The first break that sWhere selects; an entity with ID 0 when none does.
    ''' </summary>
    Public Shared Function GetPricingQuantityBreak(ByVal sWhere As String, ByVal typConnection As IConnectionVars) As cls_PricingQuantityBreak
        Dim typBreaks() As cls_PricingQuantityBreak = GetPricingQuantityBreaks(sWhere, typConnection)
        ' The lowest QtyFrom, given the ORDER BY.
        If typBreaks.Length > 0 Then Return typBreaks(0)
        Return New cls_PricingQuantityBreak
    End Function

    Public Shared Function GetPricingQuantityBreak_ByPricingEffectiveID(ByVal lPricingEffectiveDateID As Long, ByVal typConnection As IConnectionVars) As cls_PricingQuantityBreak()
        ' Parameterised, so the ID is bound rather than written into the SQL; 0 or an unknown ID
        ' yields an empty array.
        Return GetPricingQuantityBreaks(" WHERE [PricingEffectiveDateID] = @PricingEffectiveDateID", typConnection, New Hashtable From {{"@PricingEffectiveDateID", lPricingEffectiveDateID}})
    End Function

    ''' <summary>
    ''' The breaks keyed by QtyFrom, as cls_PricingEffectiveDate.QuantityBreak holds them.
    ''' </summary>
    Public Shared Function ConvertArrayToSortedList(ByVal typConnection As IConnectionVars, ByVal typBreaks() As cls_PricingQuantityBreak) As SortedList
        Dim slReturn As New SortedList
        Try
            ' Nothing gives an empty list, never Nothing.
            If typBreaks Is Nothing Then Return slReturn
            For Each typBreak As cls_PricingQuantityBreak In typBreaks
                ' Assigning by key rather than Add means two breaks with the same QtyFrom do not
                ' raise: the later replaces the earlier. Keys are Decimal, so the order is
                ' numeric, e.g. 0, 10, 100 rather than 0, 100, 10.
                slReturn(typBreak.QtyFrom) = typBreak
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return slReturn
    End Function

    ''' <summary>
    ''' The INSERT of one break; sPricingEffectiveDateID is the effective date's ID or the SQL
    ''' variable that holds it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PricingQuantityBreak(ByVal typBreak As cls_PricingQuantityBreak, ByVal sPricingEffectiveDateID As String, ByVal typConnection As IConnectionVars) As String
        ' Invariant culture keeps the decimal point, e.g. 2.5 not 2,5, whatever the user's
        ' culture.
        Dim ciInvariant As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        With typBreak
            ' The effective date reference is written unquoted, so the same text works for a
            ' numeric ID or an @variable declared earlier in the batch; vbNewLine separates it
            ' from the next statement.
            Return " INSERT INTO [PricingQuantityBreak] ([PricingEffectiveDateID], [QtyFrom], [QtyTo], [FixedValue], [ValuePerUnit]) VALUES (" &
                   sPricingEffectiveDateID & ", " & .QtyFrom.ToString(ciInvariant) & ", " & .QtyTo.ToString(ciInvariant) & ", " &
                   .FixedValue.ToString(ciInvariant) & ", " & .ValuePerUnit.ToString(ciInvariant) & ") " & vbNewLine
        End With
    End Function

End Class
