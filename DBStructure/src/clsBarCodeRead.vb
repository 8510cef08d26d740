' Reads, writes and looks up rows of the BarCodeRead table, and uses them to work out what a
' scanned barcode string holds. The SQL builders produce text that the Insert and Update wrappers
' run inside a transaction on typConnection.dbcConnector. The SELECT builder feeds GetBarCodeRead,
' which fills a cls_BarCodeRead through Populate_BarCodeRead. BarCodeRead_Identify finds the one
' active definition whose length range and constant characters fit a barcode. It then calls
' BarCodeRead_Fields, which cuts the barcode into product, batch, date, serial and grade parts and
' resolves them to IDs. Errors are reported through typConnection.chlHandler rather than thrown,
' so callers get default objects, False or empty SQL.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Public Class clsBarCodeRead

    ''' <summary>
    ''' Copies one row of the first table in the dataset into a new cls_BarCodeRead. When the
    ''' dataset is empty or errored, the caller gets the freshly constructed object with default
    ''' values, not Nothing, so callers must test a field such as ID to tell "not found" apart.
    ''' </summary>
    Public Shared Function Populate_BarCodeRead(dtsDataset As DataSet, typConnection As IConnectionVars, Optional iRow As Integer = 0) As cls_BarCodeRead
        Dim dtrDataRow As DataRow
        Dim typBarCodeRead As New cls_BarCodeRead

        Try
            ' DatasetIsEmpty answers with three states, so an empty result, a populated one and a
            ' failed query each take their own branch.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.TrueVal
                    'No rows returned.

                Case TrueFalseErrorType.FalseVal
                    ' iRow picks which row to read. The default 0 reads the first row, and a value
                    ' past the last row raises and lands in the Catch below.
                    dtrDataRow = dtsDataset.Tables(0).Rows(iRow)

                    typBarCodeRead.ID = dtrDataRow.Item("ID")
                    typBarCodeRead.Code = dtrDataRow.Item("Code").ToString
                    typBarCodeRead.Description = dtrDataRow.Item("Description").ToString
                    typBarCodeRead.LongDescription = dtrDataRow.Item("LongDescription").ToString
                    typBarCodeRead.DefinitionDisplay = dtrDataRow.Item("DefinitionDisplay").ToString
                    typBarCodeRead.MaxLength = dtrDataRow.Item("MaxLength")
                    typBarCodeRead.MinLength = dtrDataRow.Item("MinLength")
                    typBarCodeRead.MapConstants = dtrDataRow.Item("MapConstants").ToString
                    typBarCodeRead.MapFields = dtrDataRow.Item("MapFields").ToString
                    typBarCodeRead.CharForProduct = dtrDataRow.Item("CharForProduct").ToString
                    typBarCodeRead.CharForProductPart2 = dtrDataRow.Item("CharForProductPart2").ToString
                    typBarCodeRead.CharForProductPart3 = dtrDataRow.Item("CharForProductPart3").ToString
                    typBarCodeRead.CharForProductPart4 = dtrDataRow.Item("CharForProductPart4").ToString
                    typBarCodeRead.CharForProductBarcode = dtrDataRow.Item("CharForProductBarcode").ToString
                    typBarCodeRead.CharForBatchLot = dtrDataRow.Item("CharForBatchLot").ToString
                    typBarCodeRead.CharForBatchDate = dtrDataRow.Item("CharForBatchDate").ToString
                    typBarCodeRead.CharForSerialNo = dtrDataRow.Item("CharForSerialNo").ToString
                    typBarCodeRead.CharForGrade = dtrDataRow.Item("CharForGrade").ToString
                    typBarCodeRead.CharForUOM = dtrDataRow.Item("CharForUOM").ToString
                    typBarCodeRead.CharForQuantity = dtrDataRow.Item("CharForQuantity").ToString
                    typBarCodeRead.CharForUseBy = dtrDataRow.Item("CharForUseBy").ToString
                    ' The stored Yes/No flags are cast to the YesNoType enum so callers compare
                    ' against enum members instead of raw numbers.
                    typBarCodeRead.CanBeSupplierProductCode = CType(dtrDataRow.Item("CanBeSupplierProductCode"), YesNoType)
                    typBarCodeRead.CanBeCustomerProductCode = CType(dtrDataRow.Item("CanBeCustomerProductCode"), YesNoType)
                    typBarCodeRead.SpecificSupplierID = dtrDataRow.Item("SpecificSupplierID")
                    typBarCodeRead.SpecificPrincipalID = dtrDataRow.Item("SpecificPrincipalID")
                    typBarCodeRead.UserID = dtrDataRow.Item("UserID")
                    ' LastUpdated is the only column tested for DBNull here; when it is null the
                    ' property keeps whatever default cls_BarCodeRead gives it.
                    If Not IsDBNull(dtrDataRow.Item("LastUpdated")) Then
                        typBarCodeRead.LastUpdated = dtrDataRow.Item("LastUpdated")
                    End If
                    typBarCodeRead.Active = CType(dtrDataRow.Item("Active"), YesNoType)

                    dtrDataRow = Nothing

                ' A failed query is reported with the connector's stored exception, and the
                ' default object is still returned below.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        ' Reached on every path, including after an exception, so the result is never Nothing.
        Return typBarCodeRead

    End Function

    ''' <summary>
    ''' Rewrites an existing row from typBarCodeRead and returns True only when both the statement
    ''' and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateBarCodeRead(typBarCodeRead As cls_BarCodeRead, typConnection As IConnectionVars) As Boolean
        Dim sSql As String
        Dim bSuccessful As Boolean = False

        Try
            sSql = ""

            ' The transaction must be open before ExecTransaction, because the statement runs
            ' inside it and is only made permanent by the commit below.
            typConnection.dbcConnector.BeginTransaction()

            sSql = GetSQL_Update_BarCodeRead(typBarCodeRead, typConnection)
            bSuccessful = typConnection.dbcConnector.ExecTransaction(sSql)

            ' A failed execute skips the commit, so bSuccessful stays False and falls into the
            ' rollback branch.
            If bSuccessful Then
                bSuccessful = typConnection.dbcConnector.CommitTransaction
            End If
            ' Covers both a failed execute and a failed commit. The pending work is rolled back
            ' and the connector's recorded exception is passed to the error handler.
            If Not bSuccessful Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch exError As Exception
            ' An exception anywhere after BeginTransaction also rolls back, so a half-run
            ' statement is not left pending.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try
        Return bSuccessful

    End Function
    ''' <summary>
    ''' Adds a new row from typBarCodeRead using the same begin, execute, commit or rollback
    ''' sequence as UpdateBarCodeRead.
    ''' </summary>
    Public Shared Function InsertBarCodeRead(typBarCodeRead As cls_BarCodeRead, typConnection As IConnectionVars) As Boolean
        Dim sSql As String
        Dim bSuccessful As Boolean = False

        Try
            sSql = ""

            typConnection.dbcConnector.BeginTransaction()

            sSql = GetSQL_Insert_BarCodeRead(typBarCodeRead, typConnection)
            bSuccessful = typConnection.dbcConnector.ExecTransaction(sSql)

            If bSuccessful Then
                bSuccessful = typConnection.dbcConnector.CommitTransaction
            End If
            If Not bSuccessful Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' After reporting, the connector's stored exception is cleared so a later
                ' GetErrorException call does not report this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch exError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try
        Return bSuccessful

    End Function
    ''' <summary>
    ''' Builds an INSERT for every column except ID, which is not supplied, so the table is expected
    ''' to assign it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_BarCodeRead(typBarCodeRead As cls_BarCodeRead, typConnection As IConnectionVars) As String
        Dim sSql As String = ""

        Try
            With typBarCodeRead

                ' Code and Description are required. When either is empty, the error is reported
                ' and an empty string is returned instead of SQL.
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSql
                End If

                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSql
                End If

                sSql = " INSERT INTO [BarCodeRead] "
                sSql &= " ( "
                sSql &= "  [Code] "
                sSql &= ", [Description] "
                sSql &= ", [LongDescription] "
                sSql &= ", [DefinitionDisplay] "
                sSql &= ", [MaxLength] "
                sSql &= ", [MinLength] "
                sSql &= ", [MapConstants] "
                sSql &= ", [MapFields] "
                sSql &= ", [CharForProduct] "
                sSql &= ", [CharForProductPart2] "
                sSql &= ", [CharForProductPart3] "
                sSql &= ", [CharForProductPart4] "
                sSql &= ", [CharForProductBarcode] "
                sSql &= ", [CharForBatchLot] "
                sSql &= ", [CharForBatchDate] "
                sSql &= ", [CharForSerialNo] "
                sSql &= ", [CharForGrade] "
                sSql &= ", [CharForUOM] "
                sSql &= ", [CharForQuantity] "
                sSql &= ", [CharForUseBy] "
                sSql &= ", [CanBeSupplierProductCode] "
                sSql &= ", [CanBeCustomerProductCode] "
                sSql &= ", [SpecificSupplierID] "
                sSql &= ", [SpecificPrincipalID] "
                sSql &= ", [UserID] "
                sSql &= ", [LastUpdated] "
                sSql &= ", [Active] "
                sSql &= " ) "
                sSql &= " VALUES "
                sSql &= " ( "
                ' Text values pass through Str2SQL before being placed in the statement, while the
                ' numeric and YesNoType values further down are appended without it.
                sSql &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.LongDescription)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.DefinitionDisplay)
                ' MaxLength and MinLength are the length bounds that BarCodeRead_Identify compares
                ' a scanned barcode against.
                sSql &= ", " & .MaxLength
                sSql &= ", " & .MinLength
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.MapConstants)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.MapFields)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.CharForProduct)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.CharForProductPart2)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.CharForProductPart3)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.CharForProductPart4)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.CharForProductBarcode)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.CharForBatchLot)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.CharForBatchDate)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.CharForSerialNo)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.CharForGrade)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.CharForUOM)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.CharForQuantity)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.CharForUseBy)
                sSql &= ", " & .CanBeSupplierProductCode
                sSql &= ", " & .CanBeCustomerProductCode
                sSql &= ", " & .SpecificSupplierID
                sSql &= ", " & .SpecificPrincipalID
                sSql &= ", " & .UserID
                ' LastUpdated is set by the database clock, not from the object, so any value held
                ' in typBarCodeRead.LastUpdated is ignored on insert.
                sSql &= ", getdate() "
                sSql &= ", " & .Active
                sSql &= " ) "

            End With

        Catch exError As Exception
            ' On an exception the returned text becomes a call to the LogCriticalError procedure
            ' with this method's name, so a caller that executes it logs the failure instead of
            ' writing a row.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return sSql

    End Function
    ''' <summary>
    ''' Builds an UPDATE that overwrites every column except ID, keyed on typBarCodeRead.ID, with
    ''' the same Code and Description checks as the insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_BarCodeRead(typBarCodeRead As cls_BarCodeRead, typConnection As IConnectionVars) As String
        Dim sSql As String = ""

        Try

            With typBarCodeRead

                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSql
                End If

                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSql
                End If

                sSql = " UPDATE [BarCodeRead] "
                sSql &= " SET "
                sSql &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSql &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSql &= ", [LongDescription] = " & typConnection.dbcConnector.Str2SQL(.LongDescription)
                sSql &= ", [DefinitionDisplay] = " & typConnection.dbcConnector.Str2SQL(.DefinitionDisplay)
                sSql &= ", [MaxLength] = " & .MaxLength
                sSql &= ", [MinLength] = " & .MinLength
                sSql &= ", [MapConstants] = " & typConnection.dbcConnector.Str2SQL(.MapConstants)
                sSql &= ", [MapFields] = " & typConnection.dbcConnector.Str2SQL(.MapFields)
                sSql &= ", [CharForProduct] = " & typConnection.dbcConnector.Str2SQL(.CharForProduct)
                sSql &= ", [CharForProductPart2] = " & typConnection.dbcConnector.Str2SQL(.CharForProductPart2)
                sSql &= ", [CharForProductPart3] = " & typConnection.dbcConnector.Str2SQL(.CharForProductPart3)
                sSql &= ", [CharForProductPart4] = " & typConnection.dbcConnector.Str2SQL(.CharForProductPart4)
                sSql &= ", [CharForProductBarcode] = " & typConnection.dbcConnector.Str2SQL(.CharForProductBarcode)
                sSql &= ", [CharForBatchLot] = " & typConnection.dbcConnector.Str2SQL(.CharForBatchLot)
                sSql &= ", [CharForBatchDate] = " & typConnection.dbcConnector.Str2SQL(.CharForBatchDate)
                sSql &= ", [CharForSerialNo] = " & typConnection.dbcConnector.Str2SQL(.CharForSerialNo)
                sSql &= ", [CharForGrade] = " & typConnection.dbcConnector.Str2SQL(.CharForGrade)
                sSql &= ", [CharForUOM] = " & typConnection.dbcConnector.Str2SQL(.CharForUOM)
                sSql &= ", [CharForQuantity] = " & typConnection.dbcConnector.Str2SQL(.CharForQuantity)
                sSql &= ", [CharForUseBy] = " & typConnection.dbcConnector.Str2SQL(.CharForUseBy)
                sSql &= ", [CanBeSupplierProductCode] = " & .CanBeSupplierProductCode
                sSql &= ", [CanBeCustomerProductCode] = " & .CanBeCustomerProductCode
                sSql &= ", [SpecificSupplierID] = " & .SpecificSupplierID
                sSql &= ", [SpecificPrincipalID] = " & .SpecificPrincipalID
                sSql &= ", [UserID] = " & .UserID
                ' As on insert, the timestamp comes from the database at execution time.
                sSql &= ", [LastUpdated] = getdate() "
                sSql &= ", [Active] = " & .Active
                ' The row is chosen only by ID. The ID itself is never written, so changing Code
                ' does not change which row is updated.
                sSql &= " WHERE "
                sSql &= " [ID] "
                sSql &= " = "
                sSql &= .ID

            End With

        Catch exError As Exception
            ' Same LogCriticalError fallback as the insert builder.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return sSql

    End Function
    ''' <summary>
    ''' Builds a DELETE for the row whose ID matches typBarCodeRead.ID; no other field is consulted.
    ''' </summary>
    Public Shared Function GetSQL_Delete_BarCodeRead(typBarCodeRead As cls_BarCodeRead, typConnection As IConnectionVars) As String
        Dim sSql As String = ""

        Try
            sSql = " DELETE [BarCodeRead] "
            sSql &= " WHERE "
            sSql &= " [ID] = " & typBarCodeRead.ID

        Catch exError As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return sSql

    End Function
    ''' <summary>
    ''' Builds a SELECT of every BarCodeRead column, with the names Populate_BarCodeRead reads by
    ''' name.
    ''' </summary>
    Public Shared Function GetSQL_BarCodeRead(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        Dim sSql As String = ""

        Try

            sSql = " SELECT "
            sSql &= "  [ID] "
            sSql &= ", [Code] "
            sSql &= ", [Description] "
            sSql &= ", [LongDescription] "
            sSql &= ", [DefinitionDisplay] "
            sSql &= ", [MaxLength] "
            sSql &= ", [MinLength] "
            sSql &= ", [MapConstants] "
            sSql &= ", [MapFields] "
            sSql &= ", [CharForProduct] "
            sSql &= ", [CharForProductPart2] "
            sSql &= ", [CharForProductPart3] "
            sSql &= ", [CharForProductPart4] "
            sSql &= ", [CharForProductBarcode] "
            sSql &= ", [CharForBatchLot] "
            sSql &= ", [CharForBatchDate] "
            sSql &= ", [CharForSerialNo] "
            sSql &= ", [CharForGrade] "
            sSql &= ", [CharForUOM] "
            sSql &= ", [CharForQuantity] "
            sSql &= ", [CharForUseBy] "
            sSql &= ", [CanBeSupplierProductCode] "
            sSql &= ", [CanBeCustomerProductCode] "
            sSql &= ", [SpecificSupplierID] "
            sSql &= ", [SpecificPrincipalID] "
            sSql &= ", [UserID] "
            sSql &= ", [LastUpdated] "
            sSql &= ", [Active] "
            sSql &= " FROM [BarCodeRead] "
            ' sCondition is appended verbatim, so it must carry its own leading space and keyword,
            ' for example " WHERE [ID] = 5". With the default "", every row is selected.
            sSql &= sCondition

        Catch exError As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return sSql

    End Function
    ''' <summary>
    ''' Looks up one definition by primary key by turning the ID into a WHERE clause for the string
    ''' overload. For example, 12 becomes " WHERE [ID] = 12".
    ''' </summary>
    Public Shared Function GetBarCodeRead(lBarCodeReadID As Long, typConnection As IConnectionVars) As cls_BarCodeRead
        Dim typBarCodeRead As New cls_BarCodeRead

        Try
            typBarCodeRead = GetBarCodeRead(" WHERE [ID] = " & lBarCodeReadID, typConnection)

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try
        Return typBarCodeRead

    End Function
    ''' <summary>
    ''' Runs the SELECT with the given clause and maps only the first returned row. An unmatched
    ''' clause yields a default cls_BarCodeRead.
    ''' </summary>
    Public Shared Function GetBarCodeRead(sSearchClause As String, typConnection As IConnectionVars) As cls_BarCodeRead
        Dim sSql As String
        Dim typBarCodeRead As New cls_BarCodeRead

        Try
            sSql = ""
            sSql = GetSQL_BarCodeRead(typConnection, sSearchClause)
            ' Row index 0 is passed explicitly, so when the clause matches several rows the others
            ' are ignored.
            typBarCodeRead = Populate_BarCodeRead(typConnection.dbcConnector.GetDataSet(sSql), typConnection, 0)

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return typBarCodeRead

    End Function
    ''' <summary>
    ''' Tells whether another row already uses sCode, leaving out the row whose ID is lExceptID, so
    ''' an edit can be checked without matching itself.
    ''' </summary>
    Public Shared Function IsExist_BarCodeRead(sCode As String, typConnection As IConnectionVars, Optional lExceptID As Long = 0) As Boolean
        Dim sSql As String
        Dim dtsDataset As DataSet
        Dim bExists As Boolean = False

        Try
            sSql = ""
            ' With the default lExceptID of 0, the clause becomes "[ID] <> 0", which compares
            ' against every row that has a non-zero ID. Passing the edited row's ID, such as 7,
            ' excludes that row from the check.
            sSql = GetSQL_BarCodeRead(typConnection, " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSql)

            ' Rows found means the code is taken. A query error is reported and answered as False,
            ' the same answer as "not taken".
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.FalseVal
                    Return True

                Case TrueFalseErrorType.TrueVal
                    Return False

            End Select

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        ' Reached only when an exception skipped the Select Case above, so the answer is then
        ' False.
        Return bExists

    End Function
    ''' <summary>
    ''' Chooses the single active BarCodeRead definition that fits sBarcode. A definition fits when
    ''' the barcode's length lies in its MinLength..MaxLength range and every non-space character of
    ''' its MapConstants appears at the same position in the barcode. The result carries
    ''' _MatchErrorMessage, which is empty only on a unique match.
    ''' </summary>
    Public Shared Function BarCodeRead_Identify(sBarcode As String, typConnection As IConnectionVars) As cls_BarCodeRead
        Dim sSql As String
        Dim dsBarCodes As DataSet
        Dim iBarcodeLen As Integer
        Dim dtRow As DataRow
        Dim sMapConstants As String = ""
        Dim sChar As String = ""
        Dim sMapChar As String = ""
        Dim lBarcodeReadMatch As Long = 0
        Dim iMatches As Integer = 0
        Dim iPos As Integer
        Dim bStillMatching As Boolean = False
        Dim lBarCodeReadID As Long = 0
        Dim sNoMatch As String = ""
        Dim sMatches As String = ""
        Dim typBarCodeRead As New cls_BarCodeRead

        Try

            sSql = ""

            ' A blank or whitespace-only barcode returns a default object with no error message.
            If sBarcode.Trim = vbNullString Then
                Return typBarCodeRead
            End If
            iBarcodeLen = sBarcode.Length

            ' Only ID, Code and MapConstants are fetched for the candidates; the full row is
            ' loaded later only for the winner. Ordering by Code fixes the order in which codes
            ' are listed in the multiple-match message.
            sSql = "Select ID, Code, MapConstants " & "from BarCodeRead "
            sSql &= " WHERE active = 1 and minLength <= " & iBarcodeLen
            sSql &= " and maxLength >= " & iBarcodeLen
            sSql &= " Order by Code "
            dsBarCodes = typConnection.dbcConnector.GetDataSet(sSql)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsBarCodes)
                Case TrueFalseErrorType.TrueVal
                    ' No active definition accepts this length. For example, a 9-character scan
                    ' with every row limited to MaxLength 8 gives "No matches with barcode length
                    ' 9".
                    typBarCodeRead._MatchErrorMessage = "No matches with barcode length " & iBarcodeLen
                    Return typBarCodeRead

                Case TrueFalseErrorType.FalseVal

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return typBarCodeRead

            End Select

            lBarcodeReadMatch = 0
            iMatches = 0
            ' Every candidate is tested in turn, with no early exit, so iMatches counts all
            ' matches rather than stopping at the first.
            For Each dtRow In dsBarCodes.Tables(0).Rows
                lBarCodeReadID = dtRow("ID")
                sMapConstants = dtRow("MapConstants")
                bStillMatching = True
                ' Walks MapConstants one position at a time. A space in MapConstants is a
                ' wildcard, and any other character must equal the barcode character at the same
                ' index.
                For iPos = 0 To sMapConstants.Length - 1
                    ' If MapConstants is longer than the barcode, the barcode is padded with
                    ' spaces so Substring does not run past its end. A non-space constant in that
                    ' padded area then fails to match. The padding lasts into later rows and is
                    ' passed on to BarCodeRead_Fields.
                    If sBarcode.Length < iPos + 1 Then
                        sBarcode = sBarcode & " "
                    End If
                    sChar = sMapConstants.Substring(iPos, 1)
                    sMapChar = sBarcode.Substring(iPos, 1)
                    ' Non-blank constant characters and their positions are written to debug
                    ' output as they are checked.
                    If sChar > " " Then clsCommonFunctions.DebugWriteline("clsBarCodeRead(427)" & sChar & iPos)
                    ' Example: with MapConstants "AB     ", the barcode "AB12345" matches on
                    ' positions 0 and 1 and skips the rest. "AC12345" fails at position 1 with "No
                    ' matching B at pos.1".
                    If sChar = " " Or sChar = sMapChar Then
                    Else
                        sNoMatch = "No matching " & sChar & " at pos." & iPos
                        bStillMatching = False
                        Exit For
                        'Next barcode read table line.
                    End If
                Next
                ' bStillMatching is reset to True for each row, so a row counts only if no
                ' constant position failed.
                If bStillMatching Then
                    lBarcodeReadMatch = lBarCodeReadID
                    iMatches += 1
                    ' Codes are collected with a trailing comma for the message used when several
                    ' definitions match.
                    sMatches &= dtRow("Code").ToString & ","
                End If
            Next

            ' Exactly one match is required. A fresh object is returned for zero or several
            ' matches so no partial data leaks out.
            Select Case iMatches
                Case 0
                    typBarCodeRead = New cls_BarCodeRead
                    typBarCodeRead._MatchErrorMessage = sNoMatch

                ' With two matches, for example, the message reads "2 matches " followed by both
                ' codes and commas. sNoMatch only keeps the last row's mismatch, so for zero
                ' matches it describes the final candidate that failed.
                Case > 1
                    typBarCodeRead = New cls_BarCodeRead
                    typBarCodeRead._MatchErrorMessage = iMatches & " matches " & sMatches

                Case 1
                    ' The full row is loaded by ID before field extraction, because
                    ' BarCodeRead_Fields needs MapFields and the CharFor* settings that the
                    ' candidate query did not fetch.
                    typBarCodeRead = GetBarCodeRead(lBarcodeReadMatch, typConnection)
                    typBarCodeRead._MatchErrorMessage = ""
                    BarCodeRead_Fields(typBarCodeRead, sBarcode, typConnection)
            End Select

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return typBarCodeRead

    End Function
    ''' <summary>
    ''' Fills the result fields of typBarcodeRead from sBarcode using the definition's MapConstants
    ''' and MapFields. Each position where MapConstants is a space is assigned to a field by the
    ''' MapFields character at that position. The gathered product, GTIN, grade and batch values are
    ''' then resolved against Product, SupplierProduct, ProdAltUOM and Param tables.
    ''' </summary>
    Public Shared Sub BarCodeRead_Fields(ByRef typBarcodeRead As cls_BarCodeRead, sBarcode As String, typConnection As IConnectionVars)
        Dim iPos As Integer
        Dim sMapConstants As String
        Dim sFields As String
        Dim sMapChar As String = ""
        Dim sConst As String = ""
        Dim sChar As String = ""
        Dim sSql As String = ""
        Dim dsDataset As DataSet
        Dim sCondition As String = ""
        Dim typProduct As New cls_Product
        Dim typProdAltUOM As Generic.List(Of cls_ProdAltUOM)
        Dim typSuppProduct As New cls_WMS_SupplierProduct
        Dim typProdWHBatch As New cls_WMS_ProdWHBatch

        Dim sProduct1 As String = ""
        Dim sProduct2 As String = ""
        Dim sProduct3 As String = ""
        Dim sProduct4 As String = ""
        Dim sGTINBarcode As String = ""

        Try
            sMapConstants = typBarcodeRead.MapConstants
            sFields = typBarcodeRead.MapFields
            With typBarcodeRead
                ' Product code and batch are cleared first because they are built up by appending
                ' one character at a time.
                ._ProductCode = ""
                ._Batch = ""
                ' All three strings are padded with spaces as needed so that Substring at iPos
                ' never runs past the end of any of them.
                For iPos = 0 To sFields.Length
                    If sBarcode.Length < iPos + 1 Then
                        sBarcode = sBarcode & " "
                    End If
                    If sMapConstants.Length < iPos + 1 Then
                        sMapConstants = sMapConstants & " "
                    End If
                    If sFields.Length < iPos + 1 Then
                        sFields = sFields & " "
                    End If
                    sChar = sMapConstants.Substring(iPos, 1)
                    sMapChar = sFields.Substring(iPos, 1)
                    sConst = sBarcode.Substring(iPos, 1)
                    ' Only wildcard positions that hold a printable barcode character are taken.
                    ' Positions fixed by MapConstants, and blank or padded characters, contribute
                    ' nothing.
                    If sChar = " " And sConst > " " Then
                        With typBarcodeRead
                            ' The MapFields character is compared with each CharFor* setting in
                            ' the order written, and the first equal one wins. Example:
                            ' MapConstants "AB     ", MapFields "  PPPLL", CharForProduct "P",
                            ' CharForBatchLot "L" and barcode "AB123XY" give product "123" and
                            ' batch "XY".
                            Select Case sMapChar
                                Case .CharForProduct
                                    ._ProductCode &= sConst

                                Case .CharForProductPart2
                                    sProduct2 &= sConst

                                Case .CharForProductPart3
                                    sProduct3 &= sConst

                                Case .CharForProductPart4
                                    sProduct4 &= sConst

                                Case .CharForProductBarcode
                                    sGTINBarcode &= sConst

                                Case .CharForBatchLot
                                    ._Batch &= sConst

                                Case .CharForBatchDate
                                    ._sBatchDate &= sConst

                                Case .CharForSerialNo
                                    ._SerialNo &= sConst

                                Case .CharForGrade
                                    ._Grade &= sConst

                            End Select
                        End With
                    End If
                Next
                '------------------------------------
                With typBarcodeRead
                    'Look up prod by Code or supplierCode.
                    ._ProductCode &= sProduct2 & sProduct3 & sProduct4
                    ' The four product parts are joined in part order, whatever their positions in
                    ' the barcode. An empty result skips the product lookup.
                    If ._ProductCode > " " Then
                        sCondition = " WHERE Code = " & typConnection.dbcConnector.Str2SQL(._ProductCode)
                        ' A positive SpecificPrincipalID restricts the product search to that
                        ' principal; 0 means any principal.
                        If .SpecificPrincipalID > 0 Then
                            sCondition &= " AND PrincipalID = " & .SpecificPrincipalID
                        End If
                        ' Only active products are accepted.
                        sCondition &= " AND [Active] = " & YesNoType.Yes
                        typProduct = clsProduct.GetProduct(typConnection, sCondition, False, False)
                        ._ProductID = typProduct.ID
                        ' A product ID of 0 means no product had this code, so the code is then
                        ' tried as a supplier's product code, limited to SpecificSupplierID when
                        ' that is positive.
                        If ._ProductID = 0 Then
                            'If not found then check SupplierProduct.
                            sCondition = " WHERE ProductCode = " & typConnection.dbcConnector.Str2SQL(._ProductCode)
                            If .SpecificSupplierID > 0 Then
                                sCondition &= " AND SupplierID = " & .SpecificSupplierID
                            End If
                            ' The supplier product's ID, supplier and code are copied even when
                            ' nothing is found, so these fields reflect the supplier lookup
                            ' result.
                            typSuppProduct = clsSupplierProduct.GetWMS_SupplierProduct(sCondition, typConnection, False)
                            ._ProductID = typSuppProduct.ProductID
                            ._SupplierID = typSuppProduct.SupplierID
                            ._SupplierProductCode = typSuppProduct.ProductCode
                            If ._ProductID > 0 Then
                                sCondition = " WHERE ID = " & ._ProductID
                                typProduct = clsProduct.GetProduct(typConnection, sCondition, False, False)
                                ' When the supplier code resolves to a product, _ProductCode is
                                ' replaced by the product's own code, while _SupplierProductCode
                                ' keeps the scanned one.
                                ._ProductCode = typProduct.Code
                            End If
                        End If
                    End If
                    '------------------------------------
                    If sGTINBarcode > " " Then
                        ' A GTIN portion is looked up among active alternate units of measure,
                        ' limited to the principal when SpecificPrincipalID is positive.
                        sCondition = " WHERE "
                        sCondition &= " GTINBarcode = " & typConnection.dbcConnector.Str2SQL(sGTINBarcode)
                        sCondition &= " AND [Active] = " & YesNoType.Yes
                        If .SpecificPrincipalID > 0 Then
                            sCondition &= " AND PrincipalID = " & .SpecificPrincipalID
                        End If
                        typProdAltUOM = clsProdAltUOM.GetProductUnitsOfMeasure(typConnection, sCondition, "")
                        ' The product is taken from the GTIN only when exactly one unit row
                        ' matches. Zero or several matches leave any product ID found earlier in
                        ' place.
                        If typProdAltUOM.Count = 1 Then
                            ._ProductID = typProdAltUOM(0).ProductID
                        End If
                        ' Whichever step supplied the product ID, the code is reloaded from
                        ' Product so _ProductCode matches that ID.
                        If ._ProductID > 0 Then
                            sCondition = " WHERE ID = " & ._ProductID
                            typProduct = clsProduct.GetProduct(typConnection, sCondition, False, False)
                            ._ProductCode = typProduct.Code
                        End If
                    End If

                    '------------------------------------
                    If ._Grade > " " Then
                        ' Grade codes are resolved through Param rows whose Param is
                        ' PRODUCT_GRADE.
                        sSql = " SELECT ID From Param WHERE Param.Param = 'PRODUCT_GRADE' AND Code = " & typConnection.dbcConnector.Str2SQL(._Grade)
                        dsDataset = typConnection.dbcConnector.GetDataSet(sSql)
                        ' Only a populated result sets _GradeID, taken from the first column of
                        ' the first row; an unknown grade leaves it unchanged.
                        If typConnection.dbcConnector.DatasetIsEmpty(dsDataset) = TrueFalseErrorType.FalseVal Then
                            ._GradeID = dsDataset.Tables(0).Rows(0)(0)
                        End If
                    End If
                    '------------------------------------
                    If ._Batch > " " And ._ProductID > 0 Then
                        ' The batch step runs only when a batch was read and a product ID is
                        ' known. A positive _GradeID from the grade step narrows the batch search.
                        sCondition = " WHERE Serial_Batch = " & typConnection.dbcConnector.Str2SQL(._Batch)
                        If ._GradeID > 0 Then
                            sCondition &= " AND GradeID = " & ._GradeID
                        End If
                        clsProductWarehouseBatch.GetWMS_ProdWHBatch(sCondition, typConnection)
                        ._ProductID = typProduct.ID
                    End If

                End With

            End With

        Catch exError As Exception
            ' Any exception is reported and the routine returns normally, leaving typBarcodeRead
            ' with whatever fields were filled before the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

    End Sub
End Class
