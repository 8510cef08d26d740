''' <summary>
''' Maps rows of the StockRegradeLine table to line entity objects and builds the SQL text that
''' reads and writes them. Read path: GetSQL_StockRegradeLine builds the select text, the
''' connector's GetDataSet runs it, and Populate_StockRegradeLine turns each row into an entity. The
''' two GetStockRegradeLines overloads drive that path. Going the other way, the Insert, Update and
''' Delete builders turn one entity into a statement string but do not run it. Every method is
''' shared and keeps no state, and each reports failures through typConnection's error handler
''' instead of throwing, so a caller always gets back an entity, a string or a list.
''' </summary>
Public Class clsStockRegradeLine
    ''' <summary>
    ''' Reads row iRow of the view into a new entity. When iLineNumber is zero, the row's own ID,
    ''' RegradeID and LineNumber are kept. Any other value resets ID and RegradeID to zero and uses
    ''' iLineNumber as the line number, which gives a copy of the row's stock data that carries no
    ''' stored identity. If an error is reported, the returned entity may be blank or only partly
    ''' filled.
    ''' </summary>
    Public Shared Function Populate_StockRegradeLine(ByVal dtvView As DataView, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal iRow As Integer = 0, Optional ByVal iLineNumber As Integer = 0) As LANTAVIA.Entities.cls_StockRegradeLine

        ' **********************************************************************************************************
        ' ** Description :  This Function will load data from a _StockRegradeLine view into a _StockRegradeLine    **
        ' **                table class object.                                                                    **
        ' **                                                                                                       **
        ' ** Parameters  : dtvView          - The active views data                                                **
        ' **               iRow             - The current row in the view                                          **
        ' **                                                                                                       **
        ' ** Returns     : typStockRegradeLine   - The newly loaded StockRegradeLine class object                 **
        ' **************************************************************************
        Dim typStockRegradeLine As New LANTAVIA.Entities.cls_StockRegradeLine
        Dim drvData As DataRowView

        Try

            ' A missing view or table is reported using the connector's last error, and a blank
            ' entity is returned without any row being read.
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Return typStockRegradeLine
            End If

            ' iRow must be between 0 and dtvView.Count - 1. An index outside that range raises an
            ' exception, which the Catch below reports.
            drvData = dtvView.Item(iRow)

            ' For example, iLineNumber = 3 gives ID 0, RegradeID 0 and LineNumber 3, whatever the
            ' row held. The Insert builder writes RegradeID as it stands, so the caller sets it
            ' before building an Insert from such a copy.
            If iLineNumber = 0 Then
                typStockRegradeLine.ID = CLng(drvData("ID"))
                typStockRegradeLine.RegradeID = CLng(drvData("RegradeID"))
                typStockRegradeLine.LineNumber = CInt(drvData("LineNumber"))
            Else
                typStockRegradeLine.ID = 0
                typStockRegradeLine.RegradeID = 0
                typStockRegradeLine.LineNumber = iLineNumber
            End If


            ' These numeric columns go straight through CLng or CDbl. A DBNull in any of them
            ' throws, so control jumps to the Catch and the fields after it stay unset.
            typStockRegradeLine.ProductID = CLng(drvData("ProductID"))
            typStockRegradeLine.PrincipalID = CLng(drvData("PrincipalID"))
            ' ToString turns a DBNull into an empty string, so a null serial or note does not
            ' throw.
            typStockRegradeLine.Serial_Batch = drvData("Serial_Batch").ToString
            ' Null dates are skipped, so MfgDate and UseByDate keep the entity's default value.
            If Not IsDBNull(drvData("MfgDate")) Then typStockRegradeLine.MfgDate = CDate(drvData("MfgDate"))
            If Not IsDBNull(drvData("UseByDate")) Then typStockRegradeLine.UseByDate = CDate(drvData("UseByDate"))
            typStockRegradeLine.OldGradeID = CLng(drvData("OldGradeID"))
            typStockRegradeLine.NewGradeID = CLng(drvData("NewGradeID"))
            typStockRegradeLine.SOHQty = CDbl(drvData("SOHQty"))
            typStockRegradeLine.SOHRegradeQty = CDbl(drvData("SOHRegradeQty"))
            typStockRegradeLine.BinLocationID = CLng(drvData("BinLocationID"))
            typStockRegradeLine.Notes = drvData("Notes").ToString
            typStockRegradeLine.PackageID = CLng(drvData("PackageID"))
            typStockRegradeLine.StockNotesID = CLng(drvData("StockNotesID"))

            ' _WMS_WBatchBinID always takes the row's ID column, even when ID above was reset to
            ' zero, so a copy still carries its source row's ID here.
            typStockRegradeLine._WMS_WBatchBinID = CLng(drvData("ID"))

            ' WMS_SOHQty is read only when the view's table has that column and the value is not
            ' null. GetSQL_StockRegradeLine does not select it, so views built from that query
            ' leave _WMS_SOHQty at its default.
            If dtvView.Table.Columns.Contains("WMS_SOHQty") AndAlso Not IsDBNull(drvData("WMS_SOHQty")) Then
                typStockRegradeLine._WMS_SOHQty = CDec(drvData("WMS_SOHQty"))
            End If

            drvData = Nothing

        Catch Ex As Exception
            ' Any conversion or indexing failure is reported here. Fields filled before the
            ' failure stay on the returned entity.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try


        Return typStockRegradeLine
    End Function

    ''' <summary>
    ''' Builds an INSERT for fifteen columns. ID is not in the column list, so the entity's ID plays
    ''' no part in the statement.
    ''' </summary>
    Public Shared Function GetSQL_Insert_StockRegradeLine(ByVal typStockRegradeLine As LANTAVIA.Entities.cls_StockRegradeLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        ' **********************************************************************************************************
        ' ** Description :  This Function will generate an Insert SQL string for the _StockRegradeLine table.       **
        ' **                                                                                                       **
        ' ** Parameters  : typStockRegradeLine - The StockRegradeLine class object to build the Insert string from  **
        ' **                                                                                                       **
        ' ** Returns     : sSQL         - The resulting SQL string.                                                **
        ' **************************************************************************


        Try

            With typStockRegradeLine

                sSQL = " INSERT INTO [StockRegradeLine] "
                sSQL += " ( "
                sSQL += "  [RegradeID] "
                sSQL += ", [LineNumber] "
                sSQL += ", [PrincipalID] "
                sSQL += ", [ProductID] "
                sSQL += ", [Serial_Batch] "
                sSQL += ", [MfgDate] "
                sSQL += ", [UseByDate] "
                sSQL += ", [OldGradeID] "
                sSQL += ", [NewGradeID] "
                sSQL += ", [SOHQty] "
                sSQL += ", [SOHRegradeQty] "
                sSQL += ", [BinLocationID] "
                sSQL += ", [Notes] "
                sSQL += ", [PackageID] "
                sSQL += ", [StockNotesID] "
                sSQL += " ) "

                ' The VALUES list must follow the column list above position for position. A new
                ' column needs its name and its value added at the same place in both lists.
                sSQL += " VALUES "

                sSQL += " ( "
                ' Numeric IDs are concatenated as plain numbers. Text and dates go through the
                ' connector's Str2SQL and Date2SQL instead of being concatenated directly.
                sSQL += "  " & .RegradeID
                sSQL += ", " & .LineNumber
                sSQL += ", " & .PrincipalID
                sSQL += ", " & .ProductID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL += ", " & .OldGradeID
                sSQL += ", " & .NewGradeID
                ' InvariantCulture always writes a period as the decimal separator. For example,
                ' 12.5 stays 12.5 on a machine whose culture would write 12,5, which would
                ' otherwise read as two separate values in the list.
                sSQL += ", " & .SOHQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & .SOHRegradeQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & .BinLocationID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", " & .PackageID
                sSQL += ", " & .StockNotesID
                sSQL += " ) "

            End With

        Catch Ex As Exception
            ' On failure the returned text becomes a LogCriticalError call carrying the method
            ' name instead of an INSERT. A caller that runs whatever string comes back therefore
            ' runs that call, not a partly built statement.
            sSQL = "EXEC LogCriticalError " & "'" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites all fifteen data columns of the row whose ID matches the
    ''' entity's ID. The entity must carry its stored ID, because a line loaded with a nonzero
    ''' iLineNumber has ID 0 and this statement would target ID 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_StockRegradeLine(ByVal typStockRegradeLine As LANTAVIA.Entities.cls_StockRegradeLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        ' **********************************************************************************************************
        ' ** Description :  This Function will generate an Update SQL string for the _StockRegradeLine table.      **
        ' **                                                                                                       **
        ' ** Parameters  : typStockRegradeLine - The StockRegradeLine class object to build the Update string from **
        ' **                                                                                                       **
        ' ** Returns     : sSQL         - The resulting SQL string.                                                **
        ' **************************************************************************


        Try

            With typStockRegradeLine

                sSQL = " UPDATE [StockRegradeLine] "
                sSQL += " SET "

                sSQL += "  [RegradeID] = " & .RegradeID
                sSQL += ", [LineNumber] = " & .LineNumber
                sSQL += ", [PrincipalID] = " & .PrincipalID
                sSQL += ", [ProductID] = " & .ProductID
                sSQL += ", [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                sSQL += ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sSQL += ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL += ", [OldGradeID] = " & .OldGradeID
                sSQL += ", [NewGradeID] = " & .NewGradeID
                ' The quantities use the same invariant formatting as in the Insert, so the comma
                ' between assignments is never confused with a decimal separator.
                sSQL += ", [SOHQty] = " & .SOHQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [SOHRegradeQty] = " & .SOHRegradeQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [BinLocationID] = " & .BinLocationID
                sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", [PackageID] = " & .PackageID
                sSQL += ", [StockNotesID] = " & .StockNotesID

                ' For ID 42 the pieces join to " WHERE  [ID]  = 42". The extra spaces are harmless
                ' in SQL.
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' Here &= concatenates just as += does above. The Long ID is written as a bare
                ' number with no quoting.
                sSQL &= .ID

            End With


        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError " & "'" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try


        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes by ID alone and ignores every other field. For example, ID 42 gives " DELETE
    ''' [StockRegradeLine]  WHERE  [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_StockRegradeLine(ByVal typStockRegradeLine As LANTAVIA.Entities.cls_StockRegradeLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        ' **********************************************************************************************************
        ' ** Description :  This Function will generate a Delete SQL string for the _StockRegradeLine table.       **
        ' **                                                                                                       **
        ' ** Parameters  : typStockRegradeLine - The StockRegradeLine class object to build the Delete string from  **
        ' **                                                                                                       **
        ' ** Returns     : sSQL         - The resulting SQL string.                                                **
        ' **************************************************************************


        Try

            sSQL = " DELETE [StockRegradeLine] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typStockRegradeLine.ID


        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError " & "'" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try


        Return sSQL
    End Function

    ''' <summary>
    ''' Returns a select of the sixteen columns that Populate_StockRegradeLine reads, with
    ''' sCondition appended unchanged after FROM. The condition must supply its own keyword, such as
    ''' WHERE or ORDER BY. An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_StockRegradeLine(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        ' **********************************************************************************************************
        ' ** Description :  This Function will generate a Select SQL string to select StockRegradeLines              **
        ' **                The Condition/Criteria to select by can be passed in, if any.                          **
        ' **                                                                                                       **
        ' ** Parameters  : sCondition    - The optional Condition/Criteria to Select by                            **
        ' **                                                                                                       **
        ' ** Returns     : StockRegradeLine SQL         - The resulting SQL string.                             **
        ' **************************************************************************

        Try

            ' This list must include every column that Populate_StockRegradeLine reads without a
            ' Contains check, or every row load throws. WMS_SOHQty is not selected, so it never
            ' reaches the entity by this path.
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [RegradeID] "
            sSQL += ", [LineNumber] "
            sSQL += ", [PrincipalID] "
            sSQL += ", [ProductID] "
            sSQL += ", [Serial_Batch] "
            sSQL += ", [MfgDate] "
            sSQL += ", [UseByDate] "
            sSQL += ", [OldGradeID] "
            sSQL += ", [NewGradeID] "
            sSQL += ", [SOHQty] "
            sSQL += ", [SOHRegradeQty] "
            sSQL += ", [BinLocationID] "
            sSQL += ", [Notes] "
            sSQL += ", [PackageID] "
            sSQL += ", [StockNotesID] "
            sSQL += " FROM [StockRegradeLine] "
            sSQL += sCondition

        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError " & "'" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try


        Return sSQL
    End Function

    ''' <summary>
    ''' Loads every line of one regrade. For example, lRegradeID 7 appends "WHERE RegradeID = 7"
    ''' after FROM. The list comes back empty when there are no rows or when an error occurs.
    ''' </summary>
    Public Shared Function GetStockRegradeLines(ByVal lRegradeID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_StockRegradeLine)
        Dim colStockRegradeLines As New List(Of LANTAVIA.Entities.cls_StockRegradeLine)
        ' **********************************************************************************************************
        ' ** Date : 04 October 2010                                                                                **
        ' ** Description :  This Function will build a Collection of StockRegradeLine objects.                     **
        ' **                                                                                                       **
        ' ** Parameters  : lRegradeID                   - The ID of the Regrade to load the lines of               **
        ' **                                                                                                       **
        ' ** Returns     : colStockRegradeLines           - The Collection of StockRegradeLine class objects           **
        ' **************************************************************************
        Dim dtsList As DataSet
        Dim dtvView As DataView
        Dim sSQL As String

        Try

            sSQL = GetSQL_StockRegradeLine(typConnection, "WHERE RegradeID = " & lRegradeID)

            dtsList = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty gives one of three answers. True means no rows, and the empty list is
            ' returned. False means there are rows to load. Error reports the connector's last
            ' error and also returns the empty list.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsList)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    'empty dataset
                Case LANTAVIA.Enums.TrueFalseErrorType.False

                    dtvView = New DataView(dtsList.Tables(0))

                    ' Each row index goes to Populate_StockRegradeLine with iLineNumber left at 0,
                    ' so the stored ID, RegradeID and LineNumber are kept. A row that fails to
                    ' load is still added, in whatever state Populate_StockRegradeLine returned
                    ' it.
                    For iCount As Integer = 0 To dtvView.Count - 1
                        colStockRegradeLines.Add(Populate_StockRegradeLine(dtvView, typConnection, iCount))
                    Next
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                   typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch Ex As Exception
            ' Exceptions from building or running the query are reported here. The list is
            ' returned as built so far, which is empty if the failure came before the loop.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try


        Return colStockRegradeLines
    End Function


    ''' <summary>
    ''' Follows the same load path as the overload above, but the caller supplies the whole clause.
    ''' It is passed unchanged to GetSQL_StockRegradeLine, so it must include its own WHERE keyword.
    ''' An empty string loads every line in the table.
    ''' </summary>
    Public Shared Function GetStockRegradeLines(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_StockRegradeLine)
        Dim colStockRegradeLines As New List(Of LANTAVIA.Entities.cls_StockRegradeLine)
        ' **********************************************************************************************************
        ' ** Date : 04 October 2010                                                                                **
        ' ** Description :  This Function will build a Collection of StockRegradeLine objects.                     **
        ' **                                                                                                       **
        ' ** Parameters  : sSearchClause                - The Condition/Criteria to Select by                      **
        ' **                                                                                                       **
        ' ** Returns     : colStockRegradeLines           - The Collection of StockRegradeLine class objects           **
        ' **************************************************************************
        Dim dtsList As DataSet
        Dim dtvView As DataView
        Dim sSQL As String

        Try

            sSQL = GetSQL_StockRegradeLine(typConnection, sSearchClause)

            dtsList = typConnection.dbcConnector.GetDataSet(sSQL)

            ' The three-way result is handled as in the other overload: no rows and errors both
            ' leave the list empty, and only the False case loads rows.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsList)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    'empty dataset
                Case LANTAVIA.Enums.TrueFalseErrorType.False

                    dtvView = New DataView(dtsList.Tables(0))

                    ' The view is created without a sort, so lines are added in the order the
                    ' query returned them. Add an ORDER BY to the clause if a fixed order is
                    ' needed.
                    For iCount As Integer = 0 To dtvView.Count - 1
                        colStockRegradeLines.Add(Populate_StockRegradeLine(dtvView, typConnection, iCount))
                    Next
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                   typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch Ex As Exception
            ' Failures before or during the query are reported here. Whatever was added to the
            ' list before the exception is still returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try


        Return colStockRegradeLines
    End Function

End Class
