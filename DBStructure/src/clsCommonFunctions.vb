' Shared helper routines for WinForms screens: dialog placement, the database server's clock,
' record-lock checks and acquisition, DataRow field comparison, grid row reading and selection,
' totals of checked grid rows, SQL WHERE fragments built from checked lists and text boxes, and
' mapping of assorted values onto Enums.YesNoType. Each public method catches its own exceptions,
' reports them through typConnection.chlHandler.Err_Handler and then returns a default value
' instead of rethrowing. The lock path runs PopulateRecordLock, then clsRecordLock.CheckLock, then
' clsRecordLock.LockRecord. The SQL path has BuildSQLStatusList make a comma list, which
' GetSQLStatus or BuildSQLStatusListWithInClause wrap in a clause;
' GenerateListOfConditionsWithAnds then joins those clauses and drops the blank ones.
Imports System.Text.RegularExpressions
Imports LANTAVIA

Partial Public Class clsCommonFunctions


#Region "Common Structures, Constants And Enumerations"

    ''' <summary>
    ''' Character class matching any character outside printable ASCII (space to tilde), outside
    ''' U+0100 to U+FFFE, and other than LF, CR or tab, so Latin-1 characters U+007F to U+00FF also
    ''' count as matches.
    ''' </summary>
    Private Const BAD_CHAR_REGEX As String = "[^\u0020-\u007E\u0100-\uFFFE\u000A\u000D\u0009]"


#End Region

#Region "Common Variables"

    Private Shared _sMinNumber As String = ""
    Private Shared _typWMSGenDefaults As clsDefaultValueVar

    'Tooltips for transaction capture date and user
    Private Shared _sLastUpdatedTooltip As String = String.Empty
    Private Shared _sLastUpdatedOnlyTooltip As String = String.Empty
    Private Shared _sLastUpdatedEnteredOnlyTooltip As String = String.Empty

#End Region

#Region "Common Functions"

    ''' <summary>
    ''' X is half the parent's width minus half the child's, shifted by the gap between the parent
    ''' form's width and the container's width; Y centres on the parent form's height. Example:
    ''' container 800 wide, form 820 by 600, child 400 by 300 gives (400-200+20, 300-150) = (220,
    ''' 150). On error the point stays (0, 0).
    ''' </summary>
    Public Shared Function GetCentreLocationForDialogBoxOnParent(ByVal typParent As Windows.Forms.ContainerControl, ByVal typChild As Windows.Forms.ContainerControl, ByVal typConnection As Interfaces.IConnectionVars) As Drawing.Point

        Dim p As New Drawing.Point

        Try
            p = New Drawing.Point(CInt((0.5 * typParent.Width) - (0.5 * typChild.Width) + (typParent.ParentForm.Width - typParent.Width)), CInt((0.5 * typParent.ParentForm.Height) - (0.5 * typChild.Height)))

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return p

    End Function

    Public Shared Function GetServerDate(ByVal typConnection As Interfaces.IConnectionVars) As Date

        ' Reads the time from the database server rather than the local machine; on error the
        ' function falls through and returns the default Date value.
        Try

            Return CDate(typConnection.dbcConnector.GetDataSet("SELECT GETDATE()").Tables(0).Rows(0).Item(0))

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Re-checks an already held lock with CheckLock's flag set to True; any result other than
    ''' True, including an error result, shows the stdNotLockedError message and returns False.
    ''' </summary>
    Public Shared Function StillHaveLock(ByVal typRecordLock As Entities.cls_RecordLock, ByVal typConnection As Interfaces.IConnectionVars) As Boolean

        Dim b As Boolean = False

        Try

            If clsRecordLock.CheckLock(typRecordLock, True, typConnection) <> Enums.TrueFalseErrorType.True Then

                typConnection.chlHandler.MLMsg_Handler("stdNotLockedError", MsgBoxStyle.Exclamation)

            Else

                b = True

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return b

    End Function

    ''' <summary>
    ''' Tests only, taking no lock: the lock entity is built with user 0, and True is returned only
    ''' when CheckLock reports exactly False, meaning nobody holds the record.
    ''' </summary>
    Public Shared Function CanObtainLock(ByVal lReferenceID As Long, ByVal sReferenceCode As String, ByVal lLockTypeID As Long, ByVal typConnection As Interfaces.IConnectionVars, Optional ByVal sLockType As String = "") As Boolean

        Dim b As Boolean = False
        Dim sName As String = ""

        Try

            Dim lock As Entities.cls_RecordLock
            lock = PopulateRecordLock(lReferenceID, lLockTypeID, sReferenceCode, typConnection, 0)
            ' sName is passed to CheckLock and then used as the message argument naming the lock's
            ' holder.
            b = clsRecordLock.CheckLock(lock, False, typConnection, sName) = Enums.TrueFalseErrorType.False

            If Not b Then

                ' With a lock type given, the fuller stdRecordLocked_2 message also shows the type
                ' and reference code; otherwise stdrecordlocked shows the holder's name alone.
                If sLockType <> "" Then

                    typConnection.chlHandler.MLMsg_Handler("stdRecordLocked_2", MsgBoxStyle.Exclamation, sLockType, sReferenceCode, sName)

                Else

                    typConnection.chlHandler.MLMsg_Handler("stdrecordlocked", MsgBoxStyle.Exclamation, sName)

                End If

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return b

    End Function

    Public Shared Function ObtainRecordLock(ByVal lReferenceID As Long, ByVal sReferenceCode As String, ByVal lUserID As Long, ByVal lLockTypeID As Long, ByVal typConnection As Interfaces.IConnectionVars) As Entities.cls_RecordLock

        Dim b As Boolean = False
        Dim sName As String = ""
        Dim typRecordLock As Entities.cls_RecordLock = Nothing

        Try
            typRecordLock = PopulateRecordLock(lReferenceID, lLockTypeID, sReferenceCode, typConnection, lUserID)
            ' b first records whether the record is free, then is overwritten by LockRecord's
            ' result, so it ends True only when both the check and the lock succeed.
            b = clsRecordLock.CheckLock(typRecordLock, False, typConnection, sName) = Enums.TrueFalseErrorType.False

            If b Then

                b = clsRecordLock.LockRecord(typRecordLock, typConnection)

            Else

                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, sName)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' On every failure path (locked by someone else, LockRecord returning False, or an
        ' exception) callers get a freshly constructed cls_RecordLock rather than the populated
        ' one, never Nothing.
        If Not b Then
            typRecordLock = New Entities.cls_RecordLock()
        End If

        Return typRecordLock

    End Function

    ''' <summary>
    ''' Fills a lock entity for CheckLock and LockRecord; WhenSet uses the local machine's clock via
    ''' Now, not GetServerDate.
    ''' </summary>
    Private Shared Function PopulateRecordLock(lReferenceID As Long, lLockTypeID As Long, sReference As String, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lUserID As Long = 0) As LANTAVIA.Entities.cls_RecordLock

        Dim typRecordLock As LANTAVIA.Entities.cls_RecordLock = New LANTAVIA.Entities.cls_RecordLock()

        Try

            typRecordLock.RefTypeID = lLockTypeID
            typRecordLock.ReferenceID = lReferenceID
            typRecordLock.UserID = lUserID
            typRecordLock.ReferenceCode = sReference
            typRecordLock.WhenSet = Now

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRecordLock

    End Function

    ''' <summary>
    ''' Compares the two arrays pairwise by index. Arrays of different lengths are never identical.
    ''' On the first differing pair the loop stops and writes that zero-based index into
    ''' lChangedRecordNumber, which otherwise keeps its incoming value. Example: three rows each
    ''' where only index 1 differs returns False with lChangedRecordNumber = 1.
    ''' </summary>
    Public Shared Function FieldsAreIdenticalMultiRow(ByVal dtrRow1() As DataRow, ByVal sColumn1 As String, ByVal dtrRow2() As DataRow, ByVal sColumn2 As String, ByVal typConnection As Interfaces.IConnectionVars, Optional ByRef lChangedRecordNumber As Long = 0) As Boolean

        Dim bIdentical As Boolean = False

        Try

            If dtrRow1.Length <> dtrRow2.Length Then

                bIdentical = False

            ElseIf dtrRow1.LongLength = 0 AndAlso dtrRow2.LongLength = 0 Then

                bIdentical = True

            Else

                For i As Integer = 0 To dtrRow1.Count - 1

                    bIdentical = FieldsAreIdentical(dtrRow1(i), sColumn1, dtrRow2(i), sColumn2, typConnection)
                    If Not bIdentical Then

                        lChangedRecordNumber = i

                        Exit For

                    End If

                Next i

            End If

        Catch ex As Exception

            ' Resetting here means an exception partway through the loop cannot leave an earlier
            ' True result behind.
            bIdentical = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bIdentical

    End Function

    Public Shared Function FieldsAreIdentical(ByVal dtrRow1 As DataRow, ByVal sColumn1 As String, ByVal dtrRow2 As DataRow, ByVal sColumn2 As String, ByVal typConnection As Interfaces.IConnectionVars) As Boolean

        Dim bIdentical As Boolean = False

        Try

            ' DBNull cannot be compared with =, so null cells are handled first: both null counts
            ' as identical, exactly one null as different.
            If IsDBNull(dtrRow1.Item(sColumn1)) OrElse IsDBNull(dtrRow2.Item(sColumn2)) Then
                bIdentical = IsDBNull(dtrRow1.Item(sColumn1)) AndAlso IsDBNull(dtrRow2.Item(sColumn2))
            Else
                ' Compares the two Object values with the VB = operator; an exception here is
                ' reported and the result stays False.
                bIdentical = dtrRow1.Item(sColumn1) = dtrRow2.Item(sColumn2)
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bIdentical

    End Function

    ''' <summary>
    ''' Selects from the whole DataTable behind the grid's data source, so only sFilter and sSort
    ''' decide which rows come back and in what order. An empty filter returns every row; on error
    ''' the result is an empty array.
    ''' </summary>
    Public Shared Function GetArrayOfDataRowsFromXtraDBGridView(ByRef gdvView As LANTAVIAGrid.XtraDBGridView, typConnection As Interfaces.IConnectionVars, Optional sFilter As String = "", Optional sSort As String = "") As Data.DataRow()

        Dim dtrValidData() As System.Data.DataRow = {}

        Try

            dtrValidData = CType(gdvView.DataController.DataSource.Table, DataTable).Select(sFilter, sSort)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return dtrValidData

    End Function

    ''' <summary>
    ''' Sums sToAddColumnName over rows whose checkbox column equals Enums.YesNoType.Yes and whose
    ''' ID is not DBNull, then formats the total with sFormat. Example: checked rows holding 10.5
    ''' and 4.25 give 14.75 before formatting. Returns 0 while the form has not finished loading.
    ''' </summary>
    Public Shared Function CalculateTotalForSelectedCheckboxes(ByVal bFormLoaded As Boolean, ByVal dgListing As LANTAVIAGrid.XtraDBGrid, ByVal sFormat As String, ByVal sCheckboxColumnName As String, ByVal sToAddColumnName As String, ByVal typConnection As Interfaces.IConnectionVars) As Decimal

        Dim dblValue As Decimal = 0

        Try

            If Not bFormLoaded Then Exit Try

            Dim dblTotal As Decimal = 0
            Dim dtvData As DataView = dgListing.DataSource
            For i As Integer = 0 To dtvData.Count - 1

                ' Rows with a null ID are skipped before the checkbox column is read.
                If (Not IsDBNull(dtvData.Item(i).Item("ID"))) AndAlso (dtvData.Item(i).Item(sCheckboxColumnName) = Enums.YesNoType.Yes) Then

                    dblTotal += gcmlFunction.GetValue(dtvData.Item(i).Item(sToAddColumnName).ToString, -1)

                End If

            Next

            dblValue = typConnection.mlpProcessor.FormatNumber(dblTotal, sFormat)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return dblValue

    End Function

    ''' <summary>
    ''' Clears the current selection first, so the view ends up with exactly the listed rows
    ''' selected. Each entry is a data-source row index, converted to a view row handle before
    ''' iOffSet is added.
    ''' </summary>
    Public Shared Sub SelectRowsByRowNumber(ByVal lstRowsToSelect As ArrayList, ByRef gdvView As LANTAVIAGrid.XtraDBGridView, typConnection As Interfaces.IConnectionVars, Optional iOffSet As Integer = 0)

        Try

            gdvView.ClearSelection()
            For Each iRow As Integer In lstRowsToSelect

                iRow = gdvView.GetRowHandle(iRow)
                ' Handles that land past the last visible row after the offset are skipped instead
                ' of raising an error.
                If (iRow + iOffSet) <= (gdvView.RowCount - 1) Then

                    gdvView.SelectRow(iRow + iOffSet)

                End If

            Next

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub


#Region "QUERY FILTER STATEMENT CREATION FUNCTIONS"

    ''' <summary>
    ''' Produces a bracketed column test such as " [s].[StatusID] IN(1, 3)" for checked items 1 and
    ''' 3. When nothing is checked it emits "=" followed by sNothingSelectValue (default -999), so
    ''' the clause is still valid SQL. Items are not passed through Str2SQL here.
    ''' </summary>
    Public Shared Function GetSQLStatus(ByVal checkedCollection As DevExpress.XtraEditors.BaseCheckedListBoxControl.CheckedItemCollection, ByVal sStatusTableAlias As String, ByVal sStatusTableColumnName As String, sCheckCollectionColumn As String, typConnection As Interfaces.IConnectionVars, Optional sNothingSelectValue As String = "-999") As String

        Dim sSQLString As String = String.Empty

        Try

            Dim sList As String = String.Empty
            sList = BuildSQLStatusList(checkedCollection, sCheckCollectionColumn, typConnection, False)

            If (sStatusTableAlias <> "") Then

                sSQLString = " [" & sStatusTableAlias & "].[" & sStatusTableColumnName & "] "

            Else

                sSQLString = " [" & sStatusTableColumnName & "] "

            End If

            If checkedCollection.Count > 0 Then
                sSQLString = sSQLString & "IN(" & sList & ")"
            Else
                sSQLString = sSQLString & "=" & sNothingSelectValue
            End If

        Catch ex As Exception

            ' On error an empty string is returned, which GenerateListOfConditionsWithAnds would
            ' drop.
            sSQLString = ""
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQLString

    End Function

    ''' <summary>
    ''' Same output as the DevExpress overload, for a bound WinForms CheckedListBox.
    ''' </summary>
    Public Shared Function GetSQLStatus(ByVal checkedCollection As System.Windows.Forms.CheckedListBox.CheckedItemCollection, ByVal sStatusTableAlias As String, ByVal sStatusTableColumnName As String, sCheckCollectionColumn As String, typConnection As Interfaces.IConnectionVars, Optional sNothingSelectValue As String = "-999") As String

        Dim sSQLString As String = String.Empty

        Try

            Dim sList As String = String.Empty
            sList = BuildSQLStatusList(checkedCollection, sCheckCollectionColumn, typConnection, False)

            If (sStatusTableAlias <> "") Then

                sSQLString = " [" & sStatusTableAlias & "].[" & sStatusTableColumnName & "] "

            Else

                sSQLString = " [" & sStatusTableColumnName & "] "

            End If

            If checkedCollection.Count > 0 Then
                sSQLString = sSQLString & "IN(" & sList & ")"
            Else
                sSQLString = sSQLString & "=" & sNothingSelectValue
            End If

        Catch ex As Exception

            sSQLString = ""
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQLString

    End Function

    ''' <summary>
    ''' Returns e.g. "StatusID IN ( 1, 2)", with the field name used unbracketed. Returns an empty
    ''' string when nothing is checked or the list build failed, so the condition disappears when
    ''' joined.
    ''' </summary>
    Public Shared Function BuildSQLStatusListWithInClause(ByVal checkedCollection As System.Windows.Forms.CheckedListBox.CheckedItemCollection, ByVal sCheckedCollectionField As String, sDataBaseFieldName As String, typConnection As Interfaces.IConnectionVars, Optional bSQLEncode As Boolean = False) As String

        Dim sByCauseSQLstring As String = String.Empty

        Try

            Dim sList As String = BuildSQLStatusList(checkedCollection, sCheckedCollectionField, typConnection, bSQLEncode)

            If sList <> "" Then
                sByCauseSQLstring = sByCauseSQLstring & sDataBaseFieldName & " IN ( " & sList & ")"
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sByCauseSQLstring

    End Function

    ''' <summary>
    ''' DevExpress counterpart of the WinForms overload above, with the same empty-string behaviour.
    ''' </summary>
    Public Shared Function BuildSQLStatusListWithInClause(ByVal checkedCollection As DevExpress.XtraEditors.BaseCheckedListBoxControl.CheckedItemCollection, ByVal sCheckedCollectionField As String, sDataBaseFieldName As String, typConnection As Interfaces.IConnectionVars, Optional bSQLEncode As Boolean = False) As String

        Dim sByCauseSQLstring As String = String.Empty

        Try

            Dim sList As String = BuildSQLStatusList(checkedCollection, sCheckedCollectionField, typConnection, bSQLEncode)

            If sList <> "" Then
                sByCauseSQLstring = sByCauseSQLstring & sDataBaseFieldName & " IN ( " & sList & ")"
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sByCauseSQLstring

    End Function

    ''' <summary>
    ''' Joins the sCheckedCollectionField value of each checked item with ", ", for example "1, 3".
    ''' With bSQLEncode each value first goes through the connector's Str2SQL. Any failure discards
    ''' the partial list and returns an empty string.
    ''' </summary>
    Public Shared Function BuildSQLStatusList(ByVal checkedCollection As DevExpress.XtraEditors.BaseCheckedListBoxControl.CheckedItemCollection, ByVal sCheckedCollectionField As String, typConnection As Interfaces.IConnectionVars, Optional bSQLEncode As Boolean = False) As String

        Dim sStatusList As String = String.Empty

        Try

            For Each checkedListBoxItem As DevExpress.XtraEditors.Controls.CheckedListBoxItem In checkedCollection

                If sStatusList <> "" Then
                    sStatusList = sStatusList & ", "
                End If

                ' Each item's Value is indexed by the field name, so the list's item values must
                ' be row-like objects that expose that field.
                Dim sItem As String = checkedListBoxItem.Value(sCheckedCollectionField)
                If bSQLEncode Then

                    sItem = typConnection.dbcConnector.Str2SQL(sItem)

                End If

                sStatusList = sStatusList & sItem

            Next

        Catch ex As Exception
            sStatusList = ""
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sStatusList

    End Function

    ''' <summary>
    ''' Each checked item is cast to DataRowView, so the CheckedListBox must be bound to data rows;
    ''' any other item type raises an exception, and the method then returns an empty string.
    ''' </summary>
    Public Shared Function BuildSQLStatusList(ByVal checkedCollection As System.Windows.Forms.CheckedListBox.CheckedItemCollection, ByVal sCheckedCollectionField As String, typConnection As Interfaces.IConnectionVars, Optional bSQLEncode As Boolean = False) As String

        Dim sStatusList As String = String.Empty

        Try

            For Each checkedListBoxItem As System.Data.DataRowView In checkedCollection

                If sStatusList <> "" Then
                    sStatusList = sStatusList & ", "
                End If

                Dim sItem As String = checkedListBoxItem.Item(sCheckedCollectionField)
                If bSQLEncode Then

                    sItem = typConnection.dbcConnector.Str2SQL(sItem)

                End If

                sStatusList = sStatusList & sItem

            Next

        Catch ex As Exception
            sStatusList = ""
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sStatusList

    End Function

    ''' <summary>
    ''' An ID of 0 means nothing is selected and yields an empty string; otherwise the result is,
    ''' for example, "CustomerID = 42" with the ID left unquoted.
    ''' </summary>
    Public Shared Function BuildSQLTextBoxCondition(ByVal txtTextBox As AdvancedTextBox.AdvancedTextBox, ByVal dbField As String, typConnection As Interfaces.IConnectionVars) As String

        Dim sSQL As String = String.Empty

        Try

            If txtTextBox.ID <> 0 Then
                sSQL = dbField & " = " & txtTextBox.ID
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Same rule as the AdvancedTextBox overload, for the DevExpress-based text box.
    ''' </summary>
    Public Shared Function BuildSQLTextBoxCondition(ByVal txtTextBox As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced, ByVal dbField As String, typConnection As Interfaces.IConnectionVars) As String

        Dim sSQL As String = String.Empty

        Try

            If txtTextBox.ID <> 0 Then
                sSQL = dbField & " = " & txtTextBox.ID
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Joins conditions with " AND ", leaving a trailing space. Example: {"a=1", "", "b IN (2)"}
    ''' gives "a=1 AND b IN (2) ". An empty or all-blank list gives an empty string.
    ''' </summary>
    Public Shared Function GenerateListOfConditionsWithAnds(ByVal lstConditions As List(Of String), typConnection As Interfaces.IConnectionVars) As String

        Dim sSQL As String = String.Empty

        Try

            ' Removes blank entries from the caller's own list, not from a copy, so the caller
            ' sees the list shrink.
            lstConditions.RemoveAll(AddressOf StringEqualsBlank)

            For i As Integer = 0 To lstConditions.Count - 1
                If (i <> 0) Then
                    sSQL = sSQL & " AND "
                End If
                sSQL = sSQL & lstConditions(i) & " "
            Next

        Catch ex As Exception
            sSQL = ""
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Predicate for RemoveAll. VB string comparison treats Nothing as equal to String.Empty, so
    ''' Nothing entries are removed as well.
    ''' </summary>
    Private Shared Function StringEqualsBlank(ByVal sString As String) As Boolean

        Dim bReturnValue As Boolean = True

        Try

            bReturnValue = (sString = String.Empty)

        Catch ex As Exception

        End Try

        Return bReturnValue

    End Function

#End Region


#Region "Column Layout Sort"

    ''' <summary>
    ''' Val takes the leading numeric part of sValue (non-numeric text gives 0), which is compared
    ''' with the number stored for the YESNO parameter's Yes entry. Anything that does not match,
    ''' and any error, gives No.
    ''' </summary>
    Public Shared Function DetermineYesNo(ByVal sValue As String, ByVal typConnection As Interfaces.IConnectionVars) As Enums.YesNoType


        Try
            If (Val(sValue) = clsParamVar.GetID(typConnection, "YESNO", Enums.YesNoType.Yes, Enums.ReturnTypes.NumField1, False)) Then
                Return Enums.YesNoType.Yes
            Else
                Return Enums.YesNoType.No
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Enums.YesNoType.No

    End Function

    Public Shared Function DetermineYesNoFromBoolean(ByVal bBooleanYesNo As Boolean, ByVal typConnection As Interfaces.IConnectionVars) As Enums.YesNoType

        Try
            If (bBooleanYesNo) Then
                Return Enums.YesNoType.Yes
            Else
                Return Enums.YesNoType.No
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Enums.YesNoType.No

    End Function

    ''' <summary>
    ''' Boolean form of DetermineYesNo; errors reported there still come back as No, and therefore
    ''' False.
    ''' </summary>
    Public Shared Function DetermineYesNoBoolean(ByVal sValue As String, ByVal typConnection As Interfaces.IConnectionVars) As Boolean

        Dim bReturnValue As Boolean = False

        Try

            bReturnValue = (DetermineYesNo(sValue, typConnection) = Enums.YesNoType.Yes)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function

    Public Shared Function DetermineYesNoFromInteger(ByVal iValue As Integer, ByVal typConnection As Interfaces.IConnectionVars) As Enums.YesNoType

        'create the return value
        Dim typValue As Enums.YesNoType = Enums.YesNoType.No


        'wrap this with error handling
        Try

            ' Only exactly 1 maps to Yes; 0, 2 and -1 all map to No.
            If iValue = 1 Then

                typValue = Enums.YesNoType.Yes

            Else

                typValue = Enums.YesNoType.No

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        'return the value
        Return typValue

    End Function

    ''' <summary>
    ''' Exact, case-sensitive match against "Yes", "Y", "True" and "1"; inputs such as "yes", "y" or
    ''' " Y" map to No, as does Nothing.
    ''' </summary>
    Public Shared Function DetermineYesNoFromString(ByVal sValue As String, ByVal typConnection As Interfaces.IConnectionVars) As Enums.YesNoType

        Try

            Dim sYesValues As New List(Of String) From {
                "Yes",
                "Y",
                "True",
                "1"
            }

            If Not sYesValues.Any(Function(sYesValue) sYesValue = sValue) Then
                Return Enums.YesNoType.No
            Else
                Return Enums.YesNoType.Yes
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Enums.YesNoType.No

    End Function

#End Region

#End Region

End Class
