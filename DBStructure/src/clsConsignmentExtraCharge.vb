''' <summary>
''' Loads, rebuilds and saves the extra charge lines of a consignment by building SQL text and
''' running it through the connection's dbcConnector. Reading goes from GetConsignmentExtraCharges
''' to GetSQL_TMS_ConsignmentExtraCharges for the query. InitialiseConsignmentExtraChargesDataset
''' supplies an empty table when nothing comes back. PopulateExtraChargeLines then turns each row
''' into an entity through Populate_TMS_ConsignmentExtraCharges and stores the entities on the
''' consignment. Saving either deletes all lines of a consignment and reinserts the array, or
''' replaces a single line; each insert is built by GetSQL_Insert_TMS_ConsignmentExtraCharges and
''' followed by reading the new identity back onto the entity. Each method reports exceptions to
''' chlHandler.Err_Handler and returns a fallback value (False, a spare or Nothing dataset, a
''' partial entity or an error-logging statement) rather than rethrowing.
''' </summary>
Public Class clsConsignmentExtraCharge
    ''' <summary>
    ''' Replaces the stored lines of a consignment with its ExtraChargeLines array: one delete for
    ''' the consignment, then one insert per element in array order. Every statement goes through
    ''' ExecTransaction, unlike SaveNewConsignmentExtraChargeLine, which checks IsInTransaction
    ''' first. It returns False at the first failed statement, so the remaining elements are not
    ''' saved and get no new IDs.
    ''' </summary>
    Public Shared Function SaveConsignmentExtraChargeLines(ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        'Purpose:   Save extra charge lines
        'Accepts:   Consignment entity
        'Returns:   True or False
        Try
            Dim sSQL As String = ""

            'Remove
            If typConsignment.ExtraChargeLines Is Nothing Then
                Return True
            End If

            ' A consignment with ID 0 or below has no stored lines to clear, so only the inserts
            ' run, and they carry that same ID as their ConsignmentID.
            If typConsignment.ID > 0 Then
                sSQL = " DELETE FROM TMS_ConsignmentExtraCharges" & _
                        " WHERE ConsignmentID = " & typConsignment.ID & vbNewLine
                If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
                    Return False
                End If
            End If

            For iCurrentLine As Integer = 0 To typConsignment.ExtraChargeLines.Length - 1
                ' Each line is stamped with this consignment's ID before its insert is built, so
                ' lines taken from another consignment are saved under this one.
                typConsignment.ExtraChargeLines(iCurrentLine).ConsignmentID = typConsignment.ID
                sSQL = GetSQL_Insert_TMS_ConsignmentExtraCharges(typConsignment.ExtraChargeLines(iCurrentLine), typConnection)
                If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
                    Return False
                End If
                ' The identity is read right after this line's own insert and before the next
                ' statement runs, so each element gets the ID just generated for it. Old IDs are
                ' replaced, since the matching rows were deleted above.
                typConsignment.ExtraChargeLines(iCurrentLine).ID = typConnection.dbcConnector.Identity()
            Next

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves one line as a new row. If the line already has an ID, that row is deleted first; the
    ''' line is then inserted and its ID replaced with the new identity, so a line with ID 15 comes
    ''' back with a different ID. The ConsignmentID already on the entity is used as it stands.
    ''' </summary>
    Public Shared Function SaveNewConsignmentExtraChargeLine(ByVal typCharge As LANTAVIA.Entities.cls_TMS_ConsignmentExtraCharges, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        'Purpose:   Save extra charge line
        'Accepts:   Extra charge entity
        'Returns:   True or False
        Try
            Dim sSQL As String = ""
            Dim bExecOK As Boolean

            'Remove if already exists
            If typCharge.ID > 0 Then
                sSQL = " DELETE FROM TMS_ConsignmentExtraCharges" &
                        " WHERE ID = " & typCharge.ID & vbNewLine
                ' Uses ExecTransaction when the connector is already inside a transaction and
                ' ExecSQL otherwise, so the method works both on its own and as part of a caller's
                ' larger save. The same choice is made again for the insert.
                If Not typConnection.dbcConnector.IsInTransaction() Then
                    bExecOK = typConnection.dbcConnector.ExecSQL(sSQL)
                Else
                    bExecOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                If Not bExecOK Then
                    Return False
                End If
            End If

            sSQL = GetSQL_Insert_TMS_ConsignmentExtraCharges(typCharge, typConnection)

            If Not typConnection.dbcConnector.IsInTransaction() Then
                bExecOK = typConnection.dbcConnector.ExecSQL(sSQL)
            Else
                bExecOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If Not bExecOK Then
                Return False
            End If

            ' Read only after the insert has succeeded, so it belongs to the row just written.
            typCharge.ID = typConnection.dbcConnector.Identity()

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    Public Shared Function PopulateExtraChargeLines(ByVal dtsDataset As DataSet, ByVal typTMS_Consignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim rowCharge As DataRow

            ' Starts the consignment's array empty (length 0, not Nothing), so it is reset even
            ' when the dataset has no tables or no rows and the method returns early.
            ReDim typTMS_Consignment.ExtraChargeLines(-1)

            With dtsDataset
                If .Tables.Count < 1 Then
                    Return True
                End If

                If .Tables(0).Rows.Count = 0 Then
                    Return True
                End If

                Dim iCounter As Integer
                ' Only the first table is read. Its column names must match those read by
                ' Populate_TMS_ConsignmentExtraCharges, as the layouts from
                ' GetSQL_TMS_ConsignmentExtraCharges and InitialiseConsignmentExtraChargesDataset
                ' do.
                For Each rowCharge In dtsDataset.Tables(0).Rows
                    Dim typCharge As LANTAVIA.Entities.cls_TMS_ConsignmentExtraCharges

                    typCharge = Populate_TMS_ConsignmentExtraCharges(rowCharge, typConnection)

                    ' Rows whose ID and ChargeID are both 0 or less are dropped. For example, rows
                    ' (ID 5, ChargeID 3), (0, 0) and (0, 7) give an array of two entries, at
                    ' indices 0 and 1.
                    If typCharge.ID > 0 OrElse typCharge.ChargeID > 0 Then
                        ' Grows the array by one slot each time, since the new upper bound equals
                        ' the old length. iCounter always equals that old length, so the new entry
                        ' lands in the slot just added.
                        ReDim Preserve typTMS_Consignment.ExtraChargeLines(typTMS_Consignment.ExtraChargeLines.Length)
                        typTMS_Consignment.ExtraChargeLines(iCounter) = typCharge
                        iCounter += 1
                    End If
                Next

            End With

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the consignment's extra charges as a dataset and, as a side effect, rebuilds
    ''' typTMS_Consignment.ExtraChargeLines from the same rows. eTableType picks the normal or the
    ''' template table. By default only lines with ConsignmentContainerID 0 are included. An
    ''' exception here returns a new DataSet with no tables and does not touch ExtraChargeLines.
    ''' </summary>
    Public Shared Function GetConsignmentExtraCharges(ByVal typTMS_Consignment As LANTAVIA.Entities.cls_TMS_Consignment,
                                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                Optional ByVal eTableType As LANTAVIA.Enums.EnumConsignmentExtraChargesTable = LANTAVIA.Enums.EnumConsignmentExtraChargesTable.normal,
                                                Optional ByVal bDoNotShowZeroRecords As Boolean = False,
                                                Optional ByVal bIncludeContainerCharges As Boolean = False) As DataSet
        Dim dtsDataset As DataSet
        Dim sSQL As String = ""

        Try
            Dim sCondition As String = " WHERE ConsignmentID = " & typTMS_Consignment.ID

            If bDoNotShowZeroRecords Then
                ' Combined with the WHERE above, consignment ID 0 gives ConsignmentID = 0 AND
                ' ConsignmentID <> 0, which matches no row. For any other ID this clause changes
                ' nothing.
                sCondition &= " AND ConsignmentID <> 0 "
            End If

            If Not bIncludeContainerCharges Then
                sCondition &= " AND ConsignmentContainerID = 0 "
            End If

            sSQL = GetSQL_TMS_ConsignmentExtraCharges(sCondition:=sCondition,
                                                                typConnection:=typConnection,
                                                                eTableType:=eTableType)

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An empty or failed query result is replaced by an empty table with the expected
            ' columns, so callers still get a Tables(0) to bind to. The connector's last error is
            ' passed to the error handler in this case as well.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = True Then
                dtsDataset = InitialiseConsignmentExtraChargesDataset(typConnection:=typConnection)
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                      typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            gcmlFunction.SetDefault(dtsDataset, "")

            ' Its return value is ignored. It runs after the empty-result substitution, so an
            ' empty result leaves ExtraChargeLines as an empty array.
            PopulateExtraChargeLines(dtsDataset:=dtsDataset,
                                                        typTMS_Consignment:=typTMS_Consignment,
                                                        typConnection:=typConnection)
            Return dtsDataset
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return New DataSet
        End Try
    End Function

    ''' <summary>
    ''' Builds an empty one-table dataset whose column names and types match the columns read by
    ''' Populate_TMS_ConsignmentExtraCharges. If an exception occurs, nothing is assigned and the
    ''' function returns Nothing.
    ''' </summary>
    Public Shared Function InitialiseConsignmentExtraChargesDataset(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataSet
        Try
            Dim dtsTemp As DataSet

            'New dataset
            dtsTemp = New DataSet
            With dtsTemp
                'Add tables
                .Tables.Add("Table")

                'Basic structure
                .Tables(0).Columns.Add(New DataColumn("ID", GetType(Long)))
                .Tables(0).Columns.Add(New DataColumn("ConsignmentID", GetType(Long)))
                .Tables(0).Columns.Add(New DataColumn("ChargeID", GetType(Long)))
                .Tables(0).Columns.Add(New DataColumn("GLAccountID", GetType(Long)))
                .Tables(0).Columns.Add(New DataColumn("Description", GetType(String)))
                .Tables(0).Columns.Add(New DataColumn("Priority", GetType(Integer)))
                .Tables(0).Columns.Add(New DataColumn("Quantity", GetType(Double)))
                .Tables(0).Columns.Add(New DataColumn("FixedAmount", GetType(Double)))
                .Tables(0).Columns.Add(New DataColumn("Rate", GetType(Double)))
                .Tables(0).Columns.Add(New DataColumn("TaxID", GetType(Long)))
                .Tables(0).Columns.Add(New DataColumn("TaxAmount", GetType(Double)))
                .Tables(0).Columns.Add(New DataColumn("Total", GetType(Double)))
                .Tables(0).Columns.Add(New DataColumn("Comment", GetType(String)))
                .Tables(0).Columns.Add(New DataColumn("Override", GetType(Integer)))
                .Tables(0).Columns.Add(New DataColumn("ApplyFuelLevy", GetType(Integer)))
                .Tables(0).Columns.Add(New DataColumn("Code", GetType(String)))
                .Tables(0).Columns.Add(New DataColumn("AutoPopulated", GetType(Integer)))
                .Tables(0).Columns.Add(New DataColumn("AutoPopulatedByContext", GetType(Integer)))
                .Tables(0).Columns.Add(New DataColumn("AutoPopulatedLinkID", GetType(Long)))
                .Tables(0).Columns.Add(New DataColumn("ConsignmentContainerID", GetType(Long)))

            End With

            InitialiseConsignmentExtraChargesDataset = dtsTemp
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Copies one row into a new entity by column name, converting each value to the property's
    ''' type; Code and ApplyFuelLevy go to the underscore-prefixed members. If a column is missing
    ''' or a value cannot convert, the error is reported and the entity is returned with that field
    ''' and all fields assigned after it left at their defaults.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentExtraCharges(ByVal rowCharge As DataRow, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_ConsignmentExtraCharges
        Dim typTMS_ConsignmentExtraCharges As New LANTAVIA.Entities.cls_TMS_ConsignmentExtraCharges
        Try

            With rowCharge
                typTMS_ConsignmentExtraCharges.ID = .Item("ID")
                typTMS_ConsignmentExtraCharges.ConsignmentID = .Item("ConsignmentID")
                typTMS_ConsignmentExtraCharges.ChargeID = .Item("ChargeID")
                ' ToString turns a DBNull description into an empty string instead of failing the
                ' conversion; Comment and Code are read the same way.
                typTMS_ConsignmentExtraCharges.Description = .Item("Description").ToString
                typTMS_ConsignmentExtraCharges.Priority = .Item("Priority")
                typTMS_ConsignmentExtraCharges.Quantity = .Item("Quantity")
                typTMS_ConsignmentExtraCharges.FixedAmount = .Item("FixedAmount")
                typTMS_ConsignmentExtraCharges.Rate = .Item("Rate")
                typTMS_ConsignmentExtraCharges.TaxID = .Item("TaxID")
                typTMS_ConsignmentExtraCharges.TaxAmount = .Item("TaxAmount")
                typTMS_ConsignmentExtraCharges.Total = .Item("Total")
                typTMS_ConsignmentExtraCharges.Comment = .Item("Comment").ToString
                typTMS_ConsignmentExtraCharges.Override = .Item("Override")
                typTMS_ConsignmentExtraCharges._ChargeCode = .Item("Code").ToString
                typTMS_ConsignmentExtraCharges.GLAccountID = .Item("GLAccountID")
                typTMS_ConsignmentExtraCharges.AutoPopulated = .Item("AutoPopulated")
                typTMS_ConsignmentExtraCharges.AutoPopulatedByContext = .Item("AutoPopulatedByContext")
                typTMS_ConsignmentExtraCharges.AutoPopulatedLinkID = .Item("AutoPopulatedLinkID")
                typTMS_ConsignmentExtraCharges.ConsignmentContainerID = .Item("ConsignmentContainerID")
                typTMS_ConsignmentExtraCharges._ApplyFuelLevy = .Item("ApplyFuelLevy")

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_ConsignmentExtraCharges
    End Function

    ''' <summary>
    ''' Builds the SELECT for extra charge lines joined to their ExtraCharge definition. sCondition
    ''' is appended verbatim at the end, so it must supply its own WHERE keyword. If building fails,
    ''' an EXEC LogCriticalError statement is returned in place of the SELECT.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ConsignmentExtraCharges(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal eTableType As LANTAVIA.Enums.EnumConsignmentExtraChargesTable = LANTAVIA.Enums.EnumConsignmentExtraChargesTable.normal) As String
        Dim sSQL As String = ""
        Try
            Dim sTableName As String = ""

            ' Any value other than template reads the normal table; both tables are read with the
            ' same column list and joins.
            If eTableType = LANTAVIA.Enums.EnumConsignmentExtraChargesTable.template Then
                sTableName = "TMS_ConsignmentTemplateExtraCharges"
            Else
                sTableName = "TMS_ConsignmentExtraCharges"
            End If

            sSQL = " SELECT " & vbNewLine

            sSQL &= "  E.[ID] " & vbNewLine
            sSQL &= ", E.[ConsignmentID] " & vbNewLine
            sSQL &= ", E.[ChargeID] " & vbNewLine
            ' The text from GenerateMLFieldStatement is followed directly by E.[Description] with
            ' no comma added here, so it must end with its own separator for the column list to
            ' stay valid.
            sSQL &= ", " & typConnection.chlHandler.GenerateMLFieldStatement("Code", "CHRG", "CHRG_ML", "Code")
            sSQL &= " E.[Description] " & vbNewLine
            sSQL &= ", E.[Priority] " & vbNewLine
            sSQL &= ", E.[Quantity] " & vbNewLine
            sSQL &= ", E.[FixedAmount] " & vbNewLine
            sSQL &= ", E.[Rate] " & vbNewLine
            sSQL &= ", E.[TaxAmount] " & vbNewLine
            sSQL &= ", E.[TaxID] " & vbNewLine
            sSQL &= ", E.[Total] " & vbNewLine
            sSQL &= ", E.[Comment] " & vbNewLine
            sSQL &= ", E.[Override] " & vbNewLine
            ' A line whose GLAccountID is 0 falls back to its charge's account. For example, line
            ' value 0 with a charge account of 42 returns 42, while line value 17 returns 17
            ' whatever the charge holds.
            sSQL &= ", CASE WHEN E.[GLAccountID] = 0 THEN " & vbNewLine
            sSQL &= "      CHRG.GLAccountID " & vbNewLine
            sSQL &= "  ELSE " & vbNewLine
            sSQL &= "      E.[GLAccountID]" & vbNewLine
            sSQL &= "  END AS GLAccountID"
            sSQL &= ", E.[AutoPopulated] " & vbNewLine
            sSQL &= ", E.[AutoPopulatedByContext] " & vbNewLine
            sSQL &= ", E.[AutoPopulatedLinkID] " & vbNewLine
            sSQL &= ", E.[ConsignmentContainerID] " & vbNewLine
            sSQL &= ", CHRG.[ApplyFuelLevy] " & vbNewLine
            sSQL &= " FROM "
            sSQL &= "   [" & sTableName & "] AS [E]"
            ' INNER JOIN drops any line whose ChargeID has no ExtraCharge row, so such lines never
            ' reach PopulateExtraChargeLines.
            sSQL &= "   INNER JOIN " & vbNewLine
            sSQL &= "   ( " & vbNewLine
            sSQL &= "       [ExtraCharge] AS [CHRG] " & vbNewLine
            ' The translation table is LEFT JOINed on the current language, so a charge with no
            ' translation in that language is still returned.
            sSQL &= "       LEFT JOIN " & vbNewLine
            sSQL &= "       [ExtraCharge_ML] AS [CHRG_ML]" & vbNewLine
            sSQL &= $"       ON (CHRG.ID = CHRG_ML.ExtraChargeID AND CHRG_ML.LanguageID = {typConnection.chlHandler.Language.CurrentLanguageID}) " & vbNewLine
            sSQL &= "   ) " & vbNewLine
            sSQL &= "   ON E.ChargeID = CHRG.ID" & vbNewLine
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an INSERT for one line with every column except ID; the database assigns the ID and
    ''' the save methods read it back with Identity. Floating-point fields use the invariant
    ''' culture, so the decimal separator is a dot on any machine (12.5, not 12,5). Text fields pass
    ''' through the connector's Str2SQL. The target is always the normal table, never the template
    ''' one.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentExtraCharges(ByVal typTMS_ConsignmentExtraCharges As LANTAVIA.Entities.cls_TMS_ConsignmentExtraCharges, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_ConsignmentExtraCharges
                sSQL = " INSERT INTO [TMS_ConsignmentExtraCharges] "
                sSQL &= " ( "
                sSQL &= "  [ConsignmentID] "
                sSQL &= ", [ChargeID] "
                sSQL &= ", [Description] "
                sSQL &= ", [Priority] "
                sSQL &= ", [Quantity] "
                sSQL &= ", [FixedAmount] "
                sSQL &= ", [Rate] "
                sSQL &= ", [TaxID] "
                sSQL &= ", [TaxAmount] "
                sSQL &= ", [Total] "
                sSQL &= ", [Comment] "
                sSQL &= ", [Override] "
                sSQL &= ", [GLAccountID] "
                sSQL &= ", [AutoPopulated] "
                sSQL &= ", [AutoPopulatedByContext] "
                sSQL &= ", [AutoPopulatedLinkID] "
                sSQL &= ", [ConsignmentContainerID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .ConsignmentID
                sSQL &= ", " & .ChargeID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .Priority
                sSQL &= ", " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .FixedAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .Rate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .TaxID
                sSQL &= ", " & .TaxAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .Total.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                sSQL &= ", " & CInt(.Override)
                sSQL &= ", " & .GLAccountID
                sSQL &= ", " & CInt(.AutoPopulated)
                sSQL &= ", " & .AutoPopulatedByContext
                sSQL &= ", " & .AutoPopulatedLinkID
                sSQL &= ", " & .ConsignmentContainerID
                sSQL &= " ) "

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column of the normal table's row matching the entity's
    ''' ID, formatting values the same way as the insert. If building fails, it returns the EXEC
    ''' LogCriticalError statement instead.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentExtraCharges(ByVal typTMS_ConsignmentExtraCharges As LANTAVIA.Entities.cls_TMS_ConsignmentExtraCharges, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_ConsignmentExtraCharges
                sSQL = " UPDATE [TMS_ConsignmentExtraCharges] "
                sSQL &= " SET "
                sSQL &= " [ConsignmentID] = " & .ConsignmentID
                sSQL &= ", [ChargeID] = " & .ChargeID
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [Priority] = " & .Priority
                sSQL &= ", [Quantity] = " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [FixedAmount] = " & .FixedAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [Rate] = " & .Rate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [TaxID] = " & .TaxID
                sSQL &= ", [TaxAmount] = " & .TaxAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [Total] = " & .Total.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [Comment] = " & typConnection.dbcConnector.Str2SQL(.Comment)
                sSQL &= ", [Override] = " & CInt(.Override)
                sSQL &= ", [GLAccountID] = " & .GLAccountID
                sSQL &= ", [AutoPopulated] = " & CInt(.AutoPopulated)
                sSQL &= ", [AutoPopulatedByContext] = " & .AutoPopulatedByContext
                sSQL &= ", [AutoPopulatedLinkID] = " & .AutoPopulatedLinkID
                sSQL &= ", [ConsignmentContainerID] = " & .ConsignmentContainerID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
End Class
