' Shared helpers for Windows Forms screens that pick combo entries, number and insert grid rows,
' look up records by ID, code or description, test whether matching rows exist, round decimals
' upward, find child controls by name and turn text or stored parameters into colours. Almost
' every method catches its own exceptions, reports them through the handler's Err_Handler with the
' current method name and a critical style, and then returns a fallback value instead of
' rethrowing. The lookup methods build SQL text by concatenation, run it through the database
' object's GetDataSet and classify the result with DatasetIsEmpty. IsExistInTable supplies only
' the WHERE clause and leaves the SELECT to GetSQL_Table, which wraps its projection in a derived
' table named after the base table so that conditions can refer to the projected columns.
Imports Winsock.clsTCPIP
Imports LANTAVIAGrid.XtraDBGrid
Imports System.ComponentModel
Imports Renci.SshNet


Partial Public Class clsCommonFunctions


#Region "LANTAVIA_DX_Combobox Functions"

    ''' <summary>
    ''' Selects the first combo item whose hidden value equals sHiddenValue either as text or, when
    ''' both sides are numeric, as a number, so "5" also matches "05" or "5.0" through Val. If
    ''' nothing matches, the current selection is left unchanged. Every item is cast to
    ''' cls_ComboItem, so an item of another type raises an exception, which is caught and reported.
    ''' </summary>
    Public Shared Sub SetSelectedItem(ByVal cmbCombo As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox, ByVal sHiddenValue As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try

            For Each oEntry As LANTAVIA.Entities.cls_ComboItem In cmbCombo.Properties.Items

                ' Exact string equality is tested first; the numeric comparison applies only when
                ' both strings pass IsNumeric.
                If oEntry.HiddenValue = sHiddenValue _
                OrElse (IsNumeric(sHiddenValue) AndAlso IsNumeric(oEntry.HiddenValue) AndAlso Val(oEntry.HiddenValue) = Val(sHiddenValue)) _
                Then
                    cmbCombo.SelectedItem = oEntry
                    Exit For
                End If

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#Region "Grid Functions"

    ''' <summary>
    ''' Fills the line-number column of the grid's current row with CurrentRowIndex + 1 (row index 4
    ''' gets 5), but only when that cell is still empty, so an existing number is never overwritten.
    ''' </summary>
    Public Shared Sub SetLineNo(ByRef grdGrid As LANTAVIAGrid.XtraDBGrid,
                                ByVal sColMappingName As String,
                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                ByRef bisLoading As Boolean)

        Try

            ' A blank column name means the grid has no line-number column, so there is nothing to
            ' do.
            If sColMappingName.Trim() = "" Then Exit Sub

            With grdGrid

                ' bisLoading is ByRef, so it is the caller's own flag that is raised for the
                ' duration of the write and then restored to whatever it was before, not simply
                ' set back to False.
                Dim bSaveLoading As Boolean = bisLoading

                If .Item(.CurrentRowIndex, .ColIndex(sColMappingName)).ToString() = "" Then
                    bisLoading = True
                    .Item(.CurrentRowIndex, .ColIndex(sColMappingName)) = (.CurrentRowIndex + 1)
                    bisLoading = bSaveLoading
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Opens an empty row at the grid's current position by appending a row to the underlying
    ''' DataView and shifting every later row down one place. Returns True only when the position
    ''' check passes and no exception occurs. The grid's DataSource must be a DataView, otherwise
    ''' the cast fails and the error is reported.
    ''' </summary>
    Public Shared Function InsertRow(ByRef grdGrid As LANTAVIAGrid.XtraDBGrid,
                                     ByVal sColMappingName As String,
                                     ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bReturnVal As Boolean = False

        Try

            Dim dtvDataView As DataView = CType(grdGrid.DataSource, DataView)

            Dim iCount As Integer = dtvDataView.Count

            ' The current position may equal Count, which means inserting at the end; a position
            ' past that returns False and changes nothing.
            If grdGrid.CurrentRowIndex <= iCount Then

                Dim iCurrentPos As Integer = grdGrid.CurrentRowIndex

                dtvDataView.AddNew()
                ' The appended row is committed immediately, so the shifting loop below works on
                ' an ordinary row rather than a pending edit.
                dtvDataView.Table.AcceptChanges()

                Dim iRow As Integer
                Dim iCol As Integer

                With grdGrid
                    ' Rows are copied from the bottom up so that no row is overwritten before it
                    ' has been copied. For example, with Count 3 and current row 1, the loop runs
                    ' for iRow 3 and 2: row 3 takes row 2's values, row 2 takes row 1's values,
                    ' and row 1 is then cleared.
                    For iRow = iCount To iCurrentPos + 1 Step -1

                        For iCol = 0 To .Columns_Count - 1
                            .Item(iRow, iCol) = .Item(iRow - 1, iCol)
                        Next

                        If sColMappingName <> "" Then
                            .Item(iRow, .ColIndex(sColMappingName)) = (iRow + 1)
                        End If

                    Next

                    '---- Clear out the new row ----
                    For iCol = 0 To .Columns_Count - 1

                        ' The blank value is chosen from the runtime type of the cell's current
                        ' value rather than the column's declared type, so a cell holding DBNull
                        ' falls through to Case Else.
                        Select Case .Item(iCurrentPos, iCol).GetType
                            '---- Text ----
                            Case GetType(System.Byte),
                                 GetType(System.String),
                                 GetType(System.Char)

                                .Item(iCurrentPos, iCol) = ""

                                '--- Numeric ----'
                            Case GetType(Boolean),
                                 GetType(System.Decimal),
                                 GetType(System.Double),
                                 GetType(System.Int32),
                                 GetType(System.Int64),
                                 GetType(System.SByte),
                                 GetType(System.Int16),
                                 GetType(System.Single),
                                 GetType(System.UInt32),
                                 GetType(System.UInt64),
                                 GetType(System.UInt16)

                                ' Numeric and Boolean cells are reset to 0, which becomes False
                                ' for a Boolean cell.
                                .Item(iCurrentPos, iCol) = 0

                            Case Else
                                ' Assigning Nothing can be rejected by some cells, so that failure
                                ' is swallowed and the cell keeps its copied value.
                                Try
                                    .Item(iCurrentPos, iCol) = Nothing
                                Catch ex As Exception
                                    '---- Nothing Doesnt Work ----'
                                End Try

                        End Select

                    Next

                End With

                bReturnVal = True

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnVal

    End Function

    ''' <summary>
    ''' Does the same insert as the grid overload, but works directly on a DataView at position
    ''' iNewRow, so it can be used without a grid. Unlike the grid version, it also commits the
    ''' table once more after clearing the new row.
    ''' </summary>
    Public Shared Function InsertRow(ByRef dtvDataView As DataView,
                                     ByVal iNewRow As Integer,
                                     ByVal sColMappingName As String,
                                     ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bReturnVal As Boolean = False

        Try

            Dim iCount As Integer = dtvDataView.Count

            ' iNewRow may equal Count to append at the end; a larger value returns False without
            ' adding a row.
            If iNewRow <= iCount Then

                With dtvDataView
                    .AddNew()
                    .Table.AcceptChanges()

                    Dim iRow As Integer
                    Dim iCol As Integer

                    ' Copies bottom-up from the new last row down to iNewRow + 1, each row taking
                    ' the values of the row above it, exactly as in the grid overload.
                    For iRow = iCount To iNewRow + 1 Step -1

                        For iCol = 0 To .Table.Columns.Count - 1
                            .Item(iRow)(iCol) = .Item(iRow - 1)(iCol)
                        Next

                        If sColMappingName <> "" Then
                            ' The line-number column is addressed by name here, so the name must
                            ' be a real column of the view's table.
                            .Item(iRow)(sColMappingName) = (iRow + 1)
                        End If

                    Next

                    '---- Clear out the new row ----
                    For iCol = 0 To .Table.Columns.Count - 1

                        Select Case .Item(iNewRow)(iCol).GetType
                            '---- Text ----
                            Case GetType(System.Byte),
                                 GetType(System.String),
                                 GetType(System.Char)

                                .Item(iNewRow)(iCol) = ""

                                '--- Numeric ----'
                            Case GetType(Boolean),
                                 GetType(System.Decimal),
                                 GetType(System.Double),
                                 GetType(System.Int32),
                                 GetType(System.Int64),
                                 GetType(System.SByte),
                                 GetType(System.Int16),
                                 GetType(System.Single),
                                 GetType(System.UInt32),
                                 GetType(System.UInt64),
                                 GetType(System.UInt16)

                                .Item(iNewRow)(iCol) = 0

                            Case Else
                                Try
                                    .Item(iNewRow)(iCol) = Nothing
                                Catch ex As Exception
                                    '---- Nothing Doesnt Work ----'
                                End Try

                        End Select

                    Next

                    ' This second commit clears the pending changes left by the shifting and
                    ' clearing, so the table shows no row edits afterwards.
                    .Table.AcceptChanges()

                End With

                bReturnVal = True

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnVal

    End Function

#End Region

#Region "Get Field Details"

    ''' <summary>
    ''' Resolves one record of sTABLE_NAME from its ID, code or description and writes all three
    ''' values back through the ByRef parameters. It returns True only when exactly one row matches.
    ''' When multilingual mode is active, code and description come from the table_ML row for the
    ''' current language through a left join.
    ''' </summary>
    Public Shared Function GetDetail(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
                                     ByVal eSearch As AdvancedTextBox.eSearchField, ByVal sTABLE_NAME As String,
                                     ByVal sCODE_FIELD As String, ByVal sDESCRIPTION_FIELD As String,
                                     ByVal bIsML As Boolean, ByVal sMLParentID_Field As String,
                                     ByVal chlHandler As CentralHandlerLibrary.Handler,
                                     Optional ByVal sExtraCondition As String = "") As Boolean

        Dim bSuccess As Boolean = False

        Try

            Dim sSQL As String = ""

            '--- Create the connection variables
            Dim typConnection As New clsConnectionVars()

            '--- Set the Handler (Already Exists)
            typConnection.chlHandler = chlHandler

            '--- Set the Database Object
            typConnection.dbcConnector = chlHandler.DatabaseObject

            '--- Get Parameters
            typConnection.prmParameters = New ManageParameters.clsManageParameters
            typConnection.prmParameters.CentralHandler = chlHandler

            '--- Get Language Change
            If Not clsParamVar.GetFlag(typConnection, "SYS_PREFERENCES", LANTAVIA.Enums.ReturnTypes.Code, "LANGCOMBO", LANTAVIA.Enums.ReturnTypes.FlagField1, False) Then
                bIsML = False
            End If

            ' For code and description searches, the query is wrapped as SELECT TOP 2 * FROM (...)
            ' As [table], so that WHERE can filter on the aliased [Code] and [Description]
            ' columns. Fetching two rows is enough to tell a unique match from a duplicate one.
            If eSearch <> AdvancedTextBox.eSearchField.Field_ID Then
                sSQL &= " SELECT TOP 2 * FROM ("
            End If

            sSQL &= " SELECT "
            sSQL &= "  [" & sTABLE_NAME & "].[ID] "
            '--- Code and Description ----'
            If bIsML Then
                ' The expressions are aliased "Code" and "Description", which are the column names
                ' read back from the result below.
                sSQL &= ", " & GetSQL_MLField(chlHandler, sCODE_FIELD, sTABLE_NAME, sTABLE_NAME & "_ML", "Code")
                sSQL &= ", " & GetSQL_MLField(chlHandler, sDESCRIPTION_FIELD, sTABLE_NAME, sTABLE_NAME & "_ML", "Description")
            Else
                sSQL &= ", " & sCODE_FIELD & " AS [Code] "
                sSQL &= ", " & sDESCRIPTION_FIELD & " AS [Description] "
            End If
            sSQL &= " FROM [" & sTABLE_NAME & "] "

            '--- Are we ML ---'
            If bIsML Then
                sSQL &= " LEFT JOIN [" & sTABLE_NAME & "_ML] "
                sSQL &= " ON "
                sSQL &= " ("
                ' Each _ML row is tied to its parent through sMLParentID_Field and limited to the
                ' current language, so at most the rows for one language are joined.
                sSQL &= "   [" & sTABLE_NAME & "_ML].[" & sMLParentID_Field & "] = [" & sTABLE_NAME & "].[ID]"
                sSQL &= "   AND "
                sSQL &= "   [" & sTABLE_NAME & "_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
                sSQL &= " ) "
            End If

            If eSearch = AdvancedTextBox.eSearchField.Field_ID Then
                ' An ID search filters the base table directly and ignores sExtraCondition. lID is
                ' a Long, so it is inserted as a bare number.
                sSQL &= " WHERE [" & sTABLE_NAME & "].[ID] = " & lID
            Else

                sSQL &= " ) As [" & sTABLE_NAME & "] "

                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Field_Code
                        ' Search text is passed through Str2SQL before it is concatenated into the
                        ' query.
                        sSQL &= " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Field_Description
                        sSQL &= " [Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select

                ' The extra condition is inserted unchanged inside AND ( ... ) and is evaluated
                ' against the derived table, so it can refer to [Code], [Description] and [ID].
                If sExtraCondition.Trim() <> "" Then
                    sSQL &= " AND ( " & vbNewLine
                    sSQL &= sExtraCondition
                    sSQL &= " )" & vbNewLine
                End If

            End If

            ' Because the derived table carries the base table's name, [table].[ID] in this ORDER
            ' BY refers to the projected ID column.
            If eSearch = AdvancedTextBox.eSearchField.Field_Description Then
                '--- Default Sort on Desc ----'
                sSQL &= " ORDER BY [" & sTABLE_NAME & "].[ID] DESC"
            End If

            Dim dsSearchResult As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Dim eEmptyCheck As LANTAVIA.Enums.TrueFalseErrorType = chlHandler.DatabaseObject.DatasetIsEmpty(dsSearchResult)
            ' An error result is reported. An empty result leaves the ByRef values untouched and
            ' returns False.
            Select Case eEmptyCheck
                Case = LANTAVIA.Enums.TrueFalseErrorType.ErrorFlag
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                Case Else
                    If eEmptyCheck = LANTAVIA.Enums.TrueFalseErrorType.False Then
                        '---- Check the Count
                        If dsSearchResult.Tables(0).Rows.Count = 1 Then
                            sCode = dsSearchResult.Tables(0).Rows(0)("Code")
                            sDescription = dsSearchResult.Tables(0).Rows(0)("Description")
                            lID = dsSearchResult.Tables(0).Rows(0)("ID")
                            bSuccess = True
                        End If
                    End If
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

#End Region

#Region "Numbers"

    ''' <summary>
    ''' Rounds a value up to three decimal places. Math.Round is applied first, and when that
    ''' rounded down, half a unit of the last place is added before rounding again. For example,
    ''' 1.2341 rounds to 1.234, which is below the original, so 1.2346 is rounded to give 1.235.
    ''' Because of the catch, a failure returns 0.
    ''' </summary>
    Public Shared Function RoundNumberUp(ByVal decOrigNumber As Decimal, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Decimal

        RoundNumberUp = 0

        Try

            If Math.Round(decOrigNumber, 3) < decOrigNumber Then
                RoundNumberUp = Math.Round(decOrigNumber + 0.0005, 3)
            Else
                RoundNumberUp = Math.Round(decOrigNumber, 3)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Rounds a value toward positive infinity at iDecimalPlaces by adding one unit of the last
    ''' place whenever Math.Round went down. For example, 2.341 at 2 places gives 2.34 plus 0.01,
    ''' which is 2.35, and -2.346 gives -2.35 plus 0.01, which is -2.34. The result is 0 if an
    ''' exception is caught.
    ''' </summary>
    Public Shared Function RoundNumberUp(ByVal decOrigNumber As Decimal, ByVal iDecimalPlaces As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Decimal

        RoundNumberUp = 0

        Try

            Dim decTempNumber As Decimal = Math.Round(decOrigNumber, iDecimalPlaces)

            If decTempNumber < decOrigNumber Then
                RoundNumberUp = decTempNumber + (1 / (Math.Pow(10, iDecimalPlaces)))
            Else
                RoundNumberUp = decTempNumber
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Populate Report Criteria"

    Public Shared Sub PopulateReportCriteria(ByVal txtTest As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced, ByRef sAssignCode As String, ByRef sAssignDesc As String, ByRef sAssignTranslation As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try

            Dim sTestID As String = ""

            ' When the text box is empty, both outputs receive the ID of the TRANSLATIONS
            ' parameter whose code equals sAssignTranslation, rather than a code and a
            ' description.
            If txtTest.Text.Trim = "" Then

                sTestID = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.Code_EqualTo, sAssignTranslation, LANTAVIA.Enums.SearchParam_SortByTypes.Code)

                sAssignCode = sTestID
                sAssignDesc = sTestID

            Else

                ' Otherwise, the code and description already held by the advanced text box are
                ' copied out unchanged.
                sAssignCode = txtTest.Code
                sAssignDesc = txtTest.Description

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#Region "IsExistInTable"

    ''' <summary>
    ''' Reports whether a row exists in sTable whose first field equals sTest1 and whose second and
    ''' third fields also match when their test values are non-empty. On a match, the ID of the
    ''' first row found is stored in lExistID.
    ''' </summary>
    Public Shared Function IsExistInTable(ByVal sTable As String, ByVal sTable_ML As String,
                                          ByVal sField1 As String, ByVal sTest1 As String,
                                          ByVal sField2 As String, ByVal sTest2 As String,
                                          ByVal sField3 As String, ByVal sTest3 As String,
                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                          Optional ByRef lExistID As Long = 0) As Boolean

        Dim bExists As Boolean = False

        Try

            Dim sSQL As String = ""

            ' The column names are bracketed and compared against the derived table built by
            ' GetSQL_Table, so they can name multilingual columns that it aliased to their field
            ' names.
            sSQL = " WHERE [" & sField1 & "] = " & typConnection.dbcConnector.Str2SQL(sTest1)

            If sTest2.Length > 0 Then
                sSQL &= " AND [" & sField2 & "] = " & typConnection.dbcConnector.Str2SQL(sTest2)
            End If

            If sTest3.Length > 0 Then
                sSQL &= " AND [" & sField3 & "] = " & typConnection.dbcConnector.Str2SQL(sTest3)
            End If

            Dim sSearchSQL As String = clsCommonFunctions.GetSQL_Table(sTable, sField1, typConnection, sField2, sField3, sTable_ML, sSQL)

            Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSearchSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                ' A query error is reported, and the function still returns True.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Only the first row's ID is kept when several rows match.
                    lExistID = dtsDataSet.Tables(0).Rows(0)("ID")
                    Return True
            End Select

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return bExists

    End Function

    ''' <summary>
    ''' Builds SELECT * FROM ( SELECT [t].[ID], fields FROM [t] ... ) AS [t] followed by sCondition
    ''' appended unchanged, so the condition must begin with its own WHERE. For example, table
    ''' Colours with field Code in multilingual mode joins [Colours_ML] on [Colours_ML].[ColoursID]
    ''' = [Colours].[ID] for the current language.
    ''' </summary>
    Public Shared Function GetSQL_Table(sTable As String, sField1 As String,
                                        typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                        Optional sField2 As String = "",
                                        Optional sField3 As String = "",
                                        Optional sTable_ML As String = "",
                                        Optional sCondition As String = "") As String

        GetSQL_Table = ""

        Try

            GetSQL_Table = " SELECT * FROM ("
            GetSQL_Table &= " SELECT "

            GetSQL_Table &= " [" & sTable & "].[ID] "

            ' Only whether sTable_ML is blank matters here; the joined table is always named
            ' sTable & "_ML" and its link column is sTable & "ID".
            If sTable_ML.Trim.Length > 0 Then

                ' Each multilingual field expression is aliased to its own field name, so outer
                ' conditions can keep using the plain field names.
                GetSQL_Table &= ", " & GetSQL_MLField(typConnection, sField1, sTable, sTable & "_ML", sField1)
                If sField2.Length > 0 Then
                    GetSQL_Table &= ", " & GetSQL_MLField(typConnection, sField2, sTable, sTable & "_ML", sField2)
                End If
                If sField3.Length > 0 Then
                    GetSQL_Table &= ", " & GetSQL_MLField(typConnection, sField3, sTable, sTable & "_ML", sField3)
                End If

            Else

                GetSQL_Table &= ", [" & sTable & "].[" & sField1 & "]"
                If sField2.Length > 0 Then
                    GetSQL_Table &= ", [" & sTable & "].[" & sField2 & "]"
                End If
                If sField3.Length > 0 Then
                    GetSQL_Table &= ", [" & sTable & "].[" & sField3 & "]"
                End If

            End If

            GetSQL_Table &= " FROM [" & sTable & "] "

            '--- Apply Language Conditions --'
            If sTable_ML.Trim.Length > 0 Then
                GetSQL_Table &= " LEFT JOIN [" & sTable & "_ML] "

                GetSQL_Table &= " ON [" & sTable & "_ML].[" & sTable & "ID] = [" & sTable & "].[ID]"
                GetSQL_Table &= " AND [" & sTable & "_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            End If

            GetSQL_Table &= " ) AS [" & sTable & "] "

            GetSQL_Table &= sCondition

        Catch ex As Exception
            ' On failure, the returned text runs the LogCriticalError procedure with this method's
            ' name instead of the intended select.
            GetSQL_Table = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "GetControlByName"

    ''' <summary>
    ''' Returns the first direct child of the form whose Name equals sName, or Nothing when there is
    ''' none. Controls nested inside panels or group boxes are not searched, which is why the
    ''' overloads below take those containers directly.
    ''' </summary>
    Public Shared Function GetControlByName(ByVal sName As String, ByVal frmCurrentForm As Form, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Control

        Dim ctlReturnctrn As Control = Nothing

        Try

            For Each ctrCurrent As Control In frmCurrentForm.Controls
                If ctrCurrent.Name = sName Then
                    ctlReturnctrn = ctrCurrent
                    Exit For
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return ctlReturnctrn

    End Function

    ''' <summary>
    ''' Same first-match search as the form overload, limited to the direct children of a standard
    ''' GroupBox.
    ''' </summary>
    Public Shared Function GetControlByName(ByVal sName As String, ByVal grpBox As GroupBox, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Control

        Dim ctlReturnctrn As Control = Nothing

        Try

            For Each ctrCurrent As Control In grpBox.Controls
                If ctrCurrent.Name = sName Then
                    ctlReturnctrn = ctrCurrent
                    Exit For
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return ctlReturnctrn

    End Function

    ''' <summary>
    ''' Same first-match search, over the direct children of the custom DX group box.
    ''' </summary>
    Public Shared Function GetControlByName(ByVal sName As String, ByVal grpBox As LANTAVIA_DX_Controls.LANTAVIA_DX_Groupbox, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Control

        Dim ctlReturnctrn As Control = Nothing

        Try

            For Each ctrCurrent As Control In grpBox.Controls
                If ctrCurrent.Name = sName Then
                    ctlReturnctrn = ctrCurrent
                    Exit For
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return ctlReturnctrn

    End Function

    ''' <summary>
    ''' Same first-match search, over the direct children of the custom DX panel.
    ''' </summary>
    Public Shared Function GetControlByName(ByVal sName As String, ByVal pnlPanel As LANTAVIA_DX_Controls.LANTAVIA_DX_Panel, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Control

        Dim ctlReturnctrn As Control = Nothing

        Try

            For Each ctrCurrent As Control In pnlPanel.Controls
                If ctrCurrent.Name = sName Then
                    ctlReturnctrn = ctrCurrent
                    Exit For
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return ctlReturnctrn

    End Function

    ''' <summary>
    ''' Same first-match search, over the direct children of a standard Panel.
    ''' </summary>
    Public Shared Function GetControlByName(ByVal sName As String, ByVal pnlPanel As Panel, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Control

        Dim ctlReturnctrn As Control = Nothing

        Try

            For Each ctrCurrent As Control In pnlPanel.Controls
                If ctrCurrent.Name = sName Then
                    ctlReturnctrn = ctrCurrent
                    Exit For
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return ctlReturnctrn

    End Function

#End Region

#Region "Get Colour"

    ''' <summary>
    ''' Converts text of the form RGB(r,g,b) or a colour name into a Color. An empty name, or an
    ''' exception that is caught, reaches the end without a Return, so the result is the default
    ''' Color value.
    ''' </summary>
    Public Shared Function GetColour(ByVal sColourName As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As System.Drawing.Color

        Try

            If sColourName <> "" Then

                ' Text shorter than three characters makes Substring throw; that exception is
                ' caught and reported.
                If sColourName.Substring(0, 3).ToUpper() = "RGB" Then

                    ' Substring(4) removes "RGB(" and the closing bracket is stripped from the
                    ' third part. For example, "RGB(12,34,56)" gives 12, 34 and 56. Components
                    ' outside 0–255 make FromArgb throw, and that exception is reported.
                    Dim sArray As String() = sColourName.Substring(4).Split(",")

                    Dim iR As Short = Short.Parse(sArray(0))
                    Dim iG As Integer = Short.Parse(sArray(1))

                    sArray(2) = sArray(2).Replace(")", "")
                    Dim iB As Integer = Short.Parse(sArray(2))

                    Return System.Drawing.Color.FromArgb(iR, iG, iB)

                Else

                    Try
                        Return System.Drawing.Color.FromName(sColourName)
                    Catch ex As Exception
                        '---- Just use back style ----'
                    End Try

                End If

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Picks black or white text for a background using the weighted brightness 0.299R + 0.587G +
    ''' 0.114B scaled to the range 0–1. Above 0.5 the result is black, otherwise white. For example,
    ''' white (255,255,255) gives 1 and therefore black, while navy (0,0,128) gives about 0.057 and
    ''' therefore white. White is also returned on error.
    ''' </summary>
    Public Shared Function GetContrastColor(ByVal colBackground As System.Drawing.Color, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As System.Drawing.Color

        Try

            Dim ReadingContrast = (0.299 * colBackground.R + 0.587 * colBackground.G + 0.114 * colBackground.B) / 255

            If 1 - ReadingContrast < 0.5 Then Return System.Drawing.Color.Black Else Return System.Drawing.Color.White

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return System.Drawing.Color.White
        End Try

    End Function

    ''' <summary>
    ''' Reads the colour text from TextField1 of the LANTAVIA_SYSTEM_COLOUR parameter with code
    ''' sParamCode. It falls back to sDefaultColour when that text is empty, then converts the
    ''' result with gcmlFunction.GetColour. A caught exception ends without a Return, which yields
    ''' the default Color.
    ''' </summary>
    Public Shared Function GetLANTAVIASystemColour(ByVal sParamCode As String, ByVal sDefaultColour As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As System.Drawing.Color

        Try

            Dim sParamHidden As String = ""

            sParamHidden = typConnection.prmParameters.GetParamClass("LANTAVIA_SYSTEM_COLOUR", LANTAVIA.Enums.SearchParam_SortByTypes.Code, sParamCode).TextField1

            If sParamHidden = "" Then
                sParamHidden = sDefaultColour
            End If

            Return gcmlFunction.GetColour(sParamHidden)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

End Class
