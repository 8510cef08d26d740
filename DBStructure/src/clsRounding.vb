''' <summary>
''' The [Rounding] table: for each last digit of a price, the direction (a ROUNDING_DIRECTION
''' parameter) and the ending it is rounded to. frmRounding edits it, frmProductPriceLevels reads
''' it.
''' </summary>
Public Class clsRounding

    ''' <summary>
    ''' frmRounding offers up to 10 ^ ROUND_DIGITS rows; the view holds one row for each digit up
    ''' to this count so that every offered row exists.
    ''' </summary>
    Private Const MAX_DIGITS As Integer = 100

    Private _typConnection As IConnectionVars

    Public Sub New(ByVal typConnection As IConnectionVars)
        _typConnection = typConnection
    End Sub

    ''' <summary>
    ''' One row per digit (Digit, DirectionCode, NearestValue, DirectionID, ID) in table "Table",
    ''' digits without a stored row given empty values.
    ''' </summary>
    Public Function GetRoundingDataView() As DataView
        GetRoundingDataView = Nothing
        Try
            Dim sSQL As String = "SELECT [Rounding].[Digit], [Param].[Code] AS [DirectionCode], [Rounding].[NearestValue], [Rounding].[DirectionID], [Rounding].[ID] " &
                                 "FROM [Rounding] LEFT JOIN [Param] ON [Param].[ID] = [Rounding].[DirectionID] ORDER BY [Rounding].[Digit]"
            Dim dtsRounding As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
            Dim dtbTable As DataTable
            If dtsRounding IsNot Nothing AndAlso dtsRounding.Tables.Count > 0 Then
                dtbTable = dtsRounding.Tables(0)
            Else
                dtbTable = New DataTable
                dtbTable.Columns.Add("Digit", GetType(Integer))
                dtbTable.Columns.Add("DirectionCode", GetType(String))
                dtbTable.Columns.Add("NearestValue", GetType(Long))
                dtbTable.Columns.Add("DirectionID", GetType(Long))
                dtbTable.Columns.Add("ID", GetType(Long))
            End If
            dtbTable.TableName = "Table"
            Dim lstDigits As New List(Of Integer)
            For Each dr As DataRow In dtbTable.Rows
                lstDigits.Add(CInt(Val(dr("Digit").ToString)))
            Next
            For iDigit As Integer = 0 To MAX_DIGITS - 1
                If Not lstDigits.Contains(iDigit) Then
                    Dim drNew As DataRow = dtbTable.NewRow
                    drNew("Digit") = iDigit
                    drNew("DirectionCode") = ""
                    drNew("NearestValue") = 0
                    drNew("DirectionID") = 0
                    drNew("ID") = 0
                    dtbTable.Rows.Add(drNew)
                End If
            Next
            GetRoundingDataView = New DataView(dtbTable, "", "Digit", DataViewRowState.CurrentRows)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The stored rows in digit order, so that a digit indexes its own rule.
    ''' </summary>
    Public Function GetRounding() As cls_Rounding()
        Dim lstRounding As New List(Of cls_Rounding)
        Try
            Dim dtsRounding As DataSet = _typConnection.dbcConnector.GetDataSet("SELECT [ID], [Digit], [DirectionID], [NearestValue] FROM [Rounding] ORDER BY [Digit]")
            If dtsRounding IsNot Nothing AndAlso dtsRounding.Tables.Count > 0 Then
                For Each dr As DataRow In dtsRounding.Tables(0).Rows
                    lstRounding.Add(New cls_Rounding With {.ID = CLng(Val(dr("ID").ToString)),
                                                           .Digit = CInt(Val(dr("Digit").ToString)),
                                                           .DirectionID = CLng(Val(dr("DirectionID").ToString)),
                                                           .NearestValue = CLng(Val(dr("NearestValue").ToString))})
                Next
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstRounding.ToArray
    End Function

    ''' <summary>
    ''' Updates each digit's stored row and inserts a row for a digit that has none, so that a
    ''' second save keeps one row a digit. True when every row was saved.
    ''' </summary>
    Public Function SaveRounding(ByVal typRounding() As cls_Rounding) As Boolean
        SaveRounding = False
        Try
            Dim bOK As Boolean = True
            For Each typRow As cls_Rounding In typRounding
                Dim htParameters As New Hashtable
                htParameters.Add("Digit", typRow.Digit)
                htParameters.Add("DirectionID", typRow.DirectionID)
                htParameters.Add("NearestValue", typRow.NearestValue)
                bOK = bOK And _typConnection.dbcConnector.ExecSQL("UPDATE [Rounding] SET [DirectionID] = @DirectionID, [NearestValue] = @NearestValue WHERE [Digit] = @Digit", htParameters)
                bOK = bOK And _typConnection.dbcConnector.ExecSQL("INSERT INTO [Rounding] ([Digit], [DirectionID], [NearestValue]) SELECT @Digit, @DirectionID, @NearestValue WHERE NOT EXISTS (SELECT 1 FROM [Rounding] WHERE [Digit] = @Digit)", htParameters)
            Next
            SaveRounding = bOK
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
