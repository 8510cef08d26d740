' Reads every ExtraCharge row, with its code and description in the current language, once per
' database into a shared DataTable. Each lookup then filters that table in memory. GetCharge by ID
' builds an ID filter and passes it to the filter overload. That overload loads the table through
' GetOrAdd on the first call for a database, selects the matching rows ordered by ID, and copies
' the first one into a new cls_ExtraCharge. A failed load is not kept, so the next call tries
' again. Reset drops the tables of all databases.
Imports System.Collections.Concurrent

''' <summary>
''' The extra charge definitions (ExtraCharge) read once per database for pricing and kept until
''' Reset (clsTransportMainPricing resets it before each consignment is priced).
''' </summary>
Public Class clsTransportPricing_ExtraCharges_Cache

    ''' <summary>
    ''' Keyed by database name, and each table is shared by every caller for that database.
    ''' </summary>
    Private Shared _dicCharges As New ConcurrentDictionary(Of String, DataTable)

    Public Shared Sub Reset()
        _dicCharges.Clear()
    End Sub

    Public Shared Function GetCharge(ByVal lChargeID As Long, ByVal typConnection As IConnectionVars) As cls_ExtraCharge
        ' For example, ID 42 gives the filter "ID = 42".
        Return GetCharge("ID = " & lChargeID, typConnection)
    End Function

    ''' <summary>
    ''' The first charge matching the filter (DataView RowFilter syntax over the ExtraCharge
    ''' columns, e.g. "PricingCodePID = 5 AND Active = 1"); a new charge (ID 0) when none.
    ''' </summary>
    Public Shared Function GetCharge(ByVal sFilter As String, ByVal typConnection As IConnectionVars) As cls_ExtraCharge
        ' This empty charge is also what comes back when the load fails or an exception occurs.
        Dim typCharge As New cls_ExtraCharge
        Try
            Dim tblCharges As DataTable = _dicCharges.GetOrAdd(typConnection.dbcConnector.DatabaseName, Function(s) LoadCharges(typConnection))
            If tblCharges Is Nothing Then
                ' Removing the stored Nothing makes the next call try the load again instead of
                ' keeping the failure.
                _dicCharges.TryRemove(typConnection.dbcConnector.DatabaseName, Nothing)
                Return typCharge
            End If
            Dim drwRows() As DataRow
            ' Select runs under a lock on the shared table, so concurrent pricing calls never
            ' query it at the same time.
            SyncLock tblCharges
                ' Sorting by ID makes the first match the lowest ID, e.g. if charges 9 and 4 both
                ' match, charge 4 is returned.
                drwRows = tblCharges.Select(sFilter, "ID")
            End SyncLock
            If drwRows.Length > 0 Then
                Dim drwCharge As DataRow = drwRows(0)
                With typCharge
                    ' Val turns empty or non-numeric column text into 0.
                    .ID = Val(clsCommonFunctions.ColumnValue(drwCharge, "ID"))
                    .Code = clsCommonFunctions.ColumnValue(drwCharge, "Code")
                    .Description = clsCommonFunctions.ColumnValue(drwCharge, "Description")
                    .GLAccountID = Val(clsCommonFunctions.ColumnValue(drwCharge, "GLAccountID"))
                    .TypeID = Val(clsCommonFunctions.ColumnValue(drwCharge, "TypeID"))
                    .NonEditable = Val(clsCommonFunctions.ColumnValue(drwCharge, "NonEditable"))
                    .ApplyFuelLevy = Val(clsCommonFunctions.ColumnValue(drwCharge, "ApplyFuelLevy"))
                    .ApplyToMinimum = Val(clsCommonFunctions.ColumnValue(drwCharge, "ApplyToMinimum"))
                    .PricingCodePID = Val(clsCommonFunctions.ColumnValue(drwCharge, "PricingCodePID"))
                    .UseCostCentreFlag = Val(clsCommonFunctions.ColumnValue(drwCharge, "UseCostCentreFlag"))
                    .ManualServiceFlag = Val(clsCommonFunctions.ColumnValue(drwCharge, "ManualServiceFlag"))
                    .Active = Val(clsCommonFunctions.ColumnValue(drwCharge, "Active"))
                    .LastUpdatedUserID = Val(clsCommonFunctions.ColumnValue(drwCharge, "LastUpdatedUserID"))
                    ' LastUpdated is set only when the column has a value; otherwise the charge
                    ' keeps its default date.
                    If clsCommonFunctions.ColumnValue(drwCharge, "LastUpdated") <> "" Then .LastUpdated = CDate(drwCharge("LastUpdated"))
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCharge
    End Function

    ''' <summary>
    ''' Every charge with its code and description in the current language; Nothing on an error.
    ''' </summary>
    Private Shared Function LoadCharges(ByVal typConnection As IConnectionVars) As DataTable
        ' The LEFT JOIN keeps charges that have no translation for the language, and their
        ' description falls back to the base ExtraCharge column.
        Dim sSQL As String = "SELECT CHRG.[ID], CHRG.[GLAccountID], CHRG.[TypeID], CHRG.[LastUpdated], CHRG.[LastUpdatedUserID], CHRG.[NonEditable]" &
                             ", CHRG.[ApplyFuelLevy], CHRG.[ApplyToMinimum], CHRG.[PricingCodePID], CHRG.[UseCostCentreFlag], CHRG.[ManualServiceFlag], CHRG.[Active], " &
                             typConnection.chlHandler.GenerateMLFieldStatement("Code", "CHRG", "CHRG_ML", "Code") &
                             " ISNULL([CHRG_ML].[Description], [CHRG].[Description]) AS [Description] " &
                             " FROM [ExtraCharge] AS [CHRG] LEFT JOIN [ExtraCharge_ML] AS [CHRG_ML] ON CHRG.ID = CHRG_ML.ExtraChargeID" &
                             " AND CHRG_ML.LanguageID = @LanguageID"
        Dim dtsCharges As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@LanguageID", typConnection.chlHandler.Language.CurrentLanguageID}})
        ' Only an Error result counts as a failure; any other result returns the first table of
        ' the data set.
        If typConnection.dbcConnector.DatasetIsEmpty(dtsCharges) = TrueFalseErrorType.Error Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ' Returning Nothing makes GetCharge remove the cache entry.
            Return Nothing
        End If
        Return dtsCharges.Tables(0)
    End Function


End Class
