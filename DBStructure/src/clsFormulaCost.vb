''' <summary>
''' Shared helpers that build SQL text for VALLATRO_FormulaCost and move a formula's cost lines between
''' the table and cls_VALLATRO_FormulaCost entities.
''' </summary>
Public Class clsFormulaCost

#Region "Methods"

    ''' <summary>
    ''' Maps row iRow of a DataView into a new entity. Because the view's indexer is used, iRow
    ''' counts rows in the view's sort and filter order. An iRow equal to or beyond Count returns an
    ''' unfilled entity without any report. A Nothing view or table is reported with the connector's
    ''' exception and also returns an unfilled entity.
    ''' </summary>
    Public Shared Function Populate_VALLATRO_FormulaCost(ByVal dtvLines As DataView, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal iRow As Integer = 0) As LANTAVIA.Entities.cls_VALLATRO_FormulaCost

        Dim typVALLATRO_FormulaCost As New LANTAVIA.Entities.cls_VALLATRO_FormulaCost

        Try

            ' Tested first because Count and the indexer cannot be used on a Nothing view.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return typVALLATRO_FormulaCost
            End If

            ' A negative iRow passes this test, then throws in the indexer, and is reported by the
            ' Catch.
            If iRow < dtvLines.Count Then

                With dtvLines(iRow)

                    ' The view must carry the columns ID, FormulaID, CostID, CostValue and
                    ' ParentProductID, which GetSQL_VALLATRO_FormulaCost selects. Its extra
                    ' columns CostCode, CostDesc and IsFreight are not copied.
                    typVALLATRO_FormulaCost.ID = .Item("ID")
                    typVALLATRO_FormulaCost.FormulaID = .Item("FormulaID")
                    typVALLATRO_FormulaCost.CostID = .Item("CostID")
                    typVALLATRO_FormulaCost.CostValue = .Item("CostValue")
                    typVALLATRO_FormulaCost.ParentProductID = .Item("ParentProductID")

                End With

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Reached on every path except the early return above, which returns the same kind of
        ' unfilled entity.
        Return typVALLATRO_FormulaCost

    End Function

    ''' <summary>
    ''' Runs the UPDATE from GetSQL_Update_VALLATRO_FormulaCost, keyed on the entity's ID. Returns
    ''' ExecSQL's result, or False after an exception.
    ''' </summary>
    Public Shared Function UpdateVALLATRO_FormulaCost(ByVal typVALLATRO_FormulaCost As LANTAVIA.Entities.cls_VALLATRO_FormulaCost, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        UpdateVALLATRO_FormulaCost = False

        Try
            Dim strSQL As String

            strSQL = ""

            strSQL = GetSQL_Update_VALLATRO_FormulaCost(typVALLATRO_FormulaCost, typConnection)

            UpdateVALLATRO_FormulaCost = typConnection.dbcConnector.ExecSQL(strSQL)

            If Not UpdateVALLATRO_FormulaCost Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Runs the INSERT from GetSQL_Insert_VALLATRO_FormulaCost. The ID is not part of the
    ''' statement. Returns ExecSQL's result, or False after an exception.
    ''' </summary>
    Public Shared Function InsertVALLATRO_FormulaCost(ByVal typVALLATRO_FormulaCost As LANTAVIA.Entities.cls_VALLATRO_FormulaCost, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        InsertVALLATRO_FormulaCost = False

        Try

            Dim strSQL As String

            strSQL = ""

            strSQL = GetSQL_Insert_VALLATRO_FormulaCost(typVALLATRO_FormulaCost, typConnection)

            InsertVALLATRO_FormulaCost = typConnection.dbcConnector.ExecSQL(strSQL)

            If Not InsertVALLATRO_FormulaCost Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Builds an INSERT of the four non-key columns in the order FormulaID, CostID, CostValue,
    ''' ParentProductID. The values are written bare, so each must render as a number.
    ''' </summary>
    Public Shared Function GetSQL_Insert_VALLATRO_FormulaCost(ByVal typVALLATRO_FormulaCost As LANTAVIA.Entities.cls_VALLATRO_FormulaCost, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetSQL_Insert_VALLATRO_FormulaCost = ""

        Try

            With typVALLATRO_FormulaCost
                GetSQL_Insert_VALLATRO_FormulaCost = " INSERT INTO [VALLATRO_FormulaCost] "
                GetSQL_Insert_VALLATRO_FormulaCost = GetSQL_Insert_VALLATRO_FormulaCost & " ( "
                GetSQL_Insert_VALLATRO_FormulaCost = GetSQL_Insert_VALLATRO_FormulaCost & "  [FormulaID] " '+ 1 - 1
                GetSQL_Insert_VALLATRO_FormulaCost = GetSQL_Insert_VALLATRO_FormulaCost & ", [CostID] " '+ 1 - 2
                GetSQL_Insert_VALLATRO_FormulaCost = GetSQL_Insert_VALLATRO_FormulaCost & ", [CostValue] " '+ 1 - 4
                GetSQL_Insert_VALLATRO_FormulaCost = GetSQL_Insert_VALLATRO_FormulaCost & ", [ParentProductID] " '+ 1 - 4
                GetSQL_Insert_VALLATRO_FormulaCost = GetSQL_Insert_VALLATRO_FormulaCost & " ) "
                GetSQL_Insert_VALLATRO_FormulaCost = GetSQL_Insert_VALLATRO_FormulaCost & " VALUES "
                GetSQL_Insert_VALLATRO_FormulaCost = GetSQL_Insert_VALLATRO_FormulaCost & " ( "
                GetSQL_Insert_VALLATRO_FormulaCost = GetSQL_Insert_VALLATRO_FormulaCost & "  " & .FormulaID & "" '+ 1 - 1
                GetSQL_Insert_VALLATRO_FormulaCost = GetSQL_Insert_VALLATRO_FormulaCost & ", " & .CostID & "" '+ 1 - 2
                ' InvariantCulture always writes "." as the decimal separator. For example,
                ' FormulaID 12, CostID 3, CostValue 2.5 and ParentProductID 40 give "VALUES ( 12,
                ' 3, 2.5, 40 )" even under a culture that writes 2,5, which would otherwise
                ' produce five values for four columns.
                GetSQL_Insert_VALLATRO_FormulaCost = GetSQL_Insert_VALLATRO_FormulaCost & ", " & Convert.ToString(.CostValue, System.Globalization.CultureInfo.InvariantCulture) & "" '+ 1 - 3
                GetSQL_Insert_VALLATRO_FormulaCost = GetSQL_Insert_VALLATRO_FormulaCost & ", " & .ParentProductID & "" '+ 1 - 3
                GetSQL_Insert_VALLATRO_FormulaCost = GetSQL_Insert_VALLATRO_FormulaCost & " ) "

            End With
        Catch ex As Exception
            GetSQL_Insert_VALLATRO_FormulaCost = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites all four non-key columns on the row whose ID equals the
    ''' entity's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_VALLATRO_FormulaCost(ByVal typVALLATRO_FormulaCost As LANTAVIA.Entities.cls_VALLATRO_FormulaCost, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetSQL_Update_VALLATRO_FormulaCost = ""

        Try

            With typVALLATRO_FormulaCost
                GetSQL_Update_VALLATRO_FormulaCost = " UPDATE [VALLATRO_FormulaCost] "
                GetSQL_Update_VALLATRO_FormulaCost = GetSQL_Update_VALLATRO_FormulaCost & " SET "
                GetSQL_Update_VALLATRO_FormulaCost = GetSQL_Update_VALLATRO_FormulaCost & "  [FormulaID] = " & .FormulaID & "" '+2
                GetSQL_Update_VALLATRO_FormulaCost = GetSQL_Update_VALLATRO_FormulaCost & ", [CostID] = " & .CostID & "" '+2
                ' The same invariant formatting as the insert, so a comma-decimal culture cannot
                ' split CostValue into two SQL tokens.
                GetSQL_Update_VALLATRO_FormulaCost = GetSQL_Update_VALLATRO_FormulaCost & ", [CostValue] = " & Convert.ToString(.CostValue, System.Globalization.CultureInfo.InvariantCulture) & "" '+2
                GetSQL_Update_VALLATRO_FormulaCost = GetSQL_Update_VALLATRO_FormulaCost & ", [ParentProductID] = " & .ParentProductID & "" '+2
                GetSQL_Update_VALLATRO_FormulaCost = GetSQL_Update_VALLATRO_FormulaCost & " WHERE "
                GetSQL_Update_VALLATRO_FormulaCost = GetSQL_Update_VALLATRO_FormulaCost & " [ID] "
                GetSQL_Update_VALLATRO_FormulaCost = GetSQL_Update_VALLATRO_FormulaCost & " = "
                GetSQL_Update_VALLATRO_FormulaCost = GetSQL_Update_VALLATRO_FormulaCost & .ID

            End With
        Catch ex As Exception
            GetSQL_Update_VALLATRO_FormulaCost = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Unlike the container builder, this one deletes by FormulaID, removing every cost line of one
    ''' formula. For example, 42 gives " DELETE [VALLATRO_FormulaCost]  WHERE [FormulaID] = 42".
    ''' SaveFormulaCosts relies on this to clear a formula's lines before inserting them again.
    ''' </summary>
    Public Shared Function GetSQL_Delete_VALLATRO_FormulaCost(ByVal lFormulaID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetSQL_Delete_VALLATRO_FormulaCost = ""

        Try

            GetSQL_Delete_VALLATRO_FormulaCost = " DELETE [VALLATRO_FormulaCost] "
            GetSQL_Delete_VALLATRO_FormulaCost = GetSQL_Delete_VALLATRO_FormulaCost & " WHERE [FormulaID] = " & lFormulaID

        Catch ex As Exception
            GetSQL_Delete_VALLATRO_FormulaCost = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the read query: the five cost-line columns, Code and Description built by
    ''' clsCommonFunctions.GetSQL_MLField from P_Cost and P_Cost_ML under the aliases CostCode and
    ''' CostDesc, and P_Cost.FlagField1 as IsFreight. The Param_ML join that follows puts the
    ''' language test in its ON clause, so a cost with no text in the current language still
    ''' returns, with NULL language columns. CurrentLanguageID is read at the moment the SQL is
    ''' built.
    ''' </summary>
    Public Shared Function GetSQL_VALLATRO_FormulaCost(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_VALLATRO_FormulaCost = ""

        Try

            GetSQL_VALLATRO_FormulaCost = " SELECT "
            GetSQL_VALLATRO_FormulaCost = GetSQL_VALLATRO_FormulaCost & "  [VALLATRO_FormulaCost].[ID] " '+ 0
            GetSQL_VALLATRO_FormulaCost = GetSQL_VALLATRO_FormulaCost & ", [VALLATRO_FormulaCost].[FormulaID] " '+ 0
            GetSQL_VALLATRO_FormulaCost = GetSQL_VALLATRO_FormulaCost & ", [VALLATRO_FormulaCost].[CostID] " '+ 0
            GetSQL_VALLATRO_FormulaCost = GetSQL_VALLATRO_FormulaCost & ", [VALLATRO_FormulaCost].[CostValue] " '+ 0
            GetSQL_VALLATRO_FormulaCost = GetSQL_VALLATRO_FormulaCost & ", [VALLATRO_FormulaCost].[ParentProductID] " '+ 0
            GetSQL_VALLATRO_FormulaCost = GetSQL_VALLATRO_FormulaCost & ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "P_Cost", "P_Cost_ML", "CostCode")
            GetSQL_VALLATRO_FormulaCost = GetSQL_VALLATRO_FormulaCost & ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "P_Cost", "P_Cost_ML", "CostDesc")
            GetSQL_VALLATRO_FormulaCost = GetSQL_VALLATRO_FormulaCost & ", P_Cost.FlagField1 AS IsFreight "
            GetSQL_VALLATRO_FormulaCost = GetSQL_VALLATRO_FormulaCost & " FROM [VALLATRO_FormulaCost] "
            ' A LEFT JOIN keeps cost lines whose CostID matches no Param row. Their cost columns
            ' come back NULL.
            GetSQL_VALLATRO_FormulaCost = GetSQL_VALLATRO_FormulaCost & " LEFT JOIN Param AS P_Cost ON P_Cost.ID = VALLATRO_FormulaCost.CostID "

            'Handle language
            GetSQL_VALLATRO_FormulaCost = GetSQL_VALLATRO_FormulaCost & " LEFT JOIN Param_ML AS P_Cost_ML ON P_Cost_ML.ParamID = P_Cost.ID AND P_Cost_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID


            ' Appended after both joins, so the condition can refer to P_Cost and P_Cost_ML as
            ' well as to VALLATRO_FormulaCost.
            GetSQL_VALLATRO_FormulaCost = GetSQL_VALLATRO_FormulaCost & sCondition

        Catch ex As Exception
            GetSQL_VALLATRO_FormulaCost = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same flow as GetVALLATRO_FormulaContainer, but it goes through GetDataView, and only the
    ''' view's first row is mapped.
    ''' </summary>
    Public Shared Function GetVALLATRO_FormulaCost(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_VALLATRO_FormulaCost

        GetVALLATRO_FormulaCost = New LANTAVIA.Entities.cls_VALLATRO_FormulaCost

        Try

            Dim sSQL As String

            sSQL = ""

            sSQL = GetSQL_VALLATRO_FormulaCost(typConnection, sSearchClause)

            Return Populate_VALLATRO_FormulaCost(typConnection.dbcConnector.GetDataView(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Returns one formula's cost lines as a DataView. It returns Nothing when GetDataView returns
    ''' Nothing or an exception is caught, so callers must test both the view and its Table, as
    ''' PopulateFormulaCosts does.
    ''' </summary>
    Public Shared Function GetFormulaCosts(ByVal lFormulaID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView
        Dim sSQL As String

        GetFormulaCosts = Nothing

        Try

            sSQL = ""

            ' For example, 42 gives " WHERE FormulaID = 42", appended after the joins.
            sSQL = GetSQL_VALLATRO_FormulaCost(typConnection, " WHERE FormulaID = " & lFormulaID)

            GetFormulaCosts = typConnection.dbcConnector.GetDataView(sSQL)

            If GetFormulaCosts Is Nothing OrElse GetFormulaCosts.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' After reporting, the connector's stored error is cleared.
                typConnection.dbcConnector.ClearErrorException()
            Else
                ' SetDefault is given the DataSet that owns the view's table, not the view itself.
                gcmlFunction.SetDefault(GetFormulaCosts.Table.DataSet, "")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function
    ''' <summary>
    ''' Loads a formula's cost lines and appends one entity per view row to typFormula.FormulaCosts.
    ''' The list is not cleared first, so entries already present stay, and a second call appends
    ''' the same lines again.
    ''' </summary>
    Public Shared Sub PopulateFormulaCosts(ByVal typFormula As LANTAVIA.Entities.cls_VALLATRO_Formula, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try
            Dim dtvCosts As DataView


            dtvCosts = GetFormulaCosts(typFormula.ID, typConnection)

            If dtvCosts IsNot Nothing AndAlso dtvCosts.Table IsNot Nothing Then

                ' Rows are read in view order. A view with Count 0 adds nothing.
                For iRow As Integer = 0 To dtvCosts.Count - 1
                    typFormula.FormulaCosts.Add(Populate_VALLATRO_FormulaCost(dtvCosts, typConnection, iRow))
                Next

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub
    ''' <summary>
    ''' Saves by replacement: first delete every stored line for typFormula.ID, then insert each
    ''' entry of FormulaCosts. Each statement is its own ExecTransaction call, and the loop stops at
    ''' the first False, which is then returned. An exception before the first ExecTransaction
    ''' leaves the Boolean default, False.
    ''' </summary>
    Public Shared Function SaveFormulaCosts(ByVal typFormula As LANTAVIA.Entities.cls_VALLATRO_Formula, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Try
            Dim sSQL As String

            sSQL = ""
            sSQL = GetSQL_Delete_VALLATRO_FormulaCost(typFormula.ID, typConnection)

            ' With an empty FormulaCosts list, only this delete runs, so saving a formula without
            ' costs removes all of its stored lines.
            SaveFormulaCosts = typConnection.dbcConnector.ExecTransaction(sSQL)

            If SaveFormulaCosts Then

                For iRow As Integer = 0 To typFormula.FormulaCosts.Count - 1
                    ' FormulaID is overwritten so that every entry is stored under this formula,
                    ' whatever ID it held before.
                    typFormula.FormulaCosts(iRow).FormulaID = typFormula.ID

                    sSQL = GetSQL_Insert_VALLATRO_FormulaCost(typFormula.FormulaCosts(iRow), typConnection)

                    SaveFormulaCosts = typConnection.dbcConnector.ExecTransaction(sSQL)

                    ' Later entries are not attempted once an insert fails.
                    If Not SaveFormulaCosts Then
                        Exit For
                    End If
                Next

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

#End Region

End Class
