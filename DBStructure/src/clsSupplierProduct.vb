' Maps rows of the WMS_SupplierProduct table to and from supplier-product entities, builds the SQL
' text for reading, inserting, updating and deleting those rows, and manages each product's
' supplier ranking. Reads flow from a GetSQL_ builder through the connector's GetDataSet into one
' of the two Populate methods, which copy named columns into the entity. Writes flow the other
' way: an entity is turned into an INSERT or UPDATE string, then executed through the connector,
' optionally together with a statement that moves other suppliers down the ranking. Every method
' is Shared and takes the connection object, which carries the connector, the error handler and
' the parameter lookup. Errors are reported through that handler rather than thrown, so callers
' get default results instead of exceptions.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

''' <summary>
''' Holds no fields, so all state lives in the connection object and the database; the methods can
''' be called in any order, but the column names used by the SELECT builder, the two Populate
''' methods and the INSERT and UPDATE builders must stay in step.
''' </summary>
Public Class clsSupplierProduct


    ''' <summary>
    ''' Builds one entity for each row of the first table in the dataset and returns them in row
    ''' order. An empty dataset, a dataset error or an exception part-way through all give back
    ''' whatever list was built so far, which is empty in the first two cases.
    ''' </summary>
    Public Shared Function Populate_WMS_SupplierProductList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_WMS_SupplierProduct)

        ' Created before the Try so the method can still return it, possibly empty, after an error
        ' has been reported.
        Dim colData As New List(Of LANTAVIA.Entities.cls_WMS_SupplierProduct)
        Dim typSupplierProduct As LANTAVIA.Entities.cls_WMS_SupplierProduct
        Dim enuError As LANTAVIA.Enums.TrueFalseErrorType

        Try

            ' The connector reports Error when it could not inspect the dataset, False when it
            ' holds rows and True when it is empty; only False leads to reading rows.
            enuError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If enuError = LANTAVIA.Enums.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            ElseIf enuError = LANTAVIA.Enums.TrueFalseErrorType.False Then

                ' Only Tables(0) is read, so a dataset built from a query with several result sets
                ' contributes just its first.
                For Each drwData As DataRow In dtsDataset.Tables(0).Rows
                    typSupplierProduct = New LANTAVIA.Entities.cls_WMS_SupplierProduct

                    typSupplierProduct.ID = CType(drwData.Item("ID"), Long)
                    typSupplierProduct.ProductID = CType(drwData.Item("ProductID"), Long)
                    typSupplierProduct.SupplierID = CType(drwData.Item("SupplierID"), Long)
                    typSupplierProduct.ProductCode = drwData.Item("ProductCode").ToString
                    typSupplierProduct.ProductDescription = drwData.Item("ProductDescription").ToString
                    typSupplierProduct.CurrentPrice = CType(drwData.Item("CurrentPrice"), Double)
                    ' Nullable date columns are copied only when they hold a value; on DBNull the
                    ' entity keeps whatever default its date property already had, because a
                    ' direct CType of DBNull to Date would throw.
                    If Not IsDBNull(drwData.Item("CurrentDate")) Then
                        typSupplierProduct.CurrentDate = CType(drwData.Item("CurrentDate"), Date)
                    End If
                    typSupplierProduct.CurCurrencyID = CType(drwData.Item("CurCurrencyID"), Long)
                    typSupplierProduct.PreviousPrice = CType(drwData.Item("PreviousPrice"), Double)
                    If Not IsDBNull(drwData.Item("PreviousDate")) Then
                        typSupplierProduct.PreviousDate = CType(drwData.Item("PreviousDate"), Date)
                    End If
                    typSupplierProduct.PrevCurrencyID = CType(drwData.Item("PrevCurrencyID"), Long)
                    typSupplierProduct.Ranking = CType(drwData.Item("Ranking"), Integer)
                    typSupplierProduct.MinOrderQty = CDbl(drwData.Item("MinOrderQty"))
                    typSupplierProduct.OrderMultiple = CDbl(drwData.Item("OrderMultiple"))
                    typSupplierProduct.FreightDetails = drwData.Item("FreightDetails").ToString
                    typSupplierProduct.Comments = drwData.Item("Comments").ToString
                    ' Active is stored as an integer and cast straight to the YesNoType enum, so
                    ' any stored number becomes an enum value even if it matches no named member.
                    typSupplierProduct.Active = CType(drwData.Item("Active"), LANTAVIA.Enums.YesNoType)
                    If Not IsDBNull(drwData.Item("LastUpdated")) Then
                        typSupplierProduct.LastUpdated = CType(drwData.Item("LastUpdated"), Date)
                    End If
                    typSupplierProduct.UOMID = CType(drwData.Item("UOMID"), Long)
                    typSupplierProduct.LeadTime = CDec(drwData.Item("LeadTime"))
                    typSupplierProduct.ApprovalStatusID = CType(drwData.Item("ApprovalStatusID"), Long)
                    If Not IsDBNull(drwData.Item("ApprovedDate")) Then
                        typSupplierProduct.ApprovedDate = CType(drwData.Item("ApprovedDate"), Date)
                    End If
                    If Not IsDBNull(drwData.Item("ReviewDate")) Then
                        typSupplierProduct.ReviewDate = CType(drwData.Item("ReviewDate"), Date)
                    End If
                    typSupplierProduct.ApprovalNotes = drwData.Item("ApprovalNotes").ToString
                    typSupplierProduct.DelivMo = CInt(drwData.Item("DelivMo"))
                    typSupplierProduct.DelivTu = CInt(drwData.Item("DelivTu"))
                    typSupplierProduct.DelivWe = CInt(drwData.Item("DelivWe"))
                    typSupplierProduct.DelivTh = CInt(drwData.Item("DelivTh"))
                    typSupplierProduct.DelivFr = CInt(drwData.Item("DelivFr"))
                    typSupplierProduct.DelivSa = CInt(drwData.Item("DelivSa"))
                    typSupplierProduct.DelivSu = CInt(drwData.Item("DelivSu"))
                    typSupplierProduct.DirectDelivery = CType(drwData.Item("DirectDeliveryFlag"), LANTAVIA.Enums.YesNoType)
                    typSupplierProduct.TariffCode = drwData.Item("TariffCode").ToString
                    typSupplierProduct.ImportDutyPct = CDbl(drwData.Item("ImportDutyPct"))
                    typSupplierProduct.PurchaseFreightPct = CDbl(drwData.Item("PurchaseFreightPct"))
                    typSupplierProduct.Barcode = drwData.Item("Barcode").ToString

                    ' Keeps a second copy of the loaded current price, date and currency in the
                    ' _Orig fields, separate from the editable ones, so the entity still holds
                    ' what the row contained when it was read after those values are changed.
                    typSupplierProduct._OrigCurrentPrice = CType(drwData.Item("CurrentPrice"), Double)
                    If Not IsDBNull(drwData.Item("CurrentDate")) Then
                        typSupplierProduct._OrigCurrentDate = CType(drwData.Item("CurrentDate"), Date)
                    End If
                    typSupplierProduct._OrigCurCurrencyID = CType(drwData.Item("CurCurrencyID"), Long)

                    colData.Add(typSupplierProduct)
                Next

            End If

        Catch ex As Exception
            ' A failed cast in any column aborts the whole loop; rows already added stay in the
            ' list and the row that failed and all later rows are dropped.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' Never returns Nothing; callers can iterate the result without a null check.
        Return colData

    End Function

    ''' <summary>
    ''' Builds a single entity from row lRow of the first table, row 0 by default, so with an
    ''' ordered query the first row in that order wins. When the dataset is empty, in error, or lRow
    ''' is out of range, a fresh entity with default values is returned instead.
    ''' </summary>
    Public Shared Function Populate_WMS_SupplierProduct(ByVal dtsDataset As DataSet,
                                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                        Optional ByVal lRow As Long = 0
                                                        ) As LANTAVIA.Entities.cls_WMS_SupplierProduct

        ' Created up front so an empty or failed read still returns an object rather than Nothing;
        ' callers tell a miss apart by its default ID.
        Dim typSupplierProduct As New LANTAVIA.Entities.cls_WMS_SupplierProduct
        Dim drwData As DataRow
        Dim enuError As LANTAVIA.Enums.TrueFalseErrorType

        Try

            enuError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If enuError = LANTAVIA.Enums.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            ElseIf enuError = LANTAVIA.Enums.TrueFalseErrorType.False Then

                ' The Rows indexer takes an Integer, hence the CInt; an index at or past the row
                ' count throws and is caught below, leaving the default entity.
                drwData = dtsDataset.Tables(0).Rows(CInt(lRow))

                typSupplierProduct.ID = CType(drwData.Item("ID"), Long)                         '  Autonumber
                typSupplierProduct.ProductID = CType(drwData.Item("ProductID"), Long)           '  bigint
                typSupplierProduct.SupplierID = CType(drwData.Item("SupplierID"), Long)         '  bigint
                typSupplierProduct.UOMID = CType(drwData.Item("UOMID"), Long)                   '  bigint
                typSupplierProduct.ProductCode = drwData.Item("ProductCode").ToString           '  varchar(50)
                typSupplierProduct.ProductDescription = drwData.Item("ProductDescription").ToString     '  varchar(128)
                typSupplierProduct.CurrentPrice = CType(drwData.Item("CurrentPrice"), Double)           '  decimal(18,5)
                If Not IsDBNull(drwData.Item("CurrentDate")) Then
                    typSupplierProduct.CurrentDate = CType(drwData.Item("CurrentDate"), Date)           '  datetime
                End If
                typSupplierProduct.CurCurrencyID = CType(drwData.Item("CurCurrencyID"), Long)           '  bigint
                typSupplierProduct.PreviousPrice = CType(drwData.Item("PreviousPrice"), Double)         '  decimal(18,5)
                If Not IsDBNull(drwData.Item("PreviousDate")) Then
                    typSupplierProduct.PreviousDate = CType(drwData.Item("PreviousDate"), Date)         '  datetime
                End If
                typSupplierProduct.PrevCurrencyID = CType(drwData.Item("PrevCurrencyID"), Long)         '  bigint
                typSupplierProduct.Ranking = CType(drwData.Item("Ranking"), Integer)                    '  int
                typSupplierProduct.MinOrderQty = CDbl(drwData.Item("MinOrderQty"))
                typSupplierProduct.LeadTime = CDec(drwData.Item("LeadTime"))
                typSupplierProduct.OrderMultiple = CDbl(drwData.Item("OrderMultiple"))
                typSupplierProduct.FreightDetails = drwData.Item("FreightDetails").ToString     '  varchar(128)
                typSupplierProduct.Comments = drwData.Item("Comments").ToString
                typSupplierProduct.TariffCode = drwData.Item("TariffCode").ToString
                ' Goes through ToString before CDbl, so the number is parsed from its text form
                ' rather than cast from the stored value; the list version casts directly, and
                ' both must be kept in step if the column type changes.
                typSupplierProduct.ImportDutyPct = CDbl(drwData.Item("ImportDutyPct").ToString)
                typSupplierProduct.PurchaseFreightPct = CDbl(drwData.Item("PurchaseFreightPct").ToString)

                typSupplierProduct.Active = CType(drwData.Item("Active"), LANTAVIA.Enums.YesNoType)           '  int
                If Not IsDBNull(drwData.Item("LastUpdated")) Then
                    typSupplierProduct.LastUpdated = CType(drwData.Item("LastUpdated"), Date)           '  datetime
                End If
                typSupplierProduct.ApprovalStatusID = CType(drwData.Item("ApprovalStatusID"), Long)
                If Not IsDBNull(drwData.Item("ApprovedDate")) Then
                    typSupplierProduct.ApprovedDate = CType(drwData.Item("ApprovedDate"), Date)
                End If
                If Not IsDBNull(drwData.Item("ReviewDate")) Then
                    typSupplierProduct.ReviewDate = CType(drwData.Item("ReviewDate"), Date)
                End If
                typSupplierProduct.ApprovalNotes = drwData.Item("ApprovalNotes").ToString
                typSupplierProduct.Barcode = drwData.Item("Barcode").ToString
                ' The seven Deliv columns are read as integers one per weekday, in the same
                ' text-then-parse way as the percentage columns above.
                typSupplierProduct.DelivMo = CInt(drwData.Item("DelivMo").ToString)
                typSupplierProduct.DelivTu = CInt(drwData.Item("DelivTu").ToString)
                typSupplierProduct.DelivWe = CInt(drwData.Item("DelivWe").ToString)
                typSupplierProduct.DelivTh = CInt(drwData.Item("DelivTh").ToString)
                typSupplierProduct.DelivFr = CInt(drwData.Item("DelivFr").ToString)
                typSupplierProduct.DelivSa = CInt(drwData.Item("DelivSa").ToString)
                typSupplierProduct.DelivSu = CInt(drwData.Item("DelivSu").ToString)
                typSupplierProduct.DirectDelivery = CType(drwData.Item("DirectDeliveryFlag"), LANTAVIA.Enums.YesNoType)

                ' Same snapshot of loaded values into the _Orig fields as in the list version,
                ' taken after the editable fields so both start equal.
                typSupplierProduct._OrigCurrentPrice = CType(drwData.Item("CurrentPrice"), Double)           '  decimal(18,5)
                If Not IsDBNull(drwData.Item("CurrentDate")) Then
                    typSupplierProduct._OrigCurrentDate = CType(drwData.Item("CurrentDate"), Date)           '  datetime
                End If
                typSupplierProduct._OrigCurCurrencyID = CType(drwData.Item("CurCurrencyID"), Long)           '  bigint


            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' On any failure the entity may be partly filled, holding the columns read before the
        ' failing one.
        Return typSupplierProduct

    End Function

    ''' <summary>
    ''' Saves an existing row, and when the entity's _UpdateOtherRankings flag is set also moves
    ''' other suppliers of the same product and unit down one ranking place. With bWithinTxn False
    ''' the method opens, commits or rolls back its own transaction; with True it leaves all of that
    ''' to the caller's transaction. Returns True only when every step succeeded.
    ''' </summary>
    Public Shared Function UpdateWMS_SupplierProduct(ByVal typWMS_SupplierProduct As LANTAVIA.Entities.cls_WMS_SupplierProduct, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

        Dim bReturn As Boolean = False
        Dim sSQL As String = ""

        Try

            ' The UPDATE and the ranking shift are concatenated into one batch so they run in a
            ' single ExecTransaction call and succeed or fail together.
            sSQL = GetSQL_Update_WMS_SupplierProduct(typWMS_SupplierProduct, typConnection)

            ' The ranking statement excludes this row's ID, so the row just given its new Ranking
            ' is not shifted along with the others.
            If typWMS_SupplierProduct._UpdateOtherRankings Then
                sSQL &= GetSQL_UpdateOtherRankings(typWMS_SupplierProduct, typConnection)
            End If


            ' A failed BeginTransaction sets bReturn to False, but the next line assigns it again
            ' from the execute result.
            If Not bWithinTxn Then
                bReturn = (typConnection.dbcConnector.BeginTransaction())
            End If

            bReturn = (typConnection.dbcConnector.ExecTransaction(sSQL))

            ' Commit only when this method opened the transaction; inside a caller's transaction
            ' the caller decides when to commit.
            If bReturn And Not bWithinTxn Then
                bReturn = (typConnection.dbcConnector.CommitTransaction())
            End If

            ' Any failed step rolls back only a transaction this method began, then reports the
            ' connector's last error; with bWithinTxn True the caller must roll back itself after
            ' seeing False.
            If Not bReturn Then
                If Not bWithinTxn Then
                    typConnection.dbcConnector.RollbackTransaction()
                End If

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Adds a new row, copies the database-assigned identity back into the entity's ID, and
    ''' optionally shifts other rankings for the same product and unit. Transaction handling and the
    ''' meaning of bWithinTxn match the update method. Returns True only when the insert, the
    ''' optional ranking shift and any commit all succeeded.
    ''' </summary>
    Public Shared Function InsertWMS_SupplierProduct(ByVal typWMS_SupplierProduct As LANTAVIA.Entities.cls_WMS_SupplierProduct, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

        Dim bReturn As Boolean = False
        Dim sSQL As String = ""

        Try

            ' The INSERT omits ID, so the database assigns it and the entity's current ID value is
            ' not used here.
            sSQL = GetSQL_Insert_WMS_SupplierProduct(typWMS_SupplierProduct, typConnection)

            If Not bWithinTxn Then
                bReturn = (typConnection.dbcConnector.BeginTransaction())
            End If

            bReturn = (typConnection.dbcConnector.ExecTransaction(sSQL))
            ' The new ID must be read before the ranking SQL is built: that statement excludes ID
            ' <> this ID, and with the old default value the freshly inserted row would be shifted
            ' as well.
            If bReturn Then typWMS_SupplierProduct.ID = typConnection.dbcConnector.Identity

            ' Unlike the update path, the insert and the ranking shift run as two separate
            ' executions within the same transaction, because the second one needs the identity
            ' returned by the first.
            If bReturn And typWMS_SupplierProduct._UpdateOtherRankings Then
                sSQL = GetSQL_UpdateOtherRankings(typWMS_SupplierProduct, typConnection)
                bReturn = (typConnection.dbcConnector.ExecTransaction(sSQL))
            End If

            ' Commit is reached only when the insert and, if requested, the ranking shift both
            ' returned True.
            If bReturn And Not bWithinTxn Then
                bReturn = (typConnection.dbcConnector.CommitTransaction())
            End If

            ' Rollback undoes the inserted row as well as any shift, but the entity keeps the ID
            ' already copied into it.
            If Not bReturn Then

                If Not bWithinTxn Then
                    typConnection.dbcConnector.RollbackTransaction()
                End If

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Returns an UPDATE that adds one to the Ranking of every other row for the same product and
    ''' unit whose Ranking is at or below the entity's position in the order. For example ProductID
    ''' 10, UOMID 5, Ranking 2 and ID 7: rows ranked 2, 3 and 4 for that product and unit become 3,
    ''' 4 and 5, while row 7 keeps 2, leaving rank 2 to the entity alone.
    ''' </summary>
    Public Shared Function GetSQL_UpdateOtherRankings(ByVal typSupplierProduct As LANTAVIA.Entities.cls_WMS_SupplierProduct, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            ' Leads with a space so the text can be appended straight after another statement, as
            ' the update method does.
            sSQL = " UPDATE WMS_SupplierProduct SET Ranking = Ranking + 1 WHERE ProductID = " & typSupplierProduct.ProductID
            ' Uses >= so the row currently holding the target rank is pushed down too; rows ranked
            ' above it are untouched, and gaps in the sequence are kept, not closed.
            sSQL &= " AND Ranking >= " & typSupplierProduct.Ranking
            sSQL &= " AND UOMID = " & typSupplierProduct.UOMID
            ' Excluding the entity's own ID matters both on update, where the row already carries
            ' the new rank, and on insert, where the new ID has been read first.
            sSQL &= " AND ID <> " & typSupplierProduct.ID

        Catch ex As Exception
            ' On failure the caller receives an EXEC of LogCriticalError with this method's name
            ' in place of the UPDATE, so executing the result does not run a half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds an INSERT listing the column names and then a VALUES list in the same order; adding
    ''' or removing a column means changing both lists at the same position, or values will land in
    ''' the wrong columns.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_SupplierProduct(ByVal typWMS_SupplierProduct As LANTAVIA.Entities.cls_WMS_SupplierProduct, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""
        Dim typSupplierProduct As LANTAVIA.Entities.cls_WMS_SupplierProduct

        Try
            typSupplierProduct = typWMS_SupplierProduct
            ' Starts with a space so the statement can also be appended to other SQL text.
            sSQL = " INSERT INTO [WMS_SupplierProduct] "
            sSQL &= " ( "
            sSQL &= "  [ProductID] "                               '  bigint
            sSQL &= ", [SupplierID] "                              '  bigint
            sSQL &= ", [UOMID] "                                   '  bigint
            sSQL &= ", [ProductCode] "                             '  varchar(50)
            sSQL &= ", [ProductDescription] "                      '  varchar(128)
            sSQL &= ", [CurrentPrice] "                            '  decimal(18,5)
            sSQL &= ", [CurrentDate] "                             '  datetime
            sSQL &= ", [CurCurrencyID] "                           '  bigint
            sSQL &= ", [PreviousPrice] "                           '  decimal(18,5)
            sSQL &= ", [PreviousDate] "                            '  datetime
            sSQL &= ", [PrevCurrencyID] "                          '  bigint
            sSQL &= ", [Ranking] "                                 '  int
            sSQL &= ", [MinOrderQty] "                             '  decimal(18,5)
            sSQL &= ", [LeadTime] "                                '  decimal
            sSQL &= ", [OrderMultiple] "                           '  decimal(18,5)
            sSQL &= ", [FreightDetails] "                          '  varchar(128)
            sSQL &= ", [Comments] "
            sSQL &= ", [TariffCode] "
            sSQL &= ", [ImportDutyPct] "
            sSQL &= ", [PurchaseFreightPct] "
            sSQL &= ", [Active] "                                  '  bit
            sSQL &= ", [ApprovalStatusID] "                        '  bigint
            sSQL &= ", [ApprovedDate] "                            '  datetime
            sSQL &= ", [ReviewDate] "                              '  datetime
            sSQL &= ", [ApprovalNotes] "                           '  varchar(50)
            sSQL &= ", [Barcode] "
            sSQL &= ", [DelivMo] "
            sSQL &= ", [DelivTu] "
            sSQL &= ", [DelivWe] "
            sSQL &= ", [DelivTh] "
            sSQL &= ", [DelivFr] "
            sSQL &= ", [DelivSa] "
            sSQL &= ", [DelivSu] "
            sSQL &= ", [DirectDeliveryFlag] "
            sSQL &= ", [LastUpdated] "                             '  datetime
            sSQL &= " ) "
            sSQL &= " VALUES "
            sSQL &= " ( "
            ' Numeric fields are appended with &, so each value enters the statement as VB's own
            ' text form of the number.
            sSQL &= "  " & typSupplierProduct.ProductID                         '  bigint
            sSQL &= ", " & typSupplierProduct.SupplierID                        '  bigint
            sSQL &= ", " & typSupplierProduct.UOMID                             '  bigint
            ' Text fields go through the connector's Str2SQL and dates through Date2SQL, whose
            ' output is placed in the statement as the literal for that column.
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSupplierProduct.ProductCode)
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSupplierProduct.ProductDescription)
            sSQL &= ", " & typSupplierProduct.CurrentPrice
            sSQL &= ", " & typConnection.dbcConnector.Date2SQL(typSupplierProduct.CurrentDate)           '  datetime
            sSQL &= ", " & typSupplierProduct.CurCurrencyID                     '  bigint
            sSQL &= ", " & typSupplierProduct.PreviousPrice
            sSQL &= ", " & typConnection.dbcConnector.Date2SQL(typSupplierProduct.PreviousDate)           '  datetime
            sSQL &= ", " & typSupplierProduct.PrevCurrencyID                    '  bigint
            sSQL &= ", " & typSupplierProduct.Ranking                           '  int
            sSQL &= ", " & typSupplierProduct.MinOrderQty
            sSQL &= ", " & typSupplierProduct.LeadTime
            sSQL &= ", " & typSupplierProduct.OrderMultiple
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSupplierProduct.FreightDetails)
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSupplierProduct.Comments)
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSupplierProduct.TariffCode)
            sSQL &= ", " & typSupplierProduct.ImportDutyPct
            sSQL &= ", " & typSupplierProduct.PurchaseFreightPct
            ' The YesNoType enums are written as their integer value to match the integer form the
            ' Populate methods read back.
            sSQL &= ", " & CInt(typSupplierProduct.Active)
            sSQL &= ", " & typSupplierProduct.ApprovalStatusID
            sSQL &= ", " & typConnection.dbcConnector.Date2SQL(typSupplierProduct.ApprovedDate)
            sSQL &= ", " & typConnection.dbcConnector.Date2SQL(typSupplierProduct.ReviewDate)
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSupplierProduct.ApprovalNotes)
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typSupplierProduct.Barcode)
            sSQL &= ", " & typSupplierProduct.DelivMo
            sSQL &= ", " & typSupplierProduct.DelivTu
            sSQL &= ", " & typSupplierProduct.DelivWe
            sSQL &= ", " & typSupplierProduct.DelivTh
            sSQL &= ", " & typSupplierProduct.DelivFr
            sSQL &= ", " & typSupplierProduct.DelivSa
            sSQL &= ", " & typSupplierProduct.DelivSu
            sSQL &= ", " & CInt(typSupplierProduct.DirectDelivery)
            ' LastUpdated is taken from the server clock with getdate(), whatever the entity's
            ' LastUpdated holds.
            sSQL &= ", getdate() "
            sSQL &= " ) "

        Catch ex As Exception
            ' Same LogCriticalError fallback as the other builders, returned instead of a partial
            ' INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites every stored column except ID from the entity, targeting
    ''' the row whose ID equals the entity's ID. Fields the caller never set are written with the
    ''' entity's defaults, so the entity should first be loaded from the row.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_SupplierProduct(ByVal typWMS_SupplierProduct As LANTAVIA.Entities.cls_WMS_SupplierProduct, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""
        Dim typSupplierProduct As LANTAVIA.Entities.cls_WMS_SupplierProduct

        Try
            typSupplierProduct = typWMS_SupplierProduct

            sSQL = " UPDATE [WMS_SupplierProduct] "
            sSQL &= " SET "
            ' ProductID, SupplierID and UOMID are also rewritten, so the row can be moved to
            ' another product, supplier or unit by changing those fields before saving.
            sSQL &= "  [ProductID] = " & typSupplierProduct.ProductID                         '  bigint
            sSQL &= ", [SupplierID] = " & typSupplierProduct.SupplierID                        '  bigint
            sSQL &= ", [UOMID] = " & typSupplierProduct.UOMID                             '  bigint
            sSQL &= ", [ProductCode] = " & typConnection.dbcConnector.Str2SQL(typSupplierProduct.ProductCode)
            sSQL &= ", [ProductDescription] = " & typConnection.dbcConnector.Str2SQL(typSupplierProduct.ProductDescription)
            sSQL &= ", [CurrentPrice] = " & typSupplierProduct.CurrentPrice
            sSQL &= ", [CurrentDate] = " & typConnection.dbcConnector.Date2SQL(typSupplierProduct.CurrentDate)           '  datetime
            sSQL &= ", [CurCurrencyID] = " & typSupplierProduct.CurCurrencyID                     '  bigint
            sSQL &= ", [PreviousPrice] = " & typSupplierProduct.PreviousPrice
            sSQL &= ", [PreviousDate] = " & typConnection.dbcConnector.Date2SQL(typSupplierProduct.PreviousDate)           '  datetime
            sSQL &= ", [PrevCurrencyID] = " & typSupplierProduct.PrevCurrencyID                    '  bigint
            sSQL &= ", [Ranking] = " & typSupplierProduct.Ranking                           '  int
            sSQL &= ", [MinOrderQty] = " & typSupplierProduct.MinOrderQty
            sSQL &= ", [LeadTime] = " & typSupplierProduct.LeadTime
            sSQL &= ", [OrderMultiple] = " & typSupplierProduct.OrderMultiple
            sSQL &= ", [FreightDetails] = " & typConnection.dbcConnector.Str2SQL(typSupplierProduct.FreightDetails)
            sSQL &= ", [Comments] = " & typConnection.dbcConnector.Str2SQL(typSupplierProduct.Comments)
            sSQL &= ", [TariffCode] = " & typConnection.dbcConnector.Str2SQL(typSupplierProduct.TariffCode)
            sSQL &= ", [ImportDutyPct] = " & typSupplierProduct.ImportDutyPct
            sSQL &= ", [PurchaseFreightPct] = " & typSupplierProduct.PurchaseFreightPct
            sSQL &= ", [ApprovalStatusID] = " & typSupplierProduct.ApprovalStatusID
            sSQL &= ", [ApprovedDate] = " & typConnection.dbcConnector.Date2SQL(typSupplierProduct.ApprovedDate)
            sSQL &= ", [ReviewDate] = " & typConnection.dbcConnector.Date2SQL(typSupplierProduct.ReviewDate)
            sSQL &= ", [ApprovalNotes] = " & typConnection.dbcConnector.Str2SQL(typSupplierProduct.ApprovalNotes)
            sSQL &= ", [Barcode] = " & typConnection.dbcConnector.Str2SQL(typSupplierProduct.Barcode)
            sSQL &= ", [DelivMo] = " & typSupplierProduct.DelivMo
            sSQL &= ", [DelivTu] = " & typSupplierProduct.DelivTu
            sSQL &= ", [DelivWe] = " & typSupplierProduct.DelivWe
            sSQL &= ", [DelivTh] = " & typSupplierProduct.DelivTh
            sSQL &= ", [DelivFr] = " & typSupplierProduct.DelivFr
            sSQL &= ", [DelivSa] = " & typSupplierProduct.DelivSa
            sSQL &= ", [DelivSu] = " & typSupplierProduct.DelivSu
            sSQL &= ", [DirectDeliveryFlag] = " & CInt(typSupplierProduct.DirectDelivery)
            sSQL &= ", [Active] = " & CInt(typSupplierProduct.Active)
            ' As on insert, the server time replaces LastUpdated and the entity's value is
            ' ignored.
            sSQL &= ", [LastUpdated] = getdate() "
            ' The row is matched by ID alone; an entity whose ID matches no row leaves the table
            ' unchanged.
            sSQL &= " WHERE "
            sSQL &= " [ID] "
            sSQL &= " = "
            sSQL &= typSupplierProduct.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function



    ''' <summary>
    ''' Builds a DELETE for the single row matching the entity's ID; it does not renumber the
    ''' remaining rankings, so a gap is left where the deleted rank was.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_SupplierProduct(ByVal typWMS_SupplierProduct As LANTAVIA.Entities.cls_WMS_SupplierProduct, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [WMS_SupplierProduct] "
            sSQL &= " WHERE "
            ' Only the ID is read from the entity, so an entity holding just the ID is enough.
            sSQL &= " [ID] = " & typWMS_SupplierProduct.ID

        Catch ex As Exception
            ' The same LogCriticalError fallback keeps a failed build from returning an
            ' unconditional DELETE.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds the SELECT that every read in this class uses, listing exactly the columns the
    ''' Populate methods expect. sCondition is appended as given after the FROM clause, so it must
    ''' begin with a space and may hold WHERE, ORDER BY or both; an empty condition selects the
    ''' whole table.
    ''' </summary>
    Public Shared Function GetSQL_WMS_SupplierProduct(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                        Optional ByVal sCondition As String = "",
                                                        Optional ByVal bTopOneOnly As Boolean = False) As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            ' TOP 1 goes directly after SELECT; with an ORDER BY in sCondition it keeps the first
            ' row of that order.
            If bTopOneOnly Then
                sSQL &= " TOP 1 "
            End If
            ' The first column has no leading comma, so TOP 1 or nothing sits between SELECT and
            ' [ID] and either form stays valid.
            sSQL &= "  [ID] "
            sSQL &= ", [ProductID] "
            sSQL &= ", [SupplierID] "
            sSQL &= ", [UOMID] "
            sSQL &= ", [ProductCode] "
            sSQL &= ", [ProductDescription] "
            sSQL &= ", [CurrentPrice] "
            sSQL &= ", [CurrentDate] "
            sSQL &= ", [CurCurrencyID] "
            sSQL &= ", [PreviousPrice] "
            sSQL &= ", [PreviousDate] "
            sSQL &= ", [PrevCurrencyID] "
            sSQL &= ", [Ranking] "
            sSQL &= ", [MinOrderQty] "
            sSQL &= ", [LeadTime] "
            sSQL &= ", [OrderMultiple] "
            sSQL &= ", [FreightDetails] "
            sSQL &= ", [Comments] "
            sSQL &= ", [TariffCode] "
            sSQL &= ", [ImportDutyPct]"
            sSQL &= ", [PurchaseFreightPct]"
            sSQL &= ", [Active] "
            sSQL &= ", [ApprovalStatusID] "
            sSQL &= ", [ApprovedDate] "
            sSQL &= ", [ReviewDate] "
            sSQL &= ", [ApprovalNotes] "
            sSQL &= ", [Barcode] "
            sSQL &= ", [DelivMo] "
            sSQL &= ", [DelivTu] "
            sSQL &= ", [DelivWe] "
            sSQL &= ", [DelivTh] "
            sSQL &= ", [DelivFr] "
            sSQL &= ", [DelivSa] "
            sSQL &= ", [DelivSu] "
            sSQL &= ", [DirectDeliveryFlag] "
            sSQL &= ", [LastUpdated] "
            sSQL &= " FROM [WMS_SupplierProduct] "
            ' Whatever the caller passes is joined without checks; callers in this class always
            ' pass text built from numbers and fixed keywords.
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Loads one supplier-product by its ID, returning a default entity when no row has that ID.
    ''' </summary>
    Public Shared Function GetWMS_SupplierProduct(ByVal lWMS_SupplierProductID As Long,
                                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars
                                                    ) As LANTAVIA.Entities.cls_WMS_SupplierProduct

        Dim typWMS_SupplierProduct As New LANTAVIA.Entities.cls_WMS_SupplierProduct
        Dim sSearchClause As String

        Try

            ' Delegates to the clause-based overload, which reads the first row of the result.
            sSearchClause = " WHERE [ID] = " & lWMS_SupplierProductID
            typWMS_SupplierProduct = GetWMS_SupplierProduct(sSearchClause, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typWMS_SupplierProduct

    End Function

    ''' <summary>
    ''' Finds the supplier-product for a given supplier and product, optionally narrowed to one
    ''' unit, and returns the lowest-ranked match. lUOMID lets the caller name a unit that is turned
    ''' into the product's alternate-unit ID when lProdAltUOMID is not given. The currency code can
    ''' be fetched in the same call.
    ''' </summary>
    Public Shared Function GetWMS_SupplierProduct(ByVal lSupplierID As Long,
                                                    ByVal lProductID As Long,
                                                    ByVal lProdAltUOMID As Long,
                                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                    Optional ByVal bInclCurrencyDesc As Boolean = False,
                                                    Optional ByVal bInclInactive As Boolean = False,
                                                    Optional lUOMID As Long = 0
                                                    ) As LANTAVIA.Entities.cls_WMS_SupplierProduct

        Dim typWMS_SupplierProduct As New LANTAVIA.Entities.cls_WMS_SupplierProduct
        Dim sSearchClause As String = ""

        Try

            ' An explicit lProdAltUOMID always wins; lUOMID is only looked up when it is positive
            ' and no alternate ID was passed.
            If lUOMID > 0 And lProdAltUOMID = 0 Then
                lProdAltUOMID = clsProdAltUOM.GetProdAltUOM(typConnection, 0, lProductID, lUOMID).ID
            End If

            sSearchClause = " WHERE ProductID = " & lProductID
            sSearchClause &= " AND SupplierID = " & lSupplierID
            ' A zero or negative unit ID adds no unit filter, so rows for all units of that
            ' product and supplier are candidates.
            If lProdAltUOMID > 0 Then
                sSearchClause &= " AND UOMID = " & lProdAltUOMID
            End If
            ' By default only Active rows count; appending the enum writes its numeric value into
            ' the SQL.
            If Not bInclInactive Then
                sSearchClause &= " AND Active = " & LANTAVIA.Enums.YesNoType.Yes
            End If
            ' Sorting by Ranking makes the row with the smallest ranking number the one returned,
            ' because the single-row Populate reads row 0.
            sSearchClause &= " ORDER BY Ranking "
            ' TOP 1 is not requested; all matching rows are fetched and only the first is used.
            typWMS_SupplierProduct = GetWMS_SupplierProduct(sSearchClause, typConnection, False)

            ' The code is looked up in the CURRENCY_TYPE parameter set by the entity's
            ' CurCurrencyID, and when nothing matched that is the entity's default currency ID.
            If bInclCurrencyDesc Then
                typWMS_SupplierProduct._CurrencyCode = typConnection.prmParameters.GetParamClass("CURRENCY_TYPE", typWMS_SupplierProduct.CurCurrencyID).Code
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typWMS_SupplierProduct

    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and turns the first returned row into an entity, which
    ''' is the shared path for the other single-row lookups. With bTopOneOnly True the database
    ''' returns at most one row.
    ''' </summary>
    Public Shared Function GetWMS_SupplierProduct(ByVal sSearchClause As String,
                                                  ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                  Optional ByVal bTopOneOnly As Boolean = False
                                                  ) As LANTAVIA.Entities.cls_WMS_SupplierProduct

        Dim typWMS_SupplierProduct As New LANTAVIA.Entities.cls_WMS_SupplierProduct
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_WMS_SupplierProduct(typConnection, sSearchClause, bTopOneOnly)
            ' GetDataSet is called inline, so a failed query reaches Populate, whose emptiness
            ' check reports the connector's error and returns a default entity.
            typWMS_SupplierProduct = Populate_WMS_SupplierProduct(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typWMS_SupplierProduct

    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and returns every row as an entity, in the order the
    ''' clause sets, or an empty list when nothing matched or an error was reported.
    ''' </summary>
    Public Shared Function GetWMS_SupplierProductList(ByVal sSearchClause As String,
                                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars
                                                     ) As List(Of LANTAVIA.Entities.cls_WMS_SupplierProduct)

        Dim colData As New List(Of LANTAVIA.Entities.cls_WMS_SupplierProduct)
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_WMS_SupplierProduct(typConnection, sSearchClause)
            ' No TOP 1 is ever applied here, so the full result set is loaded into memory.
            colData = Populate_WMS_SupplierProductList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return colData

    End Function

    ''' <summary>
    ''' Picks the preferred active supplier for a product in a given alternate unit, across all
    ''' suppliers. A default entity is returned when no active row exists.
    ''' </summary>
    Public Shared Function GetBestSupplier(ByVal lProductID As Long,
                                           ByVal lProdAltUOMID As Long,
                                           ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars
                                          ) As LANTAVIA.Entities.cls_WMS_SupplierProduct

        Dim typWMS_SupplierProduct As New LANTAVIA.Entities.cls_WMS_SupplierProduct
        Dim sSearchClause As String

        Try

            ' The unit filter is always applied, so an ID of 0 matches only rows stored with UOMID
            ' 0.
            sSearchClause = " WHERE ProductID = " & lProductID
            sSearchClause &= " AND UOMID = " & lProdAltUOMID
            sSearchClause &= " AND Active = " & LANTAVIA.Enums.YesNoType.Yes
            ' Rows sort by smallest Ranking, and between equal rankings by the newest CurrentDate,
            ' so with two suppliers both ranked 1 the one with the later price date is chosen;
            ' ProductID is fixed by the WHERE and has no effect on the order.
            sSearchClause &= " ORDER BY ProductID, Ranking, CurrentDate DESC "
            typWMS_SupplierProduct = GetWMS_SupplierProduct(sSearchClause, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typWMS_SupplierProduct

    End Function

    ''' <summary>
    ''' Tells whether another row for the same product and unit already holds rank iRank, ignoring
    ''' the row with ID lExcludeID. Pass the row's own ID when editing and 0 or any unused ID when
    ''' adding. Returns False both when the rank is free and when the check failed.
    ''' </summary>
    Public Shared Function IsExistRanking(ByVal lProductID As Long, ByVal iRank As Integer, ByVal lProdAltUOMID As Long, ByVal lExcludeID As Long, ByVal typConnection As IConnectionVars) As Boolean

        Dim sSQL As String = ""
        Dim dtsDataset As DataSet
        Dim enuError As LANTAVIA.Enums.TrueFalseErrorType

        Try

            ' Active is not filtered, so inactive rows also count as holding a rank.
            sSQL = "SELECT ID FROM WMS_SupplierProduct "
            sSQL &= " WHERE ProductID = " & lProductID
            sSQL &= " AND Ranking = " & iRank
            sSQL &= " AND UOMID = " & lProdAltUOMID
            sSQL &= " AND ID <> " & lExcludeID


            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' The connector's False means rows came back, so some other row already has this rank.
            enuError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case enuError
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False

                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' True here means the rank is taken.
                    Return True

                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns the highest Ranking stored for a product and alternate unit, inactive rows included,
    ''' so a caller can place a new supplier after the last one. Gives 0 when no such rows exist or
    ''' an error was reported.
    ''' </summary>
    Public Shared Function GetBiggestRanking(ByVal lProductID As Long, ByVal lProdAltUOMID As Long, ByVal typConnection As IConnectionVars) As Integer

        Dim sSQL As String = ""
        Dim iBiggestRanking As Integer = 0
        Dim dtsDataset As DataSet
        Dim enuError As LANTAVIA.Enums.TrueFalseErrorType

        Try

            ' MAX over no rows gives one row holding NULL instead of an empty result set.
            sSQL = "SELECT MAX(Ranking) AS Ranking FROM WMS_SupplierProduct WHERE ProductID = " & lProductID & " AND UOMID = " & lProdAltUOMID
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            enuError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case enuError
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Exit Select

                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    ' Val of the text form turns a NULL maximum, whose ToString is an empty
                    ' string, into 0; for example ranks 1, 2 and 4 give 4, and no rows give 0.
                    iBiggestRanking = CInt(Val(dtsDataset.Tables(0).Rows(0).Item("Ranking").ToString))
                    Exit Select
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' The initial 0 is returned for the Error and empty cases, so a caller adding one to the
        ' result starts a new product at rank 1.
        Return iBiggestRanking

    End Function

End Class
