' Reads, writes and deletes the extra-charge lines of a purchase order by building SQL text and
' running it through the connection's dbcConnector, reporting failures through
' chlHandler.Err_Handler rather than throwing. The GetSQL_ builders only produce statements;
' Insert, Update and Save execute them, and Save replaces a whole order's lines by deleting them
' all before inserting the current array. Reading runs the other way: GetPurchaseOrderExtraCharges
' selects the lines with their charge and tax names, and PopulateExtraChargesLines turns each row
' into a cls_PurchaseOrderExtraCharges through Populate_PurchaseOrderExtraCharges and stores them
' on the order.
Imports System.Reflection
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsPurchaseOrderExtraCharges

    ''' <summary>
    ''' Maps row iRow of the view onto a new entity, reading the column names produced by
    ''' GetSQL_PurchaseOrderExtraCharges. A new entity is always returned, even when the view is
    ''' missing, the index is out of range or a column read throws, so callers get a possibly empty
    ''' object rather than Nothing.
    ''' </summary>
    Public Shared Function Populate_PurchaseOrderExtraCharges(ByVal dtvLines As DataView, _
                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                 Optional ByVal iRow As Long = 0) _
                                 As LANTAVIA.Entities.cls_PurchaseOrderExtraCharges

        'Populate the variable
        Populate_PurchaseOrderExtraCharges = New cls_PurchaseOrderExtraCharges

        Try
            ' A missing view or table is reported with whatever exception the connector last
            ' recorded, and the empty entity is returned.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            End If

            ' An iRow at or past Count (e.g. iRow 3 on a 3-row view) skips filling and returns the
            ' empty entity without any error report.
            If dtvLines.Count > iRow Then
                With Populate_PurchaseOrderExtraCharges
                    Dim drvRow = dtvLines.Item(iRow)

                    .ID = drvRow("ID")
                    .PurchaseOrderID = drvRow("PurchaseOrderID")
                    .ChargeID = drvRow("ChargeID")
                    .ChargePriority = drvRow("ChargePriority")
                    .ChargeQuantity = CInt(drvRow("ChargeQuantity"))
                    .ChargeTaxID = drvRow("ChargeTaxID")
                    .TaxRate = drvRow("TaxRate")
                    .Tax = drvRow("Tax")
                    .ChargeTotal = drvRow("ChargeTotal")
                    ' Comment goes through ToString, so a DBNull value becomes an empty string
                    ' instead of being assigned directly.
                    .Comment = drvRow("Comment").ToString
                    .ManualOverride = drvRow("ManualOverride")
                    .LocalChargeTotal = drvRow("LocalChargeTotal")
                    .ChargeRate = drvRow("ChargeRate")
                    .ProductGroupID = drvRow("ProductGroupID")
                    .ChargeUOMID = drvRow("ChargeUOMID")

                    ' ChargeCode and ChargeDesc are not columns of the table; they come from the
                    ' charge parameter join in GetSQL_PurchaseOrderExtraCharges and go into the
                    ' underscore members, which the insert and update builders never read.
                    ._ChargeCode = drvRow("ChargeCode").ToString
                    ._ChargeDesc = drvRow("ChargeDesc").ToString
                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Updates one existing line, matched by its ID, and returns True only when ExecSQL reports
    ''' success; a failed execution is reported with the connector's last exception.
    ''' </summary>
    Public Shared Function UpdatePurchaseOrderExtraCharges(ByVal typPurchaseOrderExtraCharges As LANTAVIA.Entities.cls_PurchaseOrderExtraCharges, _
                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        UpdatePurchaseOrderExtraCharges = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_PurchaseOrderExtraCharges(typPurchaseOrderExtraCharges, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                UpdatePurchaseOrderExtraCharges = True
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one line using the PurchaseOrderID it already carries; unlike
    ''' SavePurchaseOrderExtraCharges it does not stamp the parent ID, so the caller must set it
    ''' first.
    ''' </summary>
    Public Shared Function InsertPurchaseOrderExtraCharges(ByVal typPurchaseOrderExtraCharges As LANTAVIA.Entities.cls_PurchaseOrderExtraCharges, _
                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        InsertPurchaseOrderExtraCharges = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_PurchaseOrderExtraCharges(typPurchaseOrderExtraCharges, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                InsertPurchaseOrderExtraCharges = True
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Replaces all stored lines of the order with the contents of
    ''' typPurchaseOrder.PurchaseOrderExtraCharges: it deletes by order ID first, then inserts each
    ''' entry, so lines removed from the array disappear and the remaining ones are written again as
    ''' new rows.
    ''' </summary>
    Public Shared Function SavePurchaseOrderExtraCharges(ByVal typPurchaseOrder As cls_PurchaseOrder, _
                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bRet As Boolean
        Try
            Dim sSQL As String = ""
            Dim i As Integer

            'First, delete the PurchaseOrderExtraCharges lines
            sSQL = GetSQL_Delete_PurchaseOrderExtraCharges(typPurchaseOrder.ID, typConnection)
            bRet = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' If the delete fails, nothing is inserted and False is returned.
            If bRet = False Then Return False

            'Then, insert all the PurchaseOrderExtraCharges lines
            If typPurchaseOrder.PurchaseOrderExtraCharges Is Nothing Then ReDim typPurchaseOrder.PurchaseOrderExtraCharges(-1)
            ' A Nothing array has just been turned into an empty one, so an order with no lines
            ' ends with all its stored lines deleted and returns True.
            If typPurchaseOrder.PurchaseOrderExtraCharges.Length = 0 Then Return True

            For i = 0 To typPurchaseOrder.PurchaseOrderExtraCharges.Length - 1
                ' Each line is stamped with the order's ID before its SQL is built, so lines
                ' created without a parent ID still land under this order.
                typPurchaseOrder.PurchaseOrderExtraCharges(i).PurchaseOrderID = typPurchaseOrder.ID
                sSQL = GetSQL_Insert_PurchaseOrderExtraCharges(typPurchaseOrder.PurchaseOrderExtraCharges(i), typConnection)
                bRet = typConnection.dbcConnector.ExecTransaction(sSQL)
                ' The first failed insert ends the loop with bRet False; later entries are not
                ' attempted, and lines inserted before it are not removed here.
                If bRet = False Then Exit For
            Next i

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' After an exception, bRet still holds the result of the last completed step.
        Return bRet
    End Function

    ''' <summary>
    ''' Builds an INSERT listing every column except ID, so the entity's ID is never written. Every
    ''' value except Comment is concatenated as its string form, and only Comment passes through
    ''' Str2SQL. The column list and the value list must stay in the same order, so a new column has
    ''' to be added at the same position in both.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PurchaseOrderExtraCharges(ByVal typPurchaseOrderExtraCharges As cls_PurchaseOrderExtraCharges, _
                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Insert_PurchaseOrderExtraCharges = ""
        Try
            With typPurchaseOrderExtraCharges

                'SQL Statement
                GetSQL_Insert_PurchaseOrderExtraCharges = " INSERT INTO [PurchaseOrderExtraCharges] "
                GetSQL_Insert_PurchaseOrderExtraCharges += " ( "
                GetSQL_Insert_PurchaseOrderExtraCharges += "  [PurchaseOrderID] "
                GetSQL_Insert_PurchaseOrderExtraCharges += ", [ChargeID] "
                GetSQL_Insert_PurchaseOrderExtraCharges += ", [ChargePriority] "
                GetSQL_Insert_PurchaseOrderExtraCharges += ", [ChargeQuantity] "
                GetSQL_Insert_PurchaseOrderExtraCharges += ", [ChargeTaxID] "
                GetSQL_Insert_PurchaseOrderExtraCharges += ", [TaxRate] "
                GetSQL_Insert_PurchaseOrderExtraCharges += ", [Tax] "
                GetSQL_Insert_PurchaseOrderExtraCharges += ", [ChargeTotal] "
                GetSQL_Insert_PurchaseOrderExtraCharges += ", [Comment] "
                GetSQL_Insert_PurchaseOrderExtraCharges += ", [ManualOverride] "
                GetSQL_Insert_PurchaseOrderExtraCharges += ", [ChargeRate] "
                GetSQL_Insert_PurchaseOrderExtraCharges += ", [ChargeUOMID] "
                GetSQL_Insert_PurchaseOrderExtraCharges += ", [ProductGroupID] "
                GetSQL_Insert_PurchaseOrderExtraCharges += ", [LocalChargeTotal] "
                GetSQL_Insert_PurchaseOrderExtraCharges += " ) "
                GetSQL_Insert_PurchaseOrderExtraCharges += " VALUES "
                GetSQL_Insert_PurchaseOrderExtraCharges += " ( "
                GetSQL_Insert_PurchaseOrderExtraCharges += "  " & .PurchaseOrderID
                GetSQL_Insert_PurchaseOrderExtraCharges += ", " & .ChargeID
                GetSQL_Insert_PurchaseOrderExtraCharges += ", " & .ChargePriority
                GetSQL_Insert_PurchaseOrderExtraCharges += ", " & .ChargeQuantity
                GetSQL_Insert_PurchaseOrderExtraCharges += ", " & .ChargeTaxID
                GetSQL_Insert_PurchaseOrderExtraCharges += ", " & .TaxRate
                GetSQL_Insert_PurchaseOrderExtraCharges += ", " & .Tax
                GetSQL_Insert_PurchaseOrderExtraCharges += ", " & .ChargeTotal
                GetSQL_Insert_PurchaseOrderExtraCharges += ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                GetSQL_Insert_PurchaseOrderExtraCharges += ", " & .ManualOverride
                GetSQL_Insert_PurchaseOrderExtraCharges += ", " & .ChargeRate
                GetSQL_Insert_PurchaseOrderExtraCharges += ", " & .ChargeUOMID
                GetSQL_Insert_PurchaseOrderExtraCharges += ", " & .ProductGroupID
                GetSQL_Insert_PurchaseOrderExtraCharges += ", " & .LocalChargeTotal
                GetSQL_Insert_PurchaseOrderExtraCharges += " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text is an EXEC LogCriticalError call naming this method, so
            ' a caller that executes the string runs that procedure instead of the insert.
            GetSQL_Insert_PurchaseOrderExtraCharges = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column, PurchaseOrderID included, for the single row
    ''' whose ID equals the entity's ID; only Comment passes through Str2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseOrderExtraCharges(ByVal typPurchaseOrderExtraCharges As cls_PurchaseOrderExtraCharges, _
                               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Update_PurchaseOrderExtraCharges = ""
        Try
            With typPurchaseOrderExtraCharges
                'SQL Statement
                GetSQL_Update_PurchaseOrderExtraCharges = " UPDATE [PurchaseOrderExtraCharges] "
                GetSQL_Update_PurchaseOrderExtraCharges += " SET "
                GetSQL_Update_PurchaseOrderExtraCharges += " [PurchaseOrderID] = " & .PurchaseOrderID
                GetSQL_Update_PurchaseOrderExtraCharges += ", [ChargeID] = " & .ChargeID
                GetSQL_Update_PurchaseOrderExtraCharges += ", [ChargePriority] = " & .ChargePriority
                GetSQL_Update_PurchaseOrderExtraCharges += ", [ChargeQuantity] = " & .ChargeQuantity
                GetSQL_Update_PurchaseOrderExtraCharges += ", [ChargeTaxID] = " & .ChargeTaxID
                GetSQL_Update_PurchaseOrderExtraCharges += ", [TaxRate] = " & .TaxRate
                GetSQL_Update_PurchaseOrderExtraCharges += ", [Tax] = " & .Tax
                GetSQL_Update_PurchaseOrderExtraCharges += ", [ChargeTotal] = " & .ChargeTotal
                GetSQL_Update_PurchaseOrderExtraCharges += ", [Comment] = " & typConnection.dbcConnector.Str2SQL(.Comment)
                GetSQL_Update_PurchaseOrderExtraCharges += ", [ManualOverride] = " & .ManualOverride
                GetSQL_Update_PurchaseOrderExtraCharges += ", [ChargeRate] = " & .ChargeRate
                GetSQL_Update_PurchaseOrderExtraCharges += ", [ChargeUOMID] = " & .ChargeUOMID
                GetSQL_Update_PurchaseOrderExtraCharges += ", [ProductGroupID] = " & .ProductGroupID
                GetSQL_Update_PurchaseOrderExtraCharges += ", [LocalChargeTotal] = " & .LocalChargeTotal
                GetSQL_Update_PurchaseOrderExtraCharges += " WHERE "
                GetSQL_Update_PurchaseOrderExtraCharges += " [ID] "
                GetSQL_Update_PurchaseOrderExtraCharges += " = "
                ' CStr(.ID) completes the filter, e.g. an ID of 42 gives WHERE [ID] = 42.
                GetSQL_Update_PurchaseOrderExtraCharges += CStr(.ID)
            End With
        Catch ex As Exception
            ' Same fallback as the insert builder: an EXEC LogCriticalError statement is returned
            ' in place of the update.
            GetSQL_Update_PurchaseOrderExtraCharges = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Targets every line of one order, e.g. lPurchaseOrderID 15 gives DELETE FROM
    ''' [PurchaseOrderExtraCharges] WHERE [PurchaseOrderID] = 15.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseOrderExtraCharges(ByVal lPurchaseOrderID As Long, _
                               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Delete_PurchaseOrderExtraCharges = ""
        Try
            'SQL Statement
            GetSQL_Delete_PurchaseOrderExtraCharges = " DELETE FROM [PurchaseOrderExtraCharges] "
            GetSQL_Delete_PurchaseOrderExtraCharges += " WHERE "
            GetSQL_Delete_PurchaseOrderExtraCharges += " [PurchaseOrderID] = " & lPurchaseOrderID
        Catch ex As Exception
            GetSQL_Delete_PurchaseOrderExtraCharges = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the SELECT text only. sCondition is appended right after the last join, so it must
    ''' carry its own leading WHERE (as GetPurchaseOrderExtraCharges passes it) or be empty to
    ''' select all lines.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseOrderExtraCharges(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars _
                                                        , Optional ByVal sCondition As String = "") As String
        GetSQL_PurchaseOrderExtraCharges = ""
        Try
            'SQL Select
            GetSQL_PurchaseOrderExtraCharges = " SELECT "
            GetSQL_PurchaseOrderExtraCharges += "  [PurchaseOrderExtraCharges].[ID] "
            GetSQL_PurchaseOrderExtraCharges += ", [PurchaseOrderID] "
            GetSQL_PurchaseOrderExtraCharges += ", [ChargeID] "
            GetSQL_PurchaseOrderExtraCharges += ", [ChargePriority] "
            GetSQL_PurchaseOrderExtraCharges += ", [ChargeQuantity] "
            GetSQL_PurchaseOrderExtraCharges += ", [ChargeTaxID] "
            GetSQL_PurchaseOrderExtraCharges += ", [TaxRate] "
            GetSQL_PurchaseOrderExtraCharges += ", [Tax] "
            GetSQL_PurchaseOrderExtraCharges += ", [ChargeTotal] "
            GetSQL_PurchaseOrderExtraCharges += ", [Comment] "
            GetSQL_PurchaseOrderExtraCharges += ", [ManualOverride] "
            GetSQL_PurchaseOrderExtraCharges += ", [ChargeRate] "
            GetSQL_PurchaseOrderExtraCharges += ", [ChargeUOMID] "
            GetSQL_PurchaseOrderExtraCharges += ", [LocalChargeTotal] "
            GetSQL_PurchaseOrderExtraCharges += ", [ProductGroupID] "
            ' The last argument of each GetSQL_MLField call is the column name that
            ' Populate_PurchaseOrderExtraCharges later reads, such as ChargeCode and ChargeDesc.
            GetSQL_PurchaseOrderExtraCharges += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ChargeParam", "ChargeParam_ML", "ChargeCode")
            GetSQL_PurchaseOrderExtraCharges += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "ChargeParam", "ChargeParam_ML", "ChargeDesc")
            GetSQL_PurchaseOrderExtraCharges += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TaxParam", "TaxParam_ML", "ChargeTaxCode")
            ' TaxPercentage and Editable come straight from the tax parameter's NumField1 and
            ' NumField2; they are selected here but not read by
            ' Populate_PurchaseOrderExtraCharges.
            GetSQL_PurchaseOrderExtraCharges += ", TaxParam.NumField1 AS TaxPercentage "
            GetSQL_PurchaseOrderExtraCharges += ", TaxParam.NumField2 AS Editable "
            GetSQL_PurchaseOrderExtraCharges += " FROM [PurchaseOrderExtraCharges] "
            ' LEFT JOINs keep a charge line even when its tax or charge parameter is missing. The
            ' language test sits in the join condition rather than in a WHERE, so a missing
            ' translation yields nulls in the name columns instead of dropping the line.
            GetSQL_PurchaseOrderExtraCharges += " LEFT JOIN Param AS [TaxParam] ON [TaxParam].[ID] = [PurchaseOrderExtraCharges].[ChargeTaxID] "
            GetSQL_PurchaseOrderExtraCharges += " LEFT JOIN [Param_ML] AS [TaxParam_ML] ON ([TaxParam_ML].[ParamID] = [TaxParam].[ID] "
            GetSQL_PurchaseOrderExtraCharges += "       AND [TaxParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            GetSQL_PurchaseOrderExtraCharges += " LEFT JOIN [Param] AS [ChargeParam] ON [ChargeParam].[ID] = [PurchaseOrderExtraCharges].[ChargeID] "
            GetSQL_PurchaseOrderExtraCharges += " LEFT JOIN [Param_ML] AS [ChargeParam_ML] ON ([ChargeParam_ML].[ParamID] = [ChargeParam].[ID] "
            GetSQL_PurchaseOrderExtraCharges += "       AND [ChargeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            GetSQL_PurchaseOrderExtraCharges += sCondition

        Catch ex As Exception
            GetSQL_PurchaseOrderExtraCharges = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the lines of one order as a DataSet for PopulateExtraChargesLines; the DataSet is
    ''' returned as fetched even when the emptiness check reports an error.
    ''' </summary>
    Public Shared Function GetPurchaseOrderExtraCharges(ByVal lPurchaseOrderID As Long, _
                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataSet

        GetPurchaseOrderExtraCharges = Nothing

        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""

            sCondition = " WHERE PurchaseOrderID = " & lPurchaseOrderID
            sSQL = GetSQL_PurchaseOrderExtraCharges(typConnection, sCondition)

            GetPurchaseOrderExtraCharges = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only the Error result is reported; both empty and non-empty results go on to
            ' gcmlFunction.SetDefault.
            If typConnection.dbcConnector.DatasetIsEmpty(GetPurchaseOrderExtraCharges) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(GetPurchaseOrderExtraCharges, "")
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Overload used for display. The SELECT is not built here; it is fetched from the grid
    ''' definition stored under sGridName, and its %PurchaseOrderID% and %LangID% placeholders are
    ''' then replaced with the order ID and the current language ID.
    ''' </summary>
    Public Shared Function GetPurchaseOrderExtraCharges(ByVal lPurchaseOrderID As Long, _
                        ByVal sGridName As String, _
                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView

        Try
            Dim sSQL As String = ""

            ' An empty grid name falls back to grdPurchaseOrderExtraCharges.
            If sGridName = "" Then sGridName = "grdPurchaseOrderExtraCharges"

            sSQL = clsGridInfo.GetSQLStatement("WHERE Name = " & typConnection.dbcConnector.Str2SQL(sGridName), typConnection).SQL_Statement
            sSQL = sSQL.Replace("%PurchaseOrderID%", lPurchaseOrderID)
            sSQL = sSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

            Dim dtvGrid = typConnection.dbcConnector.GetDataView(sSQL)

            If dtvGrid Is Nothing OrElse dtvGrid.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The connector's error is cleared after reporting, so a later GetErrorException
                ' call does not report this failure again.
                typConnection.dbcConnector.ClearErrorException()
            Else
                gcmlFunction.SetDefault(dtvGrid.Table.DataSet, "")
            End If

            ' A failed load still hands the caller whatever GetDataView returned, possibly
            ' Nothing.
            GetPurchaseOrderExtraCharges = dtvGrid
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetPurchaseOrderExtraCharges = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reloads the order's line array from the database, building one entity per row in query
    ''' order.
    ''' </summary>
    Public Shared Sub PopulateExtraChargesLines(ByVal typPurchaseOrder As cls_PurchaseOrder, _
                               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim typdsCharges As DataSet
            Dim typdtvCharges As DataView
            Dim typPurchaseOrderExtraCharges As cls_PurchaseOrderExtraCharges, lRowIndex As Integer
            Dim typTrueFalseError As TrueFalseErrorType

            typdsCharges = GetPurchaseOrderExtraCharges(typPurchaseOrder.ID, typConnection)
            typTrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(typdsCharges)

            ' Only the False result (data present) fills the array; on an empty result or an
            ' error, the existing PurchaseOrderExtraCharges array is left as it was.
            If typTrueFalseError = False Then
                typdtvCharges = New DataView(typdsCharges.Tables(0))

                ' The array is sized to exactly Count entries, e.g. 4 rows gives indices 0 to 3,
                ' and any previous entries are discarded.
                ReDim typPurchaseOrder.PurchaseOrderExtraCharges(typdtvCharges.Count - 1)

                For lRowIndex = 0 To typdtvCharges.Count - 1
                    ' Each call reads its own row index from the same view, so each array position
                    ' matches its row's position in the view.
                    typPurchaseOrderExtraCharges = Populate_PurchaseOrderExtraCharges(typdtvCharges, typConnection, lRowIndex)
                    typPurchaseOrder.PurchaseOrderExtraCharges(lRowIndex) = typPurchaseOrderExtraCharges
                Next lRowIndex
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
