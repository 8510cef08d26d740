' Gathers shared helpers for forms and SQL text: checking a date range, bringing a control's tab
' pages forward and focusing it, running an advanced-search listing with exact-match shortcuts,
' building SQL that returns the next auto-number or next integer key, building a multilingual
' column expression, and filling list controls. The auto-number path starts from the AUTO_NUMBER
' parameter row in GenerateNumber, which hands its fields to GetSQL_GenerateNumber and returns SQL
' text for the caller to execute. GenerateNumber_InAdvance runs that SQL itself. GenerateNumber
' also writes a padded minimum number into the shared field _sMinNumber, and
' GenerateNumber_InAdvance reads it right after its own call, so no other GenerateNumber call may
' come between the two. Every catch block reports to the connection's handler, and most SQL
' builders then return an EXEC LogCriticalError statement in place of their query.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities.clsEntityVars
Imports LANTAVIA.DatabaseConnector
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary.General
Imports LANTAVIA_DX_Controls
Imports System.Reflection
Imports CommonLibrary
Imports System.Text.RegularExpressions
Imports DevExpress.XtraEditors.Controls
Imports LANTAVIA.Entities
Imports ManageParameters
Partial Public Class clsCommonFunctions

    ''' <summary>
    ''' Returns False and shows the "stdInvalidRange" message, filled with the two label texts, when
    ''' the start is after the end. Equal dates pass. An exception also returns False after it is
    ''' reported.
    ''' </summary>
    Public Shared Function ValidateDateRange(ByVal dteStart As Date, ByVal dteEnd As Date, ByVal sFromLblText As String,
                                                ByVal sToLblText As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            ' The comparison is strict, so a range of a single day, such as 5 to 5, counts as
            ' valid.
            If dteStart > dteEnd Then
                typConnection.chlHandler.MLMsg_Handler(
                        "stdInvalidRange",
                        MsgBoxStyle.Exclamation,
                        New String() {sFromLblText, sToLblText}
                    )
                ValidateDateRange = False
                Exit Function
            End If

            ValidateDateRange = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ValidateDateRange = False
        End Try

    End Function

    ''' <summary>
    ''' Set Tab Control Parent and Focus, 
    ''' </summary>
    ''' <param name="ctlControl"></param>
    ''' <param name="typConnection"></param>
    Public Shared Sub SetControlFocus(ByVal ctlControl As System.Windows.Forms.Control, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim ctlCurrent As Control
            Dim tpgCurrent As TabPage = Nothing
            Dim dxTab As LANTAVIA_DX_TabPage = Nothing

            ' Walks outward from the control's parent to the form. A TabControl is always reached
            ' just after the TabPage that holds the control, so each tab level, nested ones
            ' included, gets the page on the path. The loop needs the control to sit on a Form;
            ' otherwise ctlCurrent becomes Nothing, the next .Parent call throws, and the catch
            ' reports it.
            ctlCurrent = ctlControl.Parent
            Do While Not TypeOf ctlCurrent Is Form
                If TypeOf ctlCurrent Is TabPage Then
                    tpgCurrent = ctlCurrent
                End If
                If TypeOf ctlCurrent Is LANTAVIA_DX_TabPage Then
                    dxTab = ctlCurrent
                End If
                If TypeOf ctlCurrent Is TabControl Then
                    ' tpgCurrent holds the page last seen below this TabControl, which is the page
                    ' containing the control at this nesting level.
                    DirectCast(ctlCurrent, TabControl).SelectedTab = tpgCurrent
                End If
                If TypeOf ctlCurrent Is LANTAVIA_DX_Tab Then
                    ' Does the same for the custom DX tab types, using the page kept in dxTab.
                    DirectCast(ctlCurrent, LANTAVIA_DX_Tab).SelectedTab = dxTab
                End If
                ctlCurrent = ctlCurrent.Parent
            Loop
            ' Focus comes last because a control on a hidden tab page cannot take focus until its
            ' page is selected.
            ctlControl.Focus()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Check for Exact Match
    ''' </summary>
    ''' <param name="bAlwaysBrowse">True or False</param>
    ''' <param name="frm">Form to call</param>
    Public Shared Sub IsExactMatch(ByVal bAlwaysBrowse As Boolean, ByVal frm As AdvancedSearch.Listing, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        ' Unless browsing is forced, tries an exact-match listing first and then a broader one,
        ' and auto-selects whenever exactly one row comes back. The dialog opens only if the
        ' form's ID is still below 1, which the code treats as no selection made.
        Try
            If Not bAlwaysBrowse Then
                frm.ExactMatch = True
                frm.ListData()
                If frm.dgListing.Rows_Count = 1 Then
                    frm.dgListing.Select(0)
                    frm.SelectRow()
                Else
                    ' Two or more exact matches, or none, fall back to a non-exact listing. It too
                    ' auto-selects only on exactly one row.
                    frm.ExactMatch = False
                    frm.ListData()
                    If frm.dgListing.Rows_Count = 1 Then
                        frm.dgListing.Select(0)
                        frm.SelectRow()
                    End If
                End If
            End If
            ' When bAlwaysBrowse is True, neither listing above ran, so the data is loaded here
            ' before the dialog is shown.
            If Not frm.HasListed Then
                frm.ListData()
            End If

            If frm.ID < 1 Then
                frm.ShowDialog()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Reads TextField3 of the AUTO_NUMBER parameter with this code, the same field GenerateNumber
    ''' uses as its default prefix. On an exception the function returns Nothing.
    ''' </summary>
    Public Shared Function GetPrefixForAutoNumber(ByVal typConnection As IConnectionVars,
                                                   ByVal sAutoNumber As String) As String
        Try
            Dim enParam As cls_Param
            enParam = clsParamVar.GetClass(typConnection,
                                            "AUTO_NUMBER",
                                            ReturnTypes.Code,
                                            sAutoNumber,
                                            False)
            GetPrefixForAutoNumber = enParam.TextField3
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns SQL text, not the number itself. The AUTO_NUMBER parameter row supplies the series
    ''' width (NumField1), the starting number (NumField2), the table (TextField1), the field
    ''' (TextField2), the prefix (TextField3) and the suffix (TextField4). An override argument
    ''' replaces the prefix or suffix only when it is non-empty. A positive iOrideStartingNo is also
    ''' written back to the parameter row.
    ''' </summary>
    Public Shared Function GenerateNumber(ByVal typConnection As IConnectionVars,
                                          ByVal sAutoNumber As String,
                                          Optional ByVal sOridePrefix As String = "",
                                          Optional ByVal sOrideSuffix As String = "",
                                          Optional ByVal bLockRecord As Boolean = False,
                                          Optional ByVal sSQL_ExtraCondition As String = "",
                                          Optional ByVal iOrideStartingNo As Integer = 0,
                                          Optional ByVal bUseCheckDigit As Boolean = False) As String
        Try
            GenerateNumber = ""
            Dim sPrefix As String = ""
            Dim sSuffix As String = ""
            Dim sSQL_Create As String = ""
            Dim dbConnector As IDatabaseInterface = typConnection.dbcConnector
            Dim chlTempHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler

            Dim enParam As cls_Param
            Dim iLength As Integer = 0
            'Get AUTO_NUMBER parameter
            enParam = clsParamVar.GetClass(typConnection,
                                           "AUTO_NUMBER",
                                           ReturnTypes.Code,
                                           sAutoNumber,
                                           False)
            ' NumField1 is the width of the numeric series. It sets the padding of _sMinNumber
            ' below and the length passed to GetSQL_GenerateNumber.
            iLength = enParam.NumField1

            ' In VB a True Boolean converts to -1, so this test passes exactly when bLockRecord is
            ' True. The update rewrites NumField1 with its own value, touching the parameter row
            ' through ExecTransaction without changing any data.
            If bLockRecord < 0 Then
                sSQL_Create = "UPDATE Param SET NumField1 = NumField1 WHERE ID = " & enParam.ID
                dbConnector.ExecTransaction(sSQL_Create)
            End If

            'Get Prefix
            If sOridePrefix.Length > 0 Then
                sPrefix = sOridePrefix
            Else
                sPrefix = enParam.TextField3
            End If

            ' Reloads the parameter fresh, then stores the override as the new starting number if
            ' it differs, so the override persists for later calls that pass none.
            If iOrideStartingNo > 0 Then

                enParam = ManageParameters.clsParam.GetParam(enParam.ID, enParam.Param, chlTempHandler)

                If Not enParam.NumField2 = iOrideStartingNo Then
                    enParam.NumField2 = iOrideStartingNo
                    sSQL_Create = "UPDATE Param SET NumField2 = " & iOrideStartingNo & " WHERE ID = " & enParam.ID
                    dbConnector.ExecSQL(sSQL_Create)
                    enParam.NumField2 = iOrideStartingNo
                End If
            End If

            'Get Suffix
            If sOrideSuffix.Length > 0 Then
                sSuffix = sOrideSuffix
            Else
                sSuffix = enParam.TextField4
            End If

            'Build the minimum number from the starting number
            _sMinNumber = ("0000000000000000" & iOrideStartingNo.ToString())

            'Add formatting - ensure length is equal to iLength, add leading zeros if required
            While _sMinNumber.Length < iLength
                ' Pads further only when the series width is more than the 17 characters already
                ' built, which are 16 zeros plus the number.
                _sMinNumber = "0" & _sMinNumber
            End While
            'Trim length of series
            _sMinNumber = _sMinNumber.Substring(_sMinNumber.Length - iLength, iLength)
            'Concatenate prefix, series and suffix
            _sMinNumber = sPrefix & _sMinNumber & sSuffix

            ' _sMinNumber is now prefix + the starting number, zero-padded and cut to iLength
            ' digits, + suffix. For example, prefix "INV", width 6 and override 42 give
            ' "INV000042". With no override it is "INV000000". GenerateNumber_InAdvance reads this
            ' field afterwards.
            GenerateNumber = GetSQL_GenerateNumber(enParam.NumField2, enParam.TextField1, enParam.TextField2, typConnection,
                                             CInt(enParam.NumField1), sPrefix, sSuffix, sSQL_ExtraCondition, bUseCheckDigit)

        Catch ex As Exception
            ' The returned text is meant to be executed, so on failure the caller runs this
            ' logging statement instead of the number query.
            GenerateNumber = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same as the overload above, with the first two arguments swapped. It forwards everything
    ''' unchanged.
    ''' </summary>
    Public Shared Function GenerateNumber(ByVal sAutoNumber As String,
                                          ByVal typConnection As IConnectionVars,
                                          Optional ByVal sOridePrefix As String = "",
                                          Optional ByVal sOrideSuffix As String = "",
                                          Optional ByVal bLockRecord As Boolean = False,
                                          Optional ByVal sSQL_ExtraCondition As String = "",
                                          Optional ByVal iOrideStartingNo As Integer = 0,
                                          Optional ByVal bUseCheckDigit As Boolean = False) As String
        Try
            GenerateNumber = GenerateNumber(typConnection, sAutoNumber, sOridePrefix, sOrideSuffix, bLockRecord, sSQL_ExtraCondition, iOrideStartingNo, bUseCheckDigit)
        Catch ex As Exception
            GenerateNumber = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Executes the auto-number SQL itself and returns the number string, or "" when the query
    ''' fails or returns no row. bUseCheckDigit is not passed, so the pattern never expects a check
    ''' digit here.
    ''' </summary>
    Public Shared Function GenerateNumber_InAdvance(ByVal sAutoNumber As String,
                                                     ByVal typConnection As IConnectionVars,
                                                     Optional ByVal sOridePrefix As String = "",
                                                     Optional ByVal sOrideSuffix As String = "",
                                                     Optional ByVal bLockRecord As Boolean = False,
                                                     Optional ByVal sSQL_ExtraCondition As String = "",
                                                     Optional ByVal iOrideStartingNo As Integer = 0) As String
        Dim sSQL As String = ""
        Dim sNextNumber As String = ""
        Try
            ' With no override, the starting number becomes the stored NumField2 + 1.
            ' GenerateNumber then writes that value back to the parameter row, so each call
            ' advances the stored starting number by one.
            If iOrideStartingNo = 0 Then
                iOrideStartingNo = ManageParameters.clsParam.GetParam(" WHERE Param = " & typConnection.dbcConnector.Str2SQL("AUTO_NUMBER") &
                                                      " AND Code = " & typConnection.dbcConnector.Str2SQL(sAutoNumber),
                                                      typConnection.chlHandler).NumField2 + 1
            End If

            ' This call also sets _sMinNumber, which the comparison below depends on.
            sSQL = GenerateNumber(typConnection, sAutoNumber, sOridePrefix, sOrideSuffix, bLockRecord, sSQL_ExtraCondition, iOrideStartingNo)
            Dim ds As DataSet
            ds = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return ""
                Case TrueFalseErrorType.True
                    Return ""
                Case TrueFalseErrorType.False
                    sNextNumber = ds.Tables(0).Rows(0).Item(0)
                    ' Uses an ordinal string comparison, which works because both values share the
                    ' same prefix, width and suffix. For example, if the table's highest is
                    ' INV000010, the query gives INV000011, but with a minimum of INV000042 the
                    ' result is INV000042.
                    If sNextNumber < _sMinNumber Then sNextNumber = _sMinNumber
            End Select
            Return sNextNumber
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sNextNumber
    End Function


    ''' <summary>
    ''' Get the SQL statement required for generating numbers for a given table
    ''' </summary>
    Public Shared Function GetSQL_GenerateNumber(ByVal lStartingNo As Long, ByVal sTableName As String, ByVal sFieldName As String,
                                                    ByVal typConnection As IConnectionVars,
                                                    Optional ByVal iNumberLength As Integer = 8,
                                                    Optional ByVal sPrefix As String = "",
                                                    Optional ByVal sSuffix As String = "",
                                                    Optional ByVal sSQL_ExtraCondition As String = "",
                                                    Optional ByVal bUseCheckDigit As Boolean = False) As String
        ' Builds one SQL Server SELECT that returns prefix + next series value + suffix. The inner
        ' query takes the MAX of the field over values matching a LIKE pattern of the exact shape.
        ' The middle query cuts out the digits after the prefix. The outer query adds 1 and pads
        ' back to iNumberLength. Because MAX compares strings, the fixed-width pattern is what
        ' keeps that ordering numeric.
        Try
            'SQL to get last no - SQL Server
            Dim sSQL As String = ""
            Dim sPaddedZeros As String = ""
            Dim sLikeString As String = ""
            Dim iCount As Integer

            ' The pattern is the literal prefix, one [0-9] per digit, an optional single-character
            ' "_" for a check digit, then the literal suffix. For example, "INV", width 4 and no
            ' suffix give INV[0-9][0-9][0-9][0-9].
            sLikeString = sPrefix

            'This is for padding by zeros, not padding everytimes
            For iCount = 1 To iNumberLength
                sPaddedZeros = sPaddedZeros & "0"
                sLikeString = sLikeString & "[0-9]"
            Next

            ' The check digit only widens the match. SUBSTRING below takes just the digits, so the
            ' number returned carries no check digit.
            If bUseCheckDigit Then
                sLikeString = sLikeString & "_"
            End If

            sLikeString = sLikeString & sSuffix

            sSQL = " SELECT " & vbCrLf
            sSQL = sSQL & "   " & typConnection.dbcConnector.Str2SQL(sPrefix) & vbCrLf
            sSQL = sSQL & "   + RIGHT ( " & typConnection.dbcConnector.Str2SQL(sPaddedZeros)
            sSQL = sSQL & "   + CAST (" & vbCrLf
            sSQL = sSQL & "         CAST (" & vbCrLf
            ' When no row matches, MAX is NULL and the result is lStartingNo - 1 + 1, so it equals
            ' the starting number. For example, a start of 1 with width 6 gives INV000001.
            sSQL = sSQL & "             CASE WHEN [MaxNo] IS NULL THEN " & vbCrLf
            sSQL = sSQL & "                 " & lStartingNo - 1 & vbCrLf
            sSQL = sSQL & "             ELSE " & vbCrLf
            sSQL = sSQL & "                 [MaxNo] " & vbCrLf
            sSQL = sSQL & "             END " & vbCrLf
            sSQL = sSQL & "         AS BIGINT"
            sSQL = sSQL & "         ) + 1 " & vbCrLf
            ' VARCHAR allows one more digit than the width. RIGHT then keeps the last
            ' iNumberLength characters of zeros + value, so with width 6, 41 + 1 becomes 000042.
            ' 999999 + 1 becomes 000000, because the leading 1 is cut off.
            sSQL = sSQL & "     AS VARCHAR(" & sPaddedZeros.Length + 1 & ") "
            sSQL = sSQL & "   ) , " & sPaddedZeros.Length & " ) + " &
                  typConnection.dbcConnector.Str2SQL(sSuffix) & vbCrLf

            sSQL = sSQL & " FROM " & vbCrLf
            sSQL = sSQL & "    ( " & vbCrLf
            ' The series starts right after the prefix, so with "INV" it starts at position 4. For
            ' example, INV000041 yields 000041.
            sSQL = sSQL & "       SELECT SUBSTRING([MaxNo]," & sPrefix.Length + 1 & "," & sPaddedZeros.Length & ") AS [MaxNo] " & vbCrLf
            sSQL = sSQL & "     FROM "
            sSQL = sSQL & "     ( " & vbCrLf
            sSQL = sSQL & "         SELECT MAX([" & sFieldName & "]) AS [MaxNo] " & vbCrLf
            sSQL = sSQL & "         FROM   [" & sTableName & "] " & vbCrLf
            sSQL = sSQL & "         WHERE  [" & sFieldName & "] LIKE " &
                            typConnection.dbcConnector.Str2SQL(sLikeString) & vbCrLf
            ' This text follows the LIKE predicate directly, so it must open with a connective
            ' such as AND, or be empty.
            sSQL = sSQL & "                 " & sSQL_ExtraCondition & vbCrLf
            sSQL = sSQL & "     ) [TempTable]" & vbCrLf
            sSQL = sSQL & "    ) AS MainTable " & vbCrLf

            Return sSQL

        Catch ex As Exception
            GetSQL_GenerateNumber = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Returns SQL for the next integer key: the MAX of the field + 1, or 1 when the table or
    ''' filtered set is empty. The result column is named NextNumber.
    ''' </summary>
    Public Shared Function GetSQL_GetNextNumber(ByVal sTableName As String, ByVal sFieldName As String,
                                                ByVal typConnection As IConnectionVars,
                                                Optional ByVal sWhere_Condition As String = "") As String
        Try
            'SQL to get last no - SQL Server
            Dim sSQL As String = ""
            sSQL = " SELECT " & vbCrLf
            sSQL = sSQL & "   CAST (" & vbCrLf
            sSQL = sSQL & "         CASE WHEN [MaxNo] IS NULL THEN " & vbCrLf
            sSQL = sSQL & "           0 " & vbCrLf
            sSQL = sSQL & "         ELSE " & vbCrLf
            sSQL = sSQL & "           [MaxNo] " & vbCrLf
            sSQL = sSQL & "         END " & vbCrLf
            sSQL = sSQL & "   AS BIGINT "
            sSQL = sSQL & "   ) + 1 " & vbCrLf
            sSQL = sSQL & "   AS [NextNumber] "
            sSQL = sSQL & " FROM " & vbCrLf
            sSQL = sSQL & "     ( " & vbCrLf
            sSQL = sSQL & "         SELECT MAX([" & sFieldName & "]) AS [MaxNo] " &
                                vbCrLf
            sSQL = sSQL & "         FROM   [" & sTableName & "] " & vbCrLf
            ' Appended right after the FROM clause, so a filter must carry its own WHERE keyword.
            sSQL = sSQL & "     " & sWhere_Condition
            sSQL = sSQL & "     ) [TempTable]" & vbCrLf

            Return sSQL

        Catch ex As Exception
            GetSQL_GetNextNumber = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Linear search that returns the position within the view, which reflects its sort and filter,
    ''' not the table row index. It returns -1 for a Nothing view, a view with no table, no match,
    ''' or an exception.
    ''' </summary>
    Public Shared Function GetDataviewRowIndex(ByVal dtvDataview As DataView, ByVal sFieldName As String,
                                               ByVal lFieldValue As Long,
                                               ByVal typConnection As IConnectionVars) As Integer
        GetDataviewRowIndex = -1
        Try
            If IsNothing(dtvDataview) Then Exit Function
            With dtvDataview
                If IsNothing(.Table) Then Exit Function
                For iRow As Integer = 0 To .Count - 1
                    ' The first matching row wins, so with duplicate values the lower view
                    ' position is returned.
                    If .Item(iRow)(sFieldName) = lFieldValue Then
                        GetDataviewRowIndex = iRow
                        Exit Function
                    End If
                Next
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Builds a connection object around the handler, its database object and a new parameter
    ''' manager, then delegates to the overload below. On an exception the function returns Nothing.
    ''' </summary>
    Public Shared Function GetSQL_MLField(ByVal chlHandler As CentralHandlerLibrary.IHandler, ByVal sFieldName As String,
                                          ByVal sDefaultTable As String, ByVal sMLTable As String,
                                          Optional ByVal sFieldAlias As String = "") As String
        Try
            Dim clsConnection As New clsConnectionVars
            clsConnection.chlHandler = chlHandler
            clsConnection.dbcConnector = chlHandler.DatabaseObject
            clsConnection.prmParameters = New ManageParameters.clsManageParameters
            clsConnection.prmParameters.CentralHandler = chlHandler
            GetSQL_MLField = GetSQL_MLField(CType(clsConnection, IConnectionVars), sFieldName, sDefaultTable, sMLTable, sFieldAlias)
        Catch ex As Exception
            chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Returns a column expression for a SELECT list. If the SYS_PREFERENCES LANGCOMBO flag is off,
    ''' it is just the default table's column. Otherwise it picks the multilingual table's column,
    ''' falling back to the default table when that row is missing. A Nothing connector returns "".
    ''' </summary>
    Public Shared Function GetSQL_MLField(ByVal typConnection As IConnectionVars, ByVal sFieldName As String,
                                          ByVal sDefaultTable As String, ByVal sMLTable As String,
                                          Optional ByVal sFieldAlias As String = "") As String
        GetSQL_MLField = ""
        Try
            Dim dbConnector As IDatabaseInterface = typConnection.dbcConnector
            Dim chlTempHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler
            Dim sAlias As String = ""

            If IsNothing(dbConnector) Then Exit Function

            If sFieldAlias.Length > 0 Then
                sAlias = " AS [" & sFieldAlias & "] "
            End If

            ' FlagField1 of the SYS_PREFERENCES/LANGCOMBO parameter switches the multilingual
            ' lookup on or off.
            If Not clsParamVar.GetFlag(typConnection, "SYS_PREFERENCES", ReturnTypes.Code, "LANGCOMBO", ReturnTypes.FlagField1, False) Then
                GetSQL_MLField = "[" & sDefaultTable & "].[" & sFieldName & "] " & sAlias
                Exit Function
            End If

            Dim sIf As String = ""
            Dim sThen As String = ""
            Dim sElse As String = ""
            Dim sEnd As String = ""

            ' Access has no CASE, so IIF(cond, a, b) is built instead. The four pieces let one
            ' template below serve both syntaxes.
            Select Case dbConnector.GetDatabaseType()
                Case "Access"
                    sIf = "IIF("
                    sThen = ","
                    sElse = ","
                    sEnd = ")"
                Case "SQL Server"
                    sIf = "CASE WHEN"
                    sThen = " THEN "
                    sElse = " ELSE "
                    sEnd = "END"
            End Select

            ' Relies on the caller's query joining sMLTable so that a missing translation leaves
            ' its ID NULL. On SQL Server with alias Name this reads: CASE WHEN [ML].ID IS NULL
            ' THEN [Def].[Name] ELSE [ML].[Name] END AS [Name].
            GetSQL_MLField = " " & sIf & " [" & sMLTable & "].ID IS NULL " & sThen & vbCrLf
            GetSQL_MLField = GetSQL_MLField & "   [" & sDefaultTable & "].[" & sFieldName & "] " & vbCrLf
            GetSQL_MLField = GetSQL_MLField & " " & sElse & vbCrLf
            GetSQL_MLField = GetSQL_MLField & "   [" & sMLTable & "].[" & sFieldName & "] " & vbCrLf
            GetSQL_MLField = GetSQL_MLField & " " & sEnd & vbCrLf
            GetSQL_MLField = GetSQL_MLField & sAlias
        Catch ex As Exception
            GetSQL_MLField = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Fills a DX combobox from any object list by reflection, matching property names
    ''' case-insensitively to the display and ID field names. An item is added only when both values
    ''' are non-empty strings.
    ''' </summary>
    Public Shared Sub PopulateList(Of T)(cmbCombo As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox, ByVal lstItems As List(Of T),
                                         ByVal sDisplayField As String, ByVal sIDField As String,
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim objValue As String = String.Empty
            Dim objKey As String = String.Empty
            cmbCombo.Items.Clear()
            For Each objItem As T In lstItems
                ' Reads every public property of each item's runtime type, so subclasses in the
                ' list expose their own properties too.
                Dim properties() As PropertyInfo = objItem.GetType().GetProperties()
                For Each p As PropertyInfo In properties
                    If p.Name.ToLower() = sDisplayField.ToLower() Then
                        objValue = p.GetValue(objItem)
                    End If
                    If p.Name.ToLower() = sIDField.ToLower() Then
                        objKey = p.GetValue(objItem)
                    End If
                Next
                If Not String.IsNullOrEmpty(objValue) AndAlso Not String.IsNullOrEmpty(objKey) Then
                    cmbCombo.Items.Add(New cls_ComboItem(objValue, objKey))
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub PopulateList(cmbCombo As LANTAVIA_DX_Controls.LANTAVIA_DX_CheckedListBox, ByVal dtvDataView As DataView,
                                         ByVal sDisplayField As String, ByVal sIDField As String,
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            cmbCombo.Items.Clear()
            For Each view As DataRowView In dtvDataView
                ' Each checked-list item keeps the whole DataRowView as its value and shows the
                ' display field's text.
                Dim controlItem As New CheckedListBoxItem(view, view(sDisplayField).ToString())
                cmbCombo.Items.Add(controlItem)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub PopulateList(cmbCombo As System.Windows.Forms.ComboBox, ByVal dtvDataView As DataView,
                                         ByVal sDisplayField As String, ByVal sIDField As String,
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            cmbCombo.Items.Clear()
            For CI As Integer = 0 To dtvDataView.Count - 1
                ' Adds the DataRowView objects themselves. DisplayMember and ValueMember then
                ' resolve sDisplayField and sIDField against each row.
                cmbCombo.Items.Add(dtvDataView(CI))
            Next
            cmbCombo.DisplayMember = sDisplayField
            cmbCombo.ValueMember = sIDField
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub PopulateList(cmbCombo As LANTAVIA_DX_Controls.LANTAVIA_DX_LookupEdit, ByVal dtvDataView As DataView,
                                         ByVal sDisplayField As String, ByVal sIDField As String,
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            ' Binds to the view's underlying table, so the view's RowFilter and Sort do not shape
            ' what the editor lists.
            cmbCombo.Properties.DataSource = dtvDataView.Table()
            cmbCombo.DisplayMember = sDisplayField
            cmbCombo.ValueMember = sIDField
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    Public Shared Sub PopulateList(cmbCombo As LANTAVIA_DX_Controls.LANTAVIA_DX_Combobox, ByVal dtvDataView As DataView,
                                         ByVal sDisplayField As String, ByVal sIDField As String,
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            cmbCombo.Items.Clear()
            For CI As Integer = 0 To dtvDataView.Count - 1
                ' CStr on a DBNull field throws, so a row with a null display or ID value ends the
                ' fill at that row through the catch.
                cmbCombo.Items.Add(New cls_ComboItem(CStr(dtvDataView(CI)(sDisplayField)), CStr(dtvDataView(CI)(sIDField))))
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub PopulateList(lstCheckList As System.Windows.Forms.CheckedListBox, ByVal dtvDataView As DataView,
                                         ByVal sDisplayField As String, ByVal sIDField As String,
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            lstCheckList.Items.Clear()
            For CI As Integer = 0 To dtvDataView.Count - 1
                ' Like the WinForms ComboBox overload: rows are added whole, and the member names
                ' pick the shown text and value.
                lstCheckList.Items.Add(dtvDataView(CI))
            Next
            lstCheckList.DisplayMember = sDisplayField
            lstCheckList.ValueMember = sIDField
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the named parameter's rows, applies the row filter and sort, then fills the checked
    ''' list through the DataView overload. By default Code is shown and NumField1 is the value.
    ''' </summary>
    Public Shared Sub PopulateList(ByVal sParamName As String, chkCheckedListbox As System.Windows.Forms.CheckedListBox,
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                        Optional ByVal sRowFilter As String = "",
                                        Optional ByVal sSort As String = "Numfield1",
                                        Optional ByVal sIDField As String = "NumField1",
                                        Optional ByVal sCodeField As String = "Code")
        Try
            Dim dtvDataView As DataView
            ' RowFilter and Sort are set on this view before filling, so only the filtered rows
            ' are added, in sorted order.
            dtvDataView = typConnection.prmParameters.GetParamDataView(sParamName, True, True)
            dtvDataView.RowFilter = sRowFilter
            dtvDataView.Sort = sSort
            PopulateList(chkCheckedListbox, dtvDataView,
                         sCodeField, sIDField, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Does the same as above for the DX checked list. That overload keeps each whole row as the
    ''' item value, so sIDField has no effect on it.
    ''' </summary>
    Public Shared Sub PopulateList(ByVal sParamName As String, chkCheckedListbox As LANTAVIA_DX_CheckedListBox,
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                        Optional ByVal sRowFilter As String = "",
                                        Optional ByVal sSort As String = "Numfield1",
                                        Optional ByVal sIDField As String = "NumField1",
                                        Optional ByVal sCodeField As String = "Code")
        Try
            Dim dtvDataView As DataView
            dtvDataView = typConnection.prmParameters.GetParamDataView(sParamName, True, True)
            dtvDataView.RowFilter = sRowFilter
            dtvDataView.Sort = sSort
            PopulateList(chkCheckedListbox, dtvDataView,
                         sCodeField, sIDField, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
