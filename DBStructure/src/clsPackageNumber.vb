' Data access for the WMS_PackageNumber table. It builds SQL strings, turns result rows into
' cls_WMS_PackageNumber entities, and finds or claims free package numbers. The GetSQL_ functions
' only build text. The Insert, Update and status methods run that text through
' typConnection.dbcConnector, and the Get functions send their DataSets to
' Populate_WMS_PackageNumber. Failures are logged through chlHandler.Err_Handler and are not
' thrown; callers get a default entity, False, 0 or an empty list instead. Status values such as
' Available, Used and Reserved are turned into row IDs at run time through parameter lookups.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary
Imports LogSystem
Imports System.Math

Partial Public Class clsPackageNumber

#Region " Populate Functions "

    ''' <summary>
    ''' Copies row lRow of the first table into a new entity. When the DataSet is empty or an error
    ''' occurs, the freshly constructed entity is returned, so callers must judge success from its
    ''' fields rather than from an exception.
    ''' </summary>
    Public Shared Function Populate_WMS_PackageNumber(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_WMS_PackageNumber

        Dim typWMS_PackageNumber As New LANTAVIA.Entities.cls_WMS_PackageNumber()

        Try
            Dim iTrueFalseError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case iTrueFalseError
                Case TrueFalseErrorType.Exception
                    '' Error getting data, so log critical error.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.TrueFalse.True
                    '' No data

                Case TrueFalseErrorType.TrueFalse.False

                    ' lRow is narrowed to Integer for the row index; a value beyond Integer range
                    ' or past the last row throws and is caught below.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typWMS_PackageNumber.ID = CType(.Item("ID"), Long)
                        ' ToString turns a DBNull into an empty string, so null text columns never
                        ' fail here.
                        typWMS_PackageNumber.PackageNumber = .Item("PackageNumber").ToString()
                        typWMS_PackageNumber.BarCode = .Item("BarCode").ToString()
                        ' CType on a DBNull numeric column throws InvalidCastException, which is
                        ' caught and logged, and the entity is returned with only the fields set
                        ' before that column.
                        typWMS_PackageNumber.PackageTypeID = CType(.Item("PackageTypeID"), Long)
                        typWMS_PackageNumber.StatusID = CType(.Item("StatusID"), Long)
                        typWMS_PackageNumber.ReservedUserID = CType(.Item("ReservedUserID"), Long)
                        typWMS_PackageNumber.CreatedBy = CType(.Item("CreatedBy"), Long)
                        ' CreatedDate is the only column given a null check.
                        If Not IsDBNull(.Item("CreatedDate")) Then typWMS_PackageNumber.CreatedDate = CType(.Item("CreatedDate"), Date)
                        typWMS_PackageNumber.PackageID = CType(.Item("PackageID"), Long)
                        typWMS_PackageNumber.PrefixID = CType(.Item("PrefixID"), Long)
                    End With

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_PackageNumber

    End Function

#End Region

#Region " Update Functions "

    ''' <summary>
    ''' Runs the statement from GetSQL_Update_WMS_PackageNumber, so only PackageTypeID, StatusID and
    ''' PackageID are written, keyed by the entity's ID.
    ''' </summary>
    Public Shared Function UpdateWMS_PackageNumber(ByVal typWMS_PackageNumber As LANTAVIA.Entities.cls_WMS_PackageNumber, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bUpdated As Boolean = False

        Try
            Dim sSQL As String = ""

            '' Get SQL
            sSQL = GetSQL_Update_WMS_PackageNumber(typWMS_PackageNumber, typConnection)

            '' Update into database
            bUpdated = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bUpdated Then
                ' ExecSQL signals failure by returning False, so the connector's stored exception
                ' is fetched and logged here.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bUpdated

    End Function

    ''' <summary>
    ''' Inserts a single row and, on success, sets the entity's ID from the connector's Identity().
    ''' </summary>
    Public Shared Function InsertWMS_PackageNumber(ByVal typWMS_PackageNumber As LANTAVIA.Entities.cls_WMS_PackageNumber, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bUpdated As Boolean = False

        Try
            Dim sSQL As String = ""

            '' Get SQL
            sSQL = GetSQL_Insert_WMS_PackageNumber(typWMS_PackageNumber, typConnection)

            '' Update into database
            bUpdated = typConnection.dbcConnector.ExecSQL(sSQL)

            ' Identity is read straight after the insert, before any other statement runs on the
            ' connector.
            If bUpdated Then typWMS_PackageNumber.ID = typConnection.dbcConnector.Identity()

            If Not bUpdated Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bUpdated

    End Function

    ''' <summary>
    ''' Inserts the whole list as one unit: begin a transaction, run each insert in it, then commit
    ''' only if every insert succeeded. Otherwise the transaction is rolled back and the error is
    ''' logged. Entity IDs are not read back here.
    ''' </summary>
    Public Shared Function InsertPackageNumbers(ByVal lstPackageNumbers As List(Of cls_WMS_PackageNumber), ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bCompleted As Boolean = False

        Try
            Dim sSQL As String = ""

            ' bCompleted carries the state through every step, so a failed BeginTransaction skips
            ' the loop and leads straight to the rollback branch.
            bCompleted = typConnection.dbcConnector.BeginTransaction()

            If bCompleted Then

                ' An empty list leaves bCompleted True from BeginTransaction, so an empty
                ' transaction is committed and the method returns True.
                For i As Integer = 0 To lstPackageNumbers.Count - 1

                    '' Loop through collection creating SQL
                    sSQL = GetSQL_Insert_WMS_PackageNumber(lstPackageNumbers(i), typConnection)

                    '' Execute SQL within transaction
                    bCompleted = typConnection.dbcConnector.ExecTransaction(sSQL)

                    '' If update fails, exit To roll back 
                    If Not bCompleted Then Exit For

                Next

            End If

            ' A failed commit also sets bCompleted False, which sends it into the rollback branch
            ' below.
            If bCompleted Then
                bCompleted = typConnection.dbcConnector.CommitTransaction()
            End If

            '' Process failed so rollback transaction
            If Not bCompleted Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bCompleted

    End Function

#End Region

#Region " SQL "

    ''' <summary>
    ''' Builds the INSERT text. The entity's ID is not inserted, CreatedBy is taken from the current
    ''' user's ID, and CreatedDate is taken from the server's GetDate(), so those entity fields are
    ''' not used.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_PackageNumber(ByVal typWMS_PackageNumber As LANTAVIA.Entities.cls_WMS_PackageNumber, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typWMS_PackageNumber

                sSQL = " INSERT INTO [WMS_PackageNumber] "
                sSQL &= " ( "
                sSQL &= "  [PackageNumber] "
                sSQL &= ", [BarCode] "
                sSQL &= ", [PackageTypeID] "
                sSQL &= ", [StatusID] "
                sSQL &= ", [CreatedBy] "
                sSQL &= ", [CreatedDate] "
                sSQL &= ", [PackageID] "
                sSQL &= ", [PrefixID] "
                sSQL &= ", [ReservedUserID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Text columns go through Str2SQL, while numeric IDs are concatenated as plain
                ' numbers.
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.PackageNumber)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BarCode)
                sSQL &= ", " & .PackageTypeID
                sSQL &= ", " & .StatusID
                sSQL &= ", " & typConnection.chlHandler.UserID 'CreatedBy
                sSQL &= ", " & "GetDate()"   'CreatedDate
                sSQL &= ", " & .PackageID
                sSQL &= ", " & .PrefixID
                sSQL &= ", " & .ReservedUserID
                sSQL &= " ) "

            End With

        Catch ex As Exception
            ' If building the text throws, the caller gets an EXEC LogCriticalError statement
            ' naming this method, so code that runs the result runs that procedure instead of a
            ' half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Updates only PackageTypeID, StatusID and PackageID; PackageNumber, BarCode, PrefixID and
    ''' ReservedUserID stay as stored.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_PackageNumber(ByVal typWMS_PackageNumber As LANTAVIA.Entities.cls_WMS_PackageNumber, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typWMS_PackageNumber

                sSQL = " UPDATE [WMS_PackageNumber] "
                sSQL &= " SET "
                sSQL &= "  [PackageTypeID] = " & .PackageTypeID
                sSQL &= ", [StatusID] = " & .StatusID
                sSQL &= ", [PackageID] = " & .PackageID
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

    ''' <summary>
    ''' Deletes by the entity's ID alone, for example " DELETE [WMS_PackageNumber]  WHERE  [ID] =
    ''' 42" for ID 42.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_PackageNumber(ByVal typWMS_PackageNumber As LANTAVIA.Entities.cls_WMS_PackageNumber, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [WMS_PackageNumber] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typWMS_PackageNumber.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' The column list matches what Populate_WMS_PackageNumber reads. sCondition is appended
    ''' verbatim after the FROM, so it must begin with a space and its own keyword, for example "
    ''' WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetSQL_WMS_PackageNumber(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
     Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [PackageNumber] "
            sSQL &= ", [BarCode] "
            sSQL &= ", [PackageTypeID] "
            sSQL &= ", [StatusID] "
            sSQL &= ", [CreatedBy] "
            sSQL &= ", [CreatedDate] "
            sSQL &= ", [PackageID] "
            sSQL &= ", [PrefixID] "
            sSQL &= ", [ReservedUserID] "
            sSQL &= " FROM [WMS_PackageNumber] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds a status update that turns the enum into a status row ID through
    ''' clsPackageNumberStatusVar.GetValue.
    ''' </summary>
    Public Shared Function GetSQL_UpdatePackageNumberStatus(ByVal lPackageNumberID As Long, ByVal eStatus As ePackageNumberStatus, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " UPDATE WMS_PackageNumber SET StatusID = " & clsPackageNumberStatusVar.GetValue(eStatus, typConnection, ReturnTypes.ID)

            ' Only a change to Reserved also stamps the current user as ReservedUserID; other
            ' statuses leave ReservedUserID unchanged.
            If eStatus = ePackageNumberStatus.Reserved Then
                sSQL &= ", ReservedUserID = " & typConnection.chlHandler.UserID
            End If

            sSQL &= " WHERE ID = " & lPackageNumberID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region

#Region " Get Functions "

    ''' <summary>
    ''' The Long argument selects this overload, which builds a WHERE clause and passes
    ''' bPopulateUOMID on as the string overload's bPopulatePackageType flag.
    ''' </summary>
    Public Shared Function GetWMS_PackageNumber(ByVal lWMS_PackageNumberID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
    Optional ByVal bPopulateUOMID As Boolean = False) As LANTAVIA.Entities.cls_WMS_PackageNumber

        Dim typWMS_PackageNumber As New LANTAVIA.Entities.cls_WMS_PackageNumber()

        Try

            typWMS_PackageNumber = GetWMS_PackageNumber(" WHERE [ID] = " & lWMS_PackageNumberID, typConnection, bPopulateUOMID)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_PackageNumber

    End Function

    ''' <summary>
    ''' Reads the first row matching the clause and can optionally add package type details. If
    ''' several rows match, only row 0 is used.
    ''' </summary>
    Public Shared Function GetWMS_PackageNumber(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
        Optional ByVal bPopulatePackageType As Boolean = False) As LANTAVIA.Entities.cls_WMS_PackageNumber

        Dim typWMS_PackageNumber As New LANTAVIA.Entities.cls_WMS_PackageNumber()

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_WMS_PackageNumber(typConnection, sSearchClause)

            typWMS_PackageNumber = Populate_WMS_PackageNumber(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            ' The PackageTypeID > 0 test skips the parameter lookup when no row was found or the
            ' row has no package type.
            If bPopulatePackageType And typWMS_PackageNumber.PackageTypeID > 0 Then
                Dim typParam As cls_Param = typConnection.prmParameters.GetParamClass("PACKAGE_TYPE", typWMS_PackageNumber.PackageTypeID)
                typWMS_PackageNumber._PackageTypeCode = typParam.Code
                typWMS_PackageNumber._PackageTypeDesc = typParam.Description
                ' The package type parameter's NumField1 is taken as the unit of measure ID.
                typWMS_PackageNumber._UOMID = CLng(typParam.NumField1)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_PackageNumber

    End Function

    ''' <summary>
    ''' Returns an empty DataView with the column layout used for package number lists; no rows are
    ''' loaded.
    ''' </summary>
    Public Shared Function InitialisePackageNumberDataView(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView

        Dim dvPallets As New DataView()

        Try
            Dim dts As New DataSet
            Dim dt As New DataTable("Table")

            dt.Columns.Add(New DataColumn("ID", GetType(Long)))
            dt.Columns.Add(New DataColumn("PackageNumber", GetType(String)))
            dt.Columns.Add(New DataColumn("BarCode", GetType(String)))
            ' PackageTypeID is a String column while StatusID is Long, so rows added later must
            ' use those types.
            dt.Columns.Add(New DataColumn("PackageTypeID", GetType(String)))
            dt.Columns.Add(New DataColumn("PackageTypeCode", GetType(String)))
            dt.Columns.Add(New DataColumn("PackageTypeDesc", GetType(String)))
            dt.Columns.Add(New DataColumn("StatusID", GetType(Long)))
            dt.Columns.Add(New DataColumn("StatusDesc", GetType(String)))
            ' Adding the table to a DataSet gives it a parent DataSet before the view is created.
            dts.Tables.Add(dt)

            dvPallets = New DataView(dt)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dvPallets

    End Function

    ''' <summary>
    ''' Returns the free package number that sorts first by PackageNumber, without changing its
    ''' status, so the same row stays available to later calls until its status is updated.
    ''' </summary>
    Public Shared Function GetNextAvailablePackageNumber(ByVal lPrefixID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
        Optional ByVal lPackageTypeID As Long = 0) As LANTAVIA.Entities.cls_WMS_PackageNumber

        Dim typWMS_PackageNumber As New LANTAVIA.Entities.cls_WMS_PackageNumber()

        Try
            Dim sSQL As String = ""

            sSQL = "SELECT TOP 1 * FROM WMS_PackageNumber WHERE "
            sSQL &= " StatusID = " & clsParamVar.GetID(typConnection, "PACKAGE_NUMBER_STATUS", ePackageNumberStatus.Available, , False)
            ' PackageID = 0 restricts the choice to numbers not yet linked to a package.
            sSQL &= " AND PackageID = 0 "
            ' A package type filter takes precedence: when lPackageTypeID is positive, lPrefixID
            ' is ignored entirely.
            If lPackageTypeID > 0 Then
                sSQL &= " AND PackageTypeID = " & lPackageTypeID
            Else
                sSQL &= " AND PrefixID = " & lPrefixID
            End If
            sSQL &= " ORDER BY PackageNumber "

            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim iTrueFalse As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dts)

            Select Case iTrueFalse
                Case TrueFalseErrorType.Exception
                    '' Error getting data, so log critical error.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.TrueFalse.True
                    '' No data

                Case TrueFalseErrorType.TrueFalse.False
                    typWMS_PackageNumber = Populate_WMS_PackageNumber(dts, typConnection)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_PackageNumber

    End Function

    ''' <summary>
    ''' Finds the first available, unlinked package number of the given type. With bFlagAsUsed it
    ''' also marks that row Used before returning it.
    ''' </summary>
    Public Shared Function GetNextAvailablePackageNumberByPackType(ByVal lPackageTypeID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
        Optional ByVal bFlagAsUsed As Boolean = False) As LANTAVIA.Entities.cls_WMS_PackageNumber

        Dim typWMS_PackageNumber As New LANTAVIA.Entities.cls_WMS_PackageNumber()

        Try
            Dim sSQL As String = ""
            Dim lAvailableID As Long = clsParamVar.GetID(typConnection, "PACKAGE_NUMBER_STATUS", ePackageNumberStatus.Available, , False)
            Dim lUsedID As Long = clsParamVar.GetID(typConnection, "PACKAGE_NUMBER_STATUS", ePackageNumberStatus.Used, , False)
            Dim dts As DataSet
            Dim lPalletNumberID As Long = 0

            sSQL = " SELECT TOP 1 * FROM WMS_PackageNumber WHERE "
            sSQL &= " StatusID = " & lAvailableID
            sSQL &= " AND PackageID = 0 "
            sSQL &= " AND PackageTypeID = " & lPackageTypeID
            sSQL &= " ORDER BY PackageNumber "

            ' The flagged path replaces the plain select with one batch in which the UPDATE picks
            ' the row by subquery, sets it to Used, and captures its ID through OUTPUT into a
            ' table variable. Choosing and claiming the row therefore happen in a single
            ' statement.
            If bFlagAsUsed Then
                sSQL = " declare @mytable as TABLE"
                sSQL &= "  (Id int)"
                sSQL &= "   UPDATE WMS_PackageNumber SET StatusID = " & lUsedID
                sSQL &= "   OUTPUT INSERTED.Id into @myTable"
                sSQL &= "  where ID = (Select top 1 ID FROM WMS_PackageNumber WHERE "
                sSQL &= " StatusID = " & lAvailableID
                sSQL &= " AND PackageID = 0 "
                sSQL &= " AND PackageTypeID = " & lPackageTypeID
                sSQL &= " ORDER BY PackageNumber "
                sSQL &= " ) "
                sSQL &= " Select Id from @mytable"

                dts = typConnection.dbcConnector.GetDataSet(sSQL)

                If typConnection.dbcConnector.DatasetIsEmpty(dts) = TrueFalseErrorType.TrueFalse.False Then
                    ' The first column of the first row is the ID written to the table variable;
                    ' if no row was updated, lPalletNumberID stays 0.
                    lPalletNumberID = CLng(dts.Tables(0).Rows(0).Item(0))
                End If

                ' The row is read again by ID so the returned entity shows the Used status; when
                ' lPalletNumberID is 0 this looks for ID 0.
                sSQL = " SELECT TOP 1 * FROM WMS_PackageNumber WHERE "
                sSQL &= " ID = " & lPalletNumberID
            End If

            dts = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim iTrueFalse As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dts)

            Select Case iTrueFalse
                Case TrueFalseErrorType.Exception
                    '' Error getting data, so log critical error.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.TrueFalse.True
                    '' No data

                Case TrueFalseErrorType.TrueFalse.False
                    typWMS_PackageNumber = Populate_WMS_PackageNumber(dts, typConnection)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_PackageNumber

    End Function

    ''' <summary>
    ''' With bWithinTxn the statement runs inside a transaction the caller has already begun and
    ''' must commit; otherwise clsCommonFunctions.CompleteTransaction runs it.
    ''' </summary>
    Public Shared Function UpdatePackageNumberStatus(ByVal lPackageNumberID As Long, ByVal eStatus As ePackageNumberStatus, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
        Optional bWithinTxn As Boolean = False) As Boolean

        Dim bUpdated As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_UpdatePackageNumberStatus(lPackageNumberID, eStatus, typConnection)

            With typConnection.dbcConnector
                If bWithinTxn Then
                    bUpdated = .ExecTransaction(sSQL)
                Else
                    bUpdated = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bUpdated

    End Function

    ''' <summary>
    ''' Links a package number to a package. Outside a caller's transaction it opens its own,
    ''' commits on success and rolls back on failure. A failed BeginTransaction returns False
    ''' without logging.
    ''' </summary>
    Public Shared Function UpdatePackageIDField(ByVal lPackageNumberID As Long, ByVal lPackageID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
        Optional bWithinTxn As Boolean = False) As Boolean

        Dim bUpdated As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = "UPDATE WMS_PackageNumber SET PackageID = " & lPackageID & " WHERE ID = " & lPackageNumberID

            With typConnection.dbcConnector

                If bWithinTxn Then
                    bUpdated = .ExecTransaction(sSQL)
                Else
                    If .BeginTransaction() Then

                        If .ExecTransaction(sSQL) Then
                            bUpdated = .CommitTransaction()
                        Else
                            .RollbackTransaction()
                        End If

                    End If
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bUpdated

    End Function

    ''' <summary>
    ''' Checks whether enough available pallet numbers exist for a quantity of a product. It
    ''' converts the quantity to pallets using the principal's alternative unit for pallets, rounds
    ''' up, and then asks GetPackageNumbers for that many.
    ''' </summary>
    Public Shared Function CheckEnoughPalletNumbers(ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal decQty As Decimal, ByVal lUOMID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Try
            Dim typPrincipalUOM As New cls_ProdAltUOM
            ' Two parameter lookups find the unit of measure row for pallets: first the UOM_TYPE
            ' with code 1, then the UNIT_OF_MEASURE found with that type's ID.
            Dim lUOMTypeID As Long = CLng(typConnection.prmParameters.GetParamID("UOM_TYPE", SearchParam_Types.Code, 1))
            Dim lUOMID_Pallet As Long = CLng(typConnection.prmParameters.GetParamID("UNIT_OF_MEASURE", SearchParam_Types.Code, lUOMTypeID))

            If lUOMID_Pallet > 0 Then
                typPrincipalUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lPrincipalID, lProductID, lUOMID_Pallet)
            End If

            Dim decConvertedQty As Decimal
            ' With a conversion quantity, the amount is first converted by GetStockOnHandUOMQty
            ' and then divided by the units per pallet; for example, 250 units at 100 per pallet
            ' gives 2.5. Without a conversion, one pallet is assumed.
            If typPrincipalUOM.ConversionQty > 0 Then
                decQty = clsUnitOfMeasure.GetStockOnHandUOMQty(lProductID, lUOMID, decQty, typConnection)
                decConvertedQty = decQty / typPrincipalUOM.ConversionQty
            Else
                decConvertedQty = 1
            End If

            Dim lCustomerID As Long = clsProduct.GetProduct(typConnection, lProductID, False, True).CustomerID
            ' The pallet count is rounded up, so 2.5 becomes 3, and TOP 3 is requested; a zero
            ' quantity requests TOP 0, returns an empty list, and passes the check below.
            Dim lstPalletNumbers As List(Of Long) = GetPackageNumbers(lProductID, lPrincipalID, lCustomerID, CInt(Math.Ceiling(decConvertedQty)), typConnection)

            ' Fewer IDs than the rounded-up count, for example 2 found when 3 are needed, means
            ' there are not enough.
            If lstPalletNumbers Is Nothing OrElse lstPalletNumbers.Count < Math.Ceiling(decConvertedQty) Then
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns up to iNumPallets IDs of available package numbers whose PrefixID matches a resolved
    ''' list of prefixes. It only reads them and does not reserve them.
    ''' </summary>
    Public Shared Function GetPackageNumbers(ByVal lProductID As Long, ByVal lPrincipalID As Long, ByVal lCustomerID As Long, ByVal iNumPallets As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of Long)

        Dim lstPalletNumbers As New List(Of Long)

        Try
            Dim sSQL As String = ""
            Dim dts As DataSet
            Dim lstPrefixIDs As New List(Of Long)
            Dim lPrefixID As Long = 0

            ' The product's own package prefix comes first; once one is found, the customer lookup
            ' below is skipped because lPrefixID is no longer below 1.
            If lProductID > 0 Then
                Dim typProduct As cls_Product = clsProduct.GetProduct(typConnection, lProductID, False, True)
                If typProduct.PackagePrefixID > 0 Then
                    lPrefixID = typProduct.PackagePrefixID

                    If lPrefixID > 0 Then
                        lstPrefixIDs.Add(lPrefixID)
                    End If
                End If
            End If

            ' Customer prefixes are PACKAGE_NUM_PREFIX parameters whose NumField2 holds the
            ' customer ID. A single match is used directly; with several, the first flagged Yes in
            ' FlagField2 is used; with none, the same rules are applied to the NumField2 = 0 rows.
            If lCustomerID > 0 AndAlso lPrefixID < 1 Then
                Dim dtsPrefix As DataSet = typConnection.prmParameters.GetParamDataset("PACKAGE_NUM_PREFIX", True, False, "NumField2 = " & lCustomerID)
                If dtsPrefix IsNot Nothing Then
                    If dtsPrefix.Tables(0).Rows.Count = 1 Then
                        lPrefixID = CLng(dtsPrefix.Tables(0).Rows(0).Item("ID"))
                    ElseIf dtsPrefix.Tables(0).Rows.Count > 1 Then
                        For Each dtrPrefix As DataRow In dtsPrefix.Tables(0).Rows
                            If dtrPrefix("FlagField2") = YesNoType.Yes Then
                                lPrefixID = CLng(dtrPrefix.Item("ID"))
                                Exit For
                            End If
                        Next
                    Else
                        dtsPrefix = typConnection.prmParameters.GetParamDataset("PACKAGE_NUM_PREFIX", True, False, "NumField2 = 0")
                        If dtsPrefix IsNot Nothing Then
                            If dtsPrefix.Tables(0).Rows.Count = 1 Then
                                lPrefixID = CLng(dtsPrefix.Tables(0).Rows(0).Item("ID"))
                            ElseIf dtsPrefix.Tables(0).Rows.Count > 1 Then
                                For Each dtrPrefix As DataRow In dtsPrefix.Tables(0).Rows
                                    If dtrPrefix("FlagField2") = YesNoType.Yes Then
                                        lPrefixID = CLng(dtrPrefix.Item("ID"))
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' Several rows with none flagged leave lPrefixID at 0, which falls through to
                    ' the default prefix below.
                    If lPrefixID > 0 Then
                        lstPrefixIDs.Add(lPrefixID)
                    End If
                End If
            End If

            ' With no prefix resolved, the parameter whose NumField1 is 0 is used, plus prefix 0
            ' as a general pool, so the query searches both.
            If lPrefixID = 0 Then
                lPrefixID = CLng(typConnection.prmParameters.GetParamID("PACKAGE_NUM_PREFIX", SearchParam_Types.NumField1, 0))
                lstPrefixIDs.Add(lPrefixID)
                lstPrefixIDs.Add(0) 'Add a general one
            End If

            ' No ORDER BY is applied, so which available IDs come back is decided by the database.
            sSQL = "SELECT TOP " & iNumPallets & " ID "
            sSQL &= " FROM WMS_PackageNumber "
            sSQL &= " WHERE StatusID = " & clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Available, typConnection, ReturnTypes.ID)

            ' Builds an IN list from the resolved prefixes, for example " AND PrefixID IN (5, 0)"
            ' when the default prefix ID is 5.
            If lstPrefixIDs.Count > 0 Then
                sSQL &= " AND PrefixID IN ("
                For i As Integer = 0 To lstPrefixIDs.Count - 1
                    If i > 0 Then
                        sSQL &= ", "
                    End If
                    sSQL &= lstPrefixIDs(i)
                Next
                sSQL &= ")"
            End If

            dts = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim iTrueFalse As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dts)
            Select Case iTrueFalse
                Case TrueFalseErrorType.Exception
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.TrueFalse.True
                    'No pallet numbers left!
                Case TrueFalseErrorType.TrueFalse.False
                    'Get the required collection
                    For i As Integer = 0 To dts.Tables(0).Rows.Count - 1
                        Dim lPalletNumberID As Long = CLng(dts.Tables(0).Rows(i).Item("ID"))
                        lstPalletNumbers.Add(lPalletNumberID)
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' The list is cleared on an exception, so callers never receive a partial collection.
            lstPalletNumbers.Clear()
        End Try

        Return lstPalletNumbers

    End Function

    ''' <summary>
    ''' Counts the available package numbers of a type; unlike the next-available lookups, it does
    ''' not require PackageID = 0. Errors and empty results return 0.
    ''' </summary>
    Public Shared Function GetAvailablePackageNumbers(ByVal lPackageType As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Integer

        Try
            Dim sSQL As String = ""
            Dim dts As DataSet

            sSQL = "SELECT COUNT(*) AS Available "
            sSQL &= " FROM WMS_PackageNumber "
            sSQL &= " WHERE PackageTypeID = " & lPackageType
            sSQL &= " AND StatusID = " & clsPackageNumberStatusVar.GetValue(ePackageNumberStatus.Available, typConnection, ReturnTypes.ID)

            dts = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim iTrueFalse As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dts)
            Select Case iTrueFalse
                Case TrueFalseErrorType.Exception
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.TrueFalse.True
                    'No pallet numbers left!
                Case TrueFalseErrorType.TrueFalse.False
                    ' COUNT(*) returns a single row, so its Available column holds the total.
                    Return CInt(dts.Tables(0).Rows(0).Item("Available"))
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return 0
        End Try

        Return 0

    End Function

#End Region

End Class
