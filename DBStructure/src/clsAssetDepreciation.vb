' Builds SQL text for the AMS_Depreciation table, runs it through typConnection.dbcConnector, and
' maps the result rows into cls_AMS_Depreciation and cls_SumDepreciation objects. The GetSQL_
' functions only concatenate strings. The Insert, Update, Get and Check functions pass those
' strings to the connector and send every failure to typConnection.chlHandler.Err_Handler instead
' of throwing. The asset-based insert overload writes a depreciation row and an asset transaction
' row inside one database transaction. Rows with GLYearID 0 are written by the asset-based SQL
' builder and read by CheckAMS_HasInitialDepreciation, while the sum and existence queries filter
' them out unless a year is given.
Imports System.Data.DataRow

Imports CentralHandlerLibrary.CentralHandlerClass
Imports DBConnector.clsDBTasks
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Every member is Shared, so callers never create an instance; all connection, parameter and
''' error-handling state comes in through the IConnectionVars argument.
''' </summary>
Public Class clsAssetDepreciation

#Region "AMS_Depreciation"

    ''' <summary>
    ''' Copies one row (lRow, default the first) of the first table into a new object. An empty
    ''' dataset returns the object as constructed. A DBNull in any column other than the two dates,
    ''' or an lRow past the last row, throws inside the Try; the error is reported and the object
    ''' comes back only partly filled.
    ''' </summary>
    Public Shared Function Populate_AMS_Depreciation(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, _
            Optional ByVal lRow As Long = 0) As cls_AMS_Depreciation
        Populate_AMS_Depreciation = New cls_AMS_Depreciation
        Try
            ' DatasetIsEmpty answers with three states, so a failed query (Error) is reported
            ' separately from a query that simply returned no rows (True, left blank on purpose).
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        Populate_AMS_Depreciation.ID = CType(.Item("ID"), Long)
                        Populate_AMS_Depreciation.AssetID = CType(.Item("AssetID"), Long)
                        ' Only TranDate and DeprDate are tested for DBNull; when null they keep
                        ' whatever value the constructor gave them.
                        If IsDBNull(.Item("TranDate")) = False Then _
                            Populate_AMS_Depreciation.TranDate = CType(.Item("TranDate"), Date)
                        If IsDBNull(.Item("DeprDate")) = False Then _
                            Populate_AMS_Depreciation.DeprDate = CType(.Item("DeprDate"), Date)
                        Populate_AMS_Depreciation.GLYearID = CType(.Item("GLYearID"), Long)
                        Populate_AMS_Depreciation.GLPeriodID = CType(.Item("GLPeriodID"), Long)
                        Populate_AMS_Depreciation.BookDepr = CType(.Item("BookDepr"), Double)
                        ' The override and distributed flags are cast straight from the stored
                        ' numbers into YesNoType, matching the numeric form in which the SQL
                        ' builders below write them.
                        Populate_AMS_Depreciation.BookOverride = CType(.Item("BookOverride"), YesNoType)
                        Populate_AMS_Depreciation.TaxDepr = CType(.Item("TaxDepr"), Double)
                        Populate_AMS_Depreciation.TaxOverride = CType(.Item("TaxOverride"), YesNoType)
                        Populate_AMS_Depreciation.IsDistributed = CType(.Item("IsDistributed"), YesNoType)
                        Populate_AMS_Depreciation.UserID = CType(.Item("UserID"), Long)
                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the full-row UPDATE from GetSQL_Update_AMS_Depreciation as a single statement outside
    ''' any transaction, and returns True only when ExecSQL reports success.
    ''' </summary>
    Public Shared Function UpdateAMS_Depreciation(ByVal typAMS_Depreciation As cls_AMS_Depreciation, _
            ByVal typConnection As IConnectionVars) As Boolean
        UpdateAMS_Depreciation = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_AMS_Depreciation(typAMS_Depreciation, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                UpdateAMS_Depreciation = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one depreciation row on its own, with no transaction and no matching asset
    ''' transaction row; the overload below does both together.
    ''' </summary>
    Public Shared Function InsertAMS_Depreciation(ByVal typAMS_Depreciation As cls_AMS_Depreciation, _
            ByVal typConnection As IConnectionVars) As Boolean
        InsertAMS_Depreciation = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_AMS_Depreciation(typAMS_Depreciation, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                InsertAMS_Depreciation = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Writes the depreciation row and then an asset transaction row of the depreciation type as
    ''' one unit. The return value is carried from step to step, so a later step runs only if every
    ''' earlier one succeeded, and any failure ends in a rollback.
    ''' </summary>
    Public Shared Function InsertAMS_Depreciation(ByVal typAMS_Asset As cls_AMS_Asset, ByVal typAMS_Depreciation As cls_AMS_Depreciation, _
        ByVal typConnection As IConnectionVars) As Boolean
        InsertAMS_Depreciation = False
        Try
            Dim sSQL As String = ""
            Dim lTypeID As Long

            ' The transaction must be open before the first ExecTransaction call, because both
            ' inserts and the later commit or rollback act on it.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_AMS_Depreciation(typAMS_Depreciation, typConnection)
            InsertAMS_Depreciation = typConnection.dbcConnector.ExecTransaction(sSQL)
            If InsertAMS_Depreciation Then
                ' Looks up the transaction type ID from the ASSET_TRANSACTION_TYPE parameter list,
                ' matching the depreciation entry of eAssetTransactionType, before building the
                ' second insert.
                lTypeID = typConnection.prmParameters.GetParamID("ASSET_TRANSACTION_TYPE", SearchParam_Types.structID, _
                    eAssetTransactionType.Depreciation, SearchParam_SortByTypes.structorder)
                ' The transaction row is built from the asset object, not from the depreciation
                ' record, so the caller must pass an asset that matches
                ' typAMS_Depreciation.AssetID.
                sSQL = clsAssetTransaction.GetSQL_Insert_AMS_Transaction_by_Asset(typAMS_Asset, lTypeID, typConnection)
                InsertAMS_Depreciation = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If InsertAMS_Depreciation Then
                ' The commit result becomes the return value, so a commit that fails also reaches
                ' the rollback and error report below.
                InsertAMS_Depreciation = typConnection.dbcConnector.CommitTransaction()
            End If
            ' Reached when either insert or the commit fails; rolling back first discards the
            ' depreciation row that may already have been written.
            If Not InsertAMS_Depreciation Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the INSERT from a depreciation object. ID is not in the column list, so the new row's
    ''' ID comes from the table, not from .ID. Values are concatenated in the same order as the
    ''' column names, so adding a column means adding it in both lists at the same position.
    ''' </summary>
    Public Shared Function GetSQL_Insert_AMS_Depreciation(ByVal typAMS_Depreciation As cls_AMS_Depreciation, _
            ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_AMS_Depreciation = ""
        Try
            With typAMS_Depreciation
                GetSQL_Insert_AMS_Depreciation = " INSERT INTO [AMS_Depreciation] "
                GetSQL_Insert_AMS_Depreciation += " ( "
                GetSQL_Insert_AMS_Depreciation += "  [AssetID] "
                GetSQL_Insert_AMS_Depreciation += ", [TranDate] "
                GetSQL_Insert_AMS_Depreciation += ", [DeprDate] "
                GetSQL_Insert_AMS_Depreciation += ", [GLYearID] "
                GetSQL_Insert_AMS_Depreciation += ", [GLPeriodID] "
                GetSQL_Insert_AMS_Depreciation += ", [BookDepr] "
                GetSQL_Insert_AMS_Depreciation += ", [BookOverride] "
                GetSQL_Insert_AMS_Depreciation += ", [TaxDepr] "
                GetSQL_Insert_AMS_Depreciation += ", [TaxOverride] "
                GetSQL_Insert_AMS_Depreciation += ", [IsDistributed] "
                GetSQL_Insert_AMS_Depreciation += ", [UserID] "
                GetSQL_Insert_AMS_Depreciation += " ) "
                GetSQL_Insert_AMS_Depreciation += " VALUES "
                GetSQL_Insert_AMS_Depreciation += " ( "
                ' Numeric fields are concatenated as bare numbers and the YesNoType fields as
                ' their underlying numeric values, so no quoting is needed for them.
                GetSQL_Insert_AMS_Depreciation += "  " & .AssetID
                ' Dates go through Date2SQL so the connector supplies the literal form the
                ' database expects.
                GetSQL_Insert_AMS_Depreciation += ", " & typConnection.dbcConnector.Date2SQL(.TranDate)
                GetSQL_Insert_AMS_Depreciation += ", " & typConnection.dbcConnector.Date2SQL(.DeprDate)
                GetSQL_Insert_AMS_Depreciation += ", " & .GLYearID
                GetSQL_Insert_AMS_Depreciation += ", " & .GLPeriodID
                ' The invariant culture keeps the decimal point a dot: 1234.5 stays "1234.5",
                ' where a comma-decimal culture would give "1234,5" and split it into two SQL
                ' values.
                GetSQL_Insert_AMS_Depreciation += ", " & .BookDepr.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_AMS_Depreciation += ", " & .BookOverride
                GetSQL_Insert_AMS_Depreciation += ", " & .TaxDepr.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_AMS_Depreciation += ", " & .TaxOverride
                GetSQL_Insert_AMS_Depreciation += ", " & .IsDistributed
                GetSQL_Insert_AMS_Depreciation += ", " & .UserID
                GetSQL_Insert_AMS_Depreciation += " ) "
            End With
        Catch exError As Exception
            ' On an error the caller still gets executable SQL: a call to LogCriticalError naming
            ' this method, instead of a half-built INSERT.
            GetSQL_Insert_AMS_Depreciation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the opening depreciation row for an asset. GLYearID and GLPeriodID are written as 0,
    ''' so this is the row shape that CheckAMS_HasInitialDepreciation looks for and that
    ''' GetSQL_SumDepreciation and CheckAMS_HasDepreciation leave out.
    ''' </summary>
    Public Shared Function GetSQL_Insert_AMS_Depreciation(ByVal typAMS_Asset As cls_AMS_Asset, _
            ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_AMS_Depreciation = ""
        Try
            With typAMS_Asset
                GetSQL_Insert_AMS_Depreciation = " INSERT INTO [AMS_Depreciation] "
                GetSQL_Insert_AMS_Depreciation += " ( "
                GetSQL_Insert_AMS_Depreciation += "  [AssetID] "
                GetSQL_Insert_AMS_Depreciation += ", [TranDate] "
                GetSQL_Insert_AMS_Depreciation += ", [DeprDate] "
                GetSQL_Insert_AMS_Depreciation += ", [GLYearID] "
                GetSQL_Insert_AMS_Depreciation += ", [GLPeriodID] "
                GetSQL_Insert_AMS_Depreciation += ", [BookDepr] "
                GetSQL_Insert_AMS_Depreciation += ", [BookOverride] "
                GetSQL_Insert_AMS_Depreciation += ", [TaxDepr] "
                GetSQL_Insert_AMS_Depreciation += ", [TaxOverride] "
                GetSQL_Insert_AMS_Depreciation += ", [IsDistributed] "
                GetSQL_Insert_AMS_Depreciation += ", [UserID] "
                GetSQL_Insert_AMS_Depreciation += " ) "
                GetSQL_Insert_AMS_Depreciation += " VALUES "
                GetSQL_Insert_AMS_Depreciation += " ( "
                GetSQL_Insert_AMS_Depreciation += "  " & .ID
                ' TranDate is taken from the asset's LastUpdated and DeprDate from _LastDeprDate,
                ' not from any depreciation record.
                GetSQL_Insert_AMS_Depreciation += ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                GetSQL_Insert_AMS_Depreciation += ", " & typConnection.dbcConnector.Date2SQL(._LastDeprDate)
                GetSQL_Insert_AMS_Depreciation += ", 0 "
                GetSQL_Insert_AMS_Depreciation += ", 0 "
                GetSQL_Insert_AMS_Depreciation += ", " & .BookDeprInitial.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' BookOverride and TaxOverride are fixed at No and IsDistributed at Yes; CInt
                ' makes the enum's numeric value explicit in the SQL.
                GetSQL_Insert_AMS_Depreciation += ", " & CInt(YesNoType.No)
                GetSQL_Insert_AMS_Depreciation += ", " & .TaxDeprInitial.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_AMS_Depreciation += ", " & CInt(YesNoType.No)
                GetSQL_Insert_AMS_Depreciation += ", " & CInt(YesNoType.Yes)
                ' The user ID comes from the error handler's current user, not from a field on the
                ' asset.
                GetSQL_Insert_AMS_Depreciation += ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_AMS_Depreciation += " ) "
            End With
        Catch exError As Exception
            GetSQL_Insert_AMS_Depreciation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every column except ID from the object, so fields the caller did not load are
    ''' written back with their current in-memory values. Only the row whose ID equals .ID is
    ''' changed.
    ''' </summary>
    Shared Function GetSQL_Update_AMS_Depreciation(ByVal typAMS_Depreciation As cls_AMS_Depreciation, _
        ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_AMS_Depreciation = ""
        Try
            With typAMS_Depreciation
                GetSQL_Update_AMS_Depreciation = " UPDATE [AMS_Depreciation] "
                GetSQL_Update_AMS_Depreciation += " SET "
                GetSQL_Update_AMS_Depreciation += "  [AssetID] = " & .AssetID
                GetSQL_Update_AMS_Depreciation += ", [TranDate] = " & typConnection.dbcConnector.Date2SQL(.TranDate)
                GetSQL_Update_AMS_Depreciation += ", [DeprDate] = " & typConnection.dbcConnector.Date2SQL(.DeprDate)
                GetSQL_Update_AMS_Depreciation += ", [GLYearID] = " & .GLYearID
                GetSQL_Update_AMS_Depreciation += ", [GLPeriodID] = " & .GLPeriodID
                GetSQL_Update_AMS_Depreciation += ", [BookDepr] = " & .BookDepr.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_AMS_Depreciation += ", [BookOverride] = " & .BookOverride
                GetSQL_Update_AMS_Depreciation += ", [TaxDepr] = " & .TaxDepr.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_AMS_Depreciation += ", [TaxOverride] = " & .TaxOverride
                GetSQL_Update_AMS_Depreciation += ", [IsDistributed] = " & .IsDistributed
                GetSQL_Update_AMS_Depreciation += ", [UserID] = " & .UserID
                GetSQL_Update_AMS_Depreciation += " WHERE [ID] = " & .ID
            End With
        Catch exError As Exception
            GetSQL_Update_AMS_Depreciation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a single row by its ID. The string is only returned; the caller must run it, for
    ''' example inside its own transaction.
    ''' </summary>
    Shared Function GetSQL_Delete_AMS_Depreciation(ByVal lAssetDeprID As Long, _
            ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_AMS_Depreciation = ""
        Try
            GetSQL_Delete_AMS_Depreciation = " DELETE [AMS_Depreciation] "
            GetSQL_Delete_AMS_Depreciation += " WHERE "
            GetSQL_Delete_AMS_Depreciation += " [ID] = " & lAssetDeprID
        Catch exError As Exception
            GetSQL_Delete_AMS_Depreciation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended unchanged after the FROM clause, so it must begin with a space and
    ''' its own keyword, e.g. " WHERE [ID] = 5". When it is empty, the query returns every row.
    ''' </summary>
    Public Shared Function GetSQL_AMS_Depreciation(ByVal typConnection As IConnectionVars, _
            Optional ByVal sCondition As String = "") As String
        GetSQL_AMS_Depreciation = ""
        Try
            GetSQL_AMS_Depreciation = " SELECT "
            GetSQL_AMS_Depreciation += "  [ID] "
            GetSQL_AMS_Depreciation += ", [AssetID] "
            GetSQL_AMS_Depreciation += ", [TranDate] "
            GetSQL_AMS_Depreciation += ", [DeprDate] "
            GetSQL_AMS_Depreciation += ", [GLYearID] "
            GetSQL_AMS_Depreciation += ", [GLPeriodID] "
            GetSQL_AMS_Depreciation += ", [BookDepr] "
            GetSQL_AMS_Depreciation += ", [BookOverride] "
            GetSQL_AMS_Depreciation += ", [TaxDepr] "
            GetSQL_AMS_Depreciation += ", [TaxOverride] "
            GetSQL_AMS_Depreciation += ", [IsDistributed] "
            GetSQL_AMS_Depreciation += ", [UserID] "
            GetSQL_AMS_Depreciation += " FROM [AMS_Depreciation] "
            GetSQL_AMS_Depreciation += sCondition
        Catch exError As Exception
            GetSQL_AMS_Depreciation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sums book and tax depreciation and takes the latest DeprDate for one asset. With lAssetID 12
    ''' and lGLYearID 0 the filter reads "WHERE [AssetID] = 12 AND [GLYearID] &gt; 0"; with
    ''' lGLYearID 7 it reads "... AND [GLYearID] = 7".
    ''' </summary>
    Shared Function GetSQL_SumDepreciation(ByVal lAssetID As Long, ByVal typConnection As IConnectionVars, _
            Optional ByVal lGLYearID As Long = 0, Optional ByVal bIsDistributed As Boolean = False) As String
        GetSQL_SumDepreciation = ""
        Try
            GetSQL_SumDepreciation = " SELECT "
            GetSQL_SumDepreciation += "  Sum(BookDepr) as BookDeprTotal "
            GetSQL_SumDepreciation += ", Sum(TaxDepr) as TaxDeprTotal "
            GetSQL_SumDepreciation += ", Max(DeprDate) as LastDeprDate "
            GetSQL_SumDepreciation += " FROM [AMS_Depreciation] "
            GetSQL_SumDepreciation += " WHERE [AssetID] = " & lAssetID
            ' Zero means all years, but still excludes the GLYearID 0 opening rows.
            If lGLYearID = 0 Then
                GetSQL_SumDepreciation += " AND [GLYearID] > 0 "
            Else
                GetSQL_SumDepreciation += " AND [GLYearID] = " & lGLYearID
            End If
            ' False adds no filter at all, so distributed and undistributed rows are both summed;
            ' it does not restrict the sum to undistributed rows.
            If bIsDistributed Then
                GetSQL_SumDepreciation += " AND [IsDistributed] = " & YesNoType.Yes
            End If
        Catch exError As Exception
            GetSQL_SumDepreciation = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sets only the IsDistributed flag of one row. The trailing line break lets several of these
    ''' strings be appended one after another as separate statements.
    ''' </summary>
    Shared Function GetSQL_UpdateDepreciationDistributedFlag(ByVal lAMS_DepreciationID As Long, _
            ByVal ynValue As YesNoType, ByVal typConnection As IConnectionVars) As String
        GetSQL_UpdateDepreciationDistributedFlag = ""
        Try
            GetSQL_UpdateDepreciationDistributedFlag = " UPDATE [AMS_Depreciation] "
            GetSQL_UpdateDepreciationDistributedFlag += " SET "
            GetSQL_UpdateDepreciationDistributedFlag += "   [IsDistributed] = " & ynValue
            GetSQL_UpdateDepreciationDistributedFlag += " WHERE [ID] = " & lAMS_DepreciationID & vbNewLine
        Catch exError As Exception
            GetSQL_UpdateDepreciationDistributedFlag = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the clause overload with an ID filter, so a missing ID yields the same blank
    ''' object as an empty result.
    ''' </summary>
    Public Shared Function GetAMS_Depreciation(ByVal lAMS_DepreciationID As Long, _
            ByVal typConnection As IConnectionVars) As cls_AMS_Depreciation
        GetAMS_Depreciation = New cls_AMS_Depreciation
        Try
            GetAMS_Depreciation = GetAMS_Depreciation(" WHERE [ID] = " & lAMS_DepreciationID, typConnection)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' If several rows match the clause, only the first is returned, because
    ''' Populate_AMS_Depreciation reads row 0. If none match, the object comes back as constructed.
    ''' </summary>
    Public Shared Function GetAMS_Depreciation(ByVal sSearchClause As String, _
            ByVal typConnection As IConnectionVars) As cls_AMS_Depreciation
        GetAMS_Depreciation = New cls_AMS_Depreciation
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_AMS_Depreciation(typConnection, sSearchClause)
            GetAMS_Depreciation = Populate_AMS_Depreciation(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the asset already has at least one non-opening depreciation row dated on
    ''' or after dteDeprDate. TOP 1 is enough because only the presence of a row matters; a query
    ''' error is reported and returns False.
    ''' </summary>
    Public Shared Function CheckAMS_HasDepreciation(ByVal lAssetID As Long, ByVal dteDeprDate As Date, ByVal typConnection As IConnectionVars) As Boolean
        CheckAMS_HasDepreciation = False
        Try
            Dim sSQL As String = ""
            Dim dtsRecordset As DataSet

            sSQL = "  SELECT TOP 1 ID FROM AMS_Depreciation "
            sSQL += " WHERE AssetID = " & lAssetID
            sSQL += " AND DeprDate >= " & typConnection.dbcConnector.Date2SQL(dteDeprDate)
            sSQL += " AND GLYearID > 0 "
            dtsRecordset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRecordset)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    CheckAMS_HasDepreciation = True
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Fetches the asset's opening row (GLYearID 0). When none exists, the object comes back as
    ''' constructed; Get_AMS_SumDepreciation decides whether one exists by testing for an ID above
    ''' zero.
    ''' </summary>
    Public Shared Function CheckAMS_HasInitialDepreciation(ByVal lAssetID As Long, ByVal typConnection As IConnectionVars) As cls_AMS_Depreciation
        Try
            CheckAMS_HasInitialDepreciation = GetAMS_Depreciation(" WHERE AssetID = " & lAssetID _
                    & " AND GLYearID = 0 ", typConnection)
        Catch exError As Exception
            CheckAMS_HasInitialDepreciation = New cls_AMS_Depreciation
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the accumulated book and tax depreciation and the last depreciation date for an
    ''' asset, optionally for one GL year. For a specific year it may also add the asset's
    ''' prior-year amounts, as traced below.
    ''' </summary>
    Public Shared Function Get_AMS_SumDepreciation(ByVal typAsset As cls_AMS_Asset, _
            ByVal typConnection As IConnectionVars, Optional ByVal lGLYearID As Long = 0) As cls_SumDepreciation
        Get_AMS_SumDepreciation = New cls_SumDepreciation
        Try
            Dim sSQL As String = ""
            ' typNextPeriod is filled by GetGLPeriodID below; it stays unused when no specific
            ' year is requested.
            Dim typNextPeriod As New cls_FMS_GL_Calendar

            sSQL = GetSQL_SumDepreciation(typAsset.ID, typConnection, lGLYearID)
            Get_AMS_SumDepreciation = Populate_SumDepreciation(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            ' The adjustment applies only when a year is requested and the caller has already
            ' loaded typAsset._InitialDepr with an opening row that has a positive ID.
            If lGLYearID > 0 AndAlso typAsset._InitialDepr.ID > 0 Then
                ' Finds the fiscal period for the day after the opening DeprDate, checked against
                ' the FA status. For example, an opening DeprDate of 31 Dec gives 1 Jan, and if
                ' that period belongs to year lGLYearID, the YTD figures carried on the asset are
                ' added to the year's totals.
                clsGL_CalendarFunction.GetGLPeriodID(typAsset._InitialDepr.DeprDate.AddDays(1), typNextPeriod, False, typConnection, eGLPeriodStatusField.FA_Status)
                If typNextPeriod.YearID = lGLYearID Then
                    'Add the prior year depreciation
                    With Get_AMS_SumDepreciation
                        .BookDeprAccum += typAsset.BookDeprYTDInitial
                        .TaxDeprAccum += typAsset.TaxDeprYTDInitial
                    End With
                End If
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reads the single aggregate row produced by GetSQL_SumDepreciation. An aggregate without
    ''' GROUP BY returns one row even when nothing matches, with every column NULL. In that case
    ''' LastDeprDate is NULL and all three fields stay as constructed.
    ''' </summary>
    Public Shared Function Populate_SumDepreciation(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, _
            Optional ByVal lRow As Long = 0) As cls_SumDepreciation
        Populate_SumDepreciation = New cls_SumDepreciation
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' LastDeprDate is tested instead of each sum, because Max over no rows is
                        ' NULL exactly when Sum is too; this keeps the Double casts from failing
                        ' on DBNull.
                        If IsDBNull(.Item("LastDeprDate")) = False Then
                            Populate_SumDepreciation.BookDeprAccum = CType(.Item("BookDeprTotal"), Double)
                            Populate_SumDepreciation.TaxDeprAccum = CType(.Item("TaxDeprTotal"), Double)
                            Populate_SumDepreciation.LastDeprDate = CType(.Item("LastDeprDate"), Date)
                        End If
                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

End Class
