''' <summary>
''' Reads, writes and totals the package lines of shipments stored in OrderShipmentDetail, together
''' with their barcode labels in OrderShipmentDetailLabel. All of it runs through Shared functions
''' that take an IConnectionVars for its database connector and error handler. Reads go from a
''' GetSQL_ builder, which wraps a SELECT in a derived table so a caller's WHERE or ORDER BY text
''' can be appended, through the connector's GetDataSet, to a Populate_ function that maps DataRow
''' columns onto entity properties. The single-row mapper also loads that detail's labels and links
''' each one back to it. For a whole customer order, SaveOrderShipmentDetails deletes and reinserts
''' the details and gives each entity its new identity, which SaveOrderShipmentDetailLabels then
''' reads, so it has to run first. Errors go to the handler instead of being thrown, so callers get
''' back an empty entity, an empty list, False, Nothing or a logging statement.
''' </summary>
Public Class clsCustomerOrderShipmentDetail

#Region "Order Shipment Detail Retrieval"

  ''' <summary>
  ''' Maps every row of the first table into a detail entity, copying eleven columns. Unlike
  ''' Populate_OrderShipmentDetail, it neither reads CommodityID nor loads labels, so entities in
  ''' this list carry no labels. Rows are read only when DatasetIsEmpty reports IsFalse. IsTrue
  ''' leaves the list empty, and Errored reports the connector's stored exception. Either way the
  ''' list created above is returned, never Nothing.
  ''' </summary>
  Public Shared Function Populate_OrderShipmentDetailList(ByVal dtsDataset As DataSet, _
                                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_CustomerOrderShipmentDetail)

    'Declare and instantiate a generic list of Order Detail classes.
    Dim colOrderShipmentDetailList As New List(Of LANTAVIA.Entities.cls_CustomerOrderShipmentDetail)
    Dim enmTrueFalseError As LANTAVIA.Enums.TrueFalseErrorType

    Try 'to check for an empty dataset.
      enmTrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

      'If an error occurred then handle it.
      If enmTrueFalseError = LANTAVIA.Enums.TrueFalseErrorType.Errored Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                         typConnection.dbcConnector.GetErrorException(), _
                                         MsgBoxStyle.Critical)
      ElseIf enmTrueFalseError = LANTAVIA.Enums.TrueFalseErrorType.IsFalse Then
        ' A NULL in any column makes its CLng, CInt or CDec conversion throw. The Catch then
        ' reports it, and the returned list holds only the rows converted before that one.
        For Each objRow As DataRow In dtsDataset.Tables(0).Rows

          'Declare and instantiate a new Order Detail class instance.
          Dim typOrderShipmentDetail As New LANTAVIA.Entities.cls_CustomerOrderShipmentDetail

          'Fill in all details for Order Detail from the retrieved row data
          typOrderShipmentDetail.ID = CLng(objRow.Item("ID"))
          typOrderShipmentDetail.ReferenceTypeID = CLng(objRow.Item("ReferenceTypeID"))
          typOrderShipmentDetail.ReferenceID = CLng(objRow.Item("ReferenceID"))
          typOrderShipmentDetail.Qty = CInt(objRow.Item("Qty"))
          typOrderShipmentDetail.PackageTypeID = CLng(objRow.Item("PackageTypeID"))
          typOrderShipmentDetail.PackageWeight = CDec(objRow.Item("PackageWeight"))
          typOrderShipmentDetail.TotalWeight = CDec(objRow.Item("TotalWeight"))
          typOrderShipmentDetail.Length = CDec(objRow.Item("Length"))
          typOrderShipmentDetail.Width = CDec(objRow.Item("Width"))
          typOrderShipmentDetail.Height = CDec(objRow.Item("Height"))
          typOrderShipmentDetail.Volume = CDec(objRow.Item("Volume"))

          colOrderShipmentDetailList.Add(typOrderShipmentDetail)

        Next

      Else
        'There is no data to process
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    'Return the list of Order Shipment Details
    Return colOrderShipmentDetailList

  End Function

  ''' <summary>
  ''' Follows the same steps as the String overload of GetOrderShipmentDetail. The clause is
  ''' appended to the wrapped SELECT and only row 0 is mapped, so with several matches the first one
  ''' in the result's order wins. With no match, the fresh entity from Populate_OrderShipmentDetail
  ''' comes back with default property values rather than Nothing.
  ''' </summary>
  Public Shared Function GetCustomerOrderShipmentDetail(ByVal sSearchClause As String,
                                            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_CustomerOrderShipmentDetail

    Dim typCustomerOrderShipmentDetail As New LANTAVIA.Entities.cls_CustomerOrderShipmentDetail

    Try
      Dim sSQL As String = ""

      sSQL = clsCustomerOrderShipmentDetail.GetSQL_CustomerOrderShipmentDetail(typConnection, sSearchClause)
      typCustomerOrderShipmentDetail = clsCustomerOrderShipmentDetail.Populate_OrderShipmentDetail(typConnection.dbcConnector.GetDataSet(sSQL),
                                                                               typConnection,
                                                                               0)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typCustomerOrderShipmentDetail

  End Function

  ''' <summary>
  ''' Builds the detail SELECT used by every detail read here. Wrapping it in the derived table
  ''' [CustomerOrderShipmentDetail] lets sCondition refer to the computed PackageCode and
  ''' CommodityID and to a plain [ID]. sCondition is appended as raw SQL text, so it must be a
  ''' complete clause such as "WHERE ID = 5" or "WHERE ... ORDER BY ID". When it is omitted, every
  ''' detail that has a package type is returned.
  ''' </summary>
  Public Shared Function GetSQL_CustomerOrderShipmentDetail(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

    Dim sSQL As String = ""

    Try
      sSQL = " SELECT * FROM ("                                 & vbNewLine
      sSQL &= " SELECT "                                        & vbNewLine
      ' ID is qualified because the joined PARAM table also has an ID column, which would make a
      ' bare [ID] ambiguous inside the inner query.
      sSQL &= "  OrderShipmentDetail.[ID] "                     & vbNewLine
      sSQL &= ", [ReferenceTypeID] "                            & vbNewLine
      sSQL &= ", [ReferenceID] "                                & vbNewLine
      sSQL &= ", [Qty] "                                        & vbNewLine
      sSQL &= ", [PackageTypeID] "                              & vbNewLine
      sSQL &= ", P_PACKAGETYPE.Code AS PackageCode "            & vbNewLine
      sSQL &= ", [PackageWeight] "                              & vbNewLine
      sSQL &= ", [TotalWeight] "                                & vbNewLine
      sSQL &= ", [Length] "                                     & vbNewLine
      sSQL &= ", [Width] "                                      & vbNewLine
      sSQL &= ", [Height] "                                     & vbNewLine
      sSQL &= ", [Volume] "                                     & vbNewLine
      ' CommodityID comes from NumField8 of the package type's PARAM row, written in the SQL
      ' Server "alias = expression" form.
      sSQL &= ", CommodityID = P_PACKAGETYPE.NumField8 "        & vbNewLine
      sSQL &= " FROM OrderShipmentDetail "                      & vbNewLine
      ' This is an inner JOIN, so a detail whose PackageTypeID has no PARAM row is left out of
      ' every read. No vbNewLine is added on this line; the leading space of the next piece keeps
      ' the tokens apart.
      sSQL &= " JOIN PARAM P_PACKAGETYPE ON OrderShipmentDetail.PackageTypeID = P_PACKAGETYPE.ID " 
      sSQL &= " ) AS [CustomerOrderShipmentDetail] "            & vbNewLine
      sSQL &= sCondition                                        & vbNewLine
    Catch ex As Exception
      ' On failure the caller gets a statement that runs the LogCriticalError procedure with this
      ' method's name, instead of a half-built query.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           ex, _
                                           MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Appends one entity per row of the first table to the order's CustomerOrderShipmentDetails
  ''' without clearing what is already there, so calling it twice duplicates the lines. Each row
  ''' goes through Populate_OrderShipmentDetail, which repeats the empty check and issues one label
  ''' query per row. An empty table runs no iterations and returns True. An exception returns False,
  ''' and rows added before it stay in the list.
  ''' </summary>
  Public Shared Function PopulateOrderShipmentDetails(ByVal typCustomerOrder As LANTAVIA.Entities.cls_CustomerOrder, ByVal dtsDataset As DataSet, _
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    Try
      Dim i As Integer
      Dim cOrderShipmentDetail As LANTAVIA.Entities.cls_CustomerOrderShipmentDetail

      For i = 0 To dtsDataset.Tables(0).Rows.Count - 1
        cOrderShipmentDetail = clsCustomerOrderShipmentDetail.Populate_OrderShipmentDetail(dtsDataset, typConnection, i)

        typCustomerOrder.CustomerOrderShipmentDetails.Add(cOrderShipmentDetail)
      Next i

      Return True

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           ex, _
                                           MsgBoxStyle.Critical)

      Return False
    End Try

  End Function

  ''' <summary>
  ''' Loads the order's details as a DataSet and returns it prepared for rows to be added locally.
  ''' The table is renamed, ID becomes an auto-incrementing primary key, and the loaded rows are
  ''' accepted as unchanged. For order 42 the filter reads "WHERE ReferenceTypeID =
  ''' &lt;eCustomerOrder as integer&gt; AND ReferenceID = 42 ORDER BY ID". If an exception occurs,
  ''' no Return is reached and the caller gets Nothing.
  ''' </summary>
  Public Shared Function GetCustomerOrderShipmentDetails(ByVal typCustomerOrder As LANTAVIA.Entities.cls_CustomerOrder,
                                             ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataSet
    Try
      Dim dtsDataset As DataSet
      Dim sSQL As String = ""

      sSQL = clsCustomerOrderShipmentDetail.GetSQL_CustomerOrderShipmentDetail(typConnection,
             "WHERE ReferenceTypeID = " & CInt(LANTAVIA.Enums.ReferenceType.eCustomerOrder) &
             " AND ReferenceID = " & typCustomerOrder.ID &
             " ORDER BY ID")

      dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

      ' set default properties.

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case LANTAVIA.Enums.TrueFalseErrorType.Errored
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                               typConnection.dbcConnector.GetErrorException(),
                                               MsgBoxStyle.Critical)
        ' Both IsTrue and IsFalse land here, so an empty result still gets its defaults, its table
        ' name and AcceptChanges. Only Errored skips these steps.
        Case Else
          gcmlFunction.SetDefault(dtsDataset, "")
          gcmlFunction.MakeDefault(dtsDataset, "")

          ' Gives the table a fixed name, "ShipmentDetails", that callers can address it by.
          dtsDataset.Tables(0).TableName = "ShipmentDetails"
          ' AcceptChanges marks every row Unchanged and makes the current values the originals, so
          ' only edits made after this point show as modifications.
          dtsDataset.AcceptChanges()

      End Select

      ' A DataColumn refuses AutoIncrement while it has a default value, so the default is cleared
      ' to DBNull first. These lines also run after the Errored branch; if that left no table, the
      ' exception is caught below.
      dtsDataset.Tables(0).Columns("ID").DefaultValue = Nothing
      dtsDataset.Tables(0).Columns("ID").AutoIncrement = True
      ' Now.Ticks counts 100-nanosecond units and is in the hundreds of quadrillions. Seeding with
      ' it starts locally added rows at a huge ID, each next row one higher. This keeps them apart
      ' from loaded IDs, as long as those are smaller.
      dtsDataset.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks

      Dim keys(0) As DataColumn

      keys(0) = dtsDataset.Tables(0).Columns("ID")
      ' The primary key enforces unique IDs within the table and lets rows be found by ID with
      ' Rows.Find.
      dtsDataset.Tables(0).PrimaryKey = keys

      Return dtsDataset

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Maps row iRow of the first table into one detail entity, including CommodityID. It then runs
  ''' one more query for that detail's labels and points each label back at this entity. iRow must
  ''' lie within the table; an out-of-range index throws and is reported, leaving a partly filled
  ''' entity. An empty or errored result returns the new entity with default values.
  ''' </summary>
  Public Shared Function Populate_OrderShipmentDetail(ByVal dtsDataset As DataSet, _
                                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                                Optional ByVal iRow As Integer = 0) As LANTAVIA.Entities.cls_CustomerOrderShipmentDetail

    Dim typOrderShipmentDetail As New LANTAVIA.Entities.cls_CustomerOrderShipmentDetail
    Dim enmTrueFalseError As LANTAVIA.Enums.TrueFalseErrorType

    Try 'to check for an empty dataset.
      enmTrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

      'If an error occurred then handle it.
      If enmTrueFalseError = LANTAVIA.Enums.TrueFalseErrorType.Errored Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                         typConnection.dbcConnector.GetErrorException(), _
                                         MsgBoxStyle.Critical)

      ElseIf enmTrueFalseError = LANTAVIA.Enums.TrueFalseErrorType.IsFalse Then

        With dtsDataset.Tables(0).Rows(iRow)

          typOrderShipmentDetail.ID = CLng(.Item("ID"))
          typOrderShipmentDetail.ReferenceTypeID = CLng(.Item("ReferenceTypeID"))
          typOrderShipmentDetail.ReferenceID = CLng(.Item("ReferenceID"))
          typOrderShipmentDetail.Qty = CInt(.Item("Qty"))
          typOrderShipmentDetail.PackageTypeID = CLng(.Item("PackageTypeID"))
          typOrderShipmentDetail.PackageWeight = CDec(.Item("PackageWeight"))
          typOrderShipmentDetail.TotalWeight = CDec(.Item("TotalWeight"))
          typOrderShipmentDetail.Length = CDec(.Item("Length"))
          typOrderShipmentDetail.Width = CDec(.Item("Width"))
          typOrderShipmentDetail.Height = CDec(.Item("Height"))
          typOrderShipmentDetail.Volume = CDec(.Item("Volume"))
          ' CommodityID is filled only on this single-row path; the list mapper leaves it at its
          ' default.
          typOrderShipmentDetail._CommodityID = CLng(.Item("CommodityID"))
          typOrderShipmentDetail._CustomerOrderShipmentDetailLabels = clsCustomerOrderShipmentDetail.GetOrderShipmentDetailLabels(typOrderShipmentDetail.ID, typConnection)

          'Link each label to the detail it belongs to.
          If typOrderShipmentDetail._CustomerOrderShipmentDetailLabels IsNot Nothing Then
            For Each objLabel As LANTAVIA.Entities.cls_CustomerOrderShipmentDetailLabel In typOrderShipmentDetail._CustomerOrderShipmentDetailLabels
              ' The back link is what GetSQL_Insert_OrderShipmentDetailLabel reads the detail ID
              ' from at save time. That includes the new ID that SaveOrderShipmentDetails later
              ' writes into this same entity.
              objLabel._CustomerOrderShipmentDetail = typOrderShipmentDetail
            Next objLabel
          End If
        End With

      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return typOrderShipmentDetail

  End Function

#End Region

#Region "Order Shipment Detail Handling (Database)"

  ''' <summary>
  ''' Writes one detail's UPDATE inside its own transaction: begin, execute, commit. It rolls back
  ''' if either the execute or the commit reports failure. The result is True only when the commit
  ''' succeeded. Unlike InsertOrderShipmentDetail, it does not call ClearErrorException after
  ''' reporting.
  ''' </summary>
  Public Shared Function UpdateOrderShipmentDetail(ByVal typOrderShipmentDetail As LANTAVIA.Entities.cls_CustomerOrderShipmentDetail, _
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

    Dim bSuccess As Boolean = False
    Dim sSQL As String = ""

    Try
      typConnection.dbcConnector.BeginTransaction()

      sSQL = GetSQL_Update_OrderShipmentDetail(typOrderShipmentDetail, typConnection)

      bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

      If bSuccess Then
        bSuccess = typConnection.dbcConnector.CommitTransaction()
      End If

      'Check if a rollback is needed.
      If Not bSuccess Then
        typConnection.dbcConnector.RollbackTransaction()

        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                             typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
      End If

    Catch ex As Exception
      ' An exception anywhere after BeginTransaction also rolls back, so a partial attempt is not
      ' left open.
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return bSuccess

  End Function

  ''' <summary>
  ''' Uses the same begin, execute, commit sequence as UpdateOrderShipmentDetail, with the INSERT
  ''' text. The new row's ID is not read back here; SaveOrderShipmentDetails does that through
  ''' Identity() on its own insert path.
  ''' </summary>
  Public Shared Function InsertOrderShipmentDetail(ByVal typOrderShipmentDetail As LANTAVIA.Entities.cls_CustomerOrderShipmentDetail, _
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

    Dim bSuccess As Boolean = False
    Dim sSQL As String = ""

    Try
      typConnection.dbcConnector.BeginTransaction()


      sSQL = GetSQL_Insert_OrderShipmentDetail(typOrderShipmentDetail, typConnection)

      bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

      If bSuccess Then
        bSuccess = typConnection.dbcConnector.CommitTransaction()
      End If

      'Check if a rollback is needed.
      If Not bSuccess Then
        typConnection.dbcConnector.RollbackTransaction()

        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                             typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

        typConnection.dbcConnector.ClearErrorException()
      End If

    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return bSuccess

  End Function

  ''' <summary>
  ''' Builds the INSERT for one detail. ID is left out of the column list and is read back after
  ''' insertion by SaveOrderShipmentDetails. Integer values are appended as they are. Each Decimal
  ''' is written with InvariantCulture, so 12.5 becomes "12.5" even where the user's culture writes
  ''' "12,5". A comma would split it into two SQL values and break the column count. If building
  ''' fails, the LogCriticalError statement is returned instead.
  ''' </summary>
  Public Shared Function GetSQL_Insert_OrderShipmentDetail(ByVal typOrderShipmentDetail As LANTAVIA.Entities.cls_CustomerOrderShipmentDetail, _
                                             ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

    Dim sSQL As String = ""

    Try

      With typOrderShipmentDetail

        sSQL = " INSERT INTO [OrderShipmentDetail] "
        sSQL &= " ( "
        sSQL &= "  [ReferenceTypeID] "
        sSQL &= ", [ReferenceID] "
        sSQL &= ", [Qty] "
        sSQL &= ", [PackageTypeID] "
        sSQL &= ", [PackageWeight] "
        sSQL &= ", [TotalWeight] "
        sSQL &= ", [Length] "
        sSQL &= ", [Width] "
        sSQL &= ", [Height] "
        sSQL &= ", [Volume] "
        sSQL &= " ) "
        sSQL &= " VALUES "
        sSQL &= " ( "
        sSQL &= "  " & .ReferenceTypeID
        sSQL &= ", " & .ReferenceID
        sSQL &= ", " & .Qty
        sSQL &= ", " & .PackageTypeID
        sSQL &= ", " & .PackageWeight.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL &= ", " & .TotalWeight.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL &= ", " & .Length.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL &= ", " & .Width.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL &= ", " & .Height.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL &= ", " & .Volume.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL &= " ) "

      End With

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Builds the INSERT for one label. The detail ID is read through the label's
  ''' _CustomerOrderShipmentDetail link, so that link must be set and must hold the detail's current
  ''' ID. A missing link throws, is reported, and the text built so far is returned. Barcode is the
  ''' only text column and the only value passed through Str2SQL. BarcodeFormatEnum is stored as its
  ''' integer value.
  ''' </summary>
  Public Shared Function GetSQL_Insert_OrderShipmentDetailLabel(ByVal typOrderShipmentDetailLabel As LANTAVIA.Entities.cls_CustomerOrderShipmentDetailLabel, _
                                             ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

    Dim sSQL As String = ""

    Try

      With typOrderShipmentDetailLabel

        sSQL = " INSERT INTO [OrderShipmentDetailLabel] "
        sSQL &= " ( "
        sSQL &= "  [OrderShipmentDetailID] "
        sSQL &= ", [ItemNo] "
        sSQL &= ", [Barcode] "
        sSQL &= ", [BarcodeFormatEnum] "
        sSQL &= " ) "
        sSQL &= " VALUES "
        sSQL &= " ( "
        sSQL &= "  " & ._CustomerOrderShipmentDetail.ID
        sSQL &= ", " & .ItemNo
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Barcode)
        sSQL &= ", " & CInt(.BarcodeFormatEnum)
        sSQL &= " ) "

      End With

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Builds an UPDATE that overwrites all ten data columns of the row matching the entity's ID,
  ''' writing decimals with InvariantCulture as the INSERT does. For ID 42 the text ends " WHERE
  ''' [ID]  = 42". An ID that matches no row updates nothing.
  ''' </summary>
  Public Shared Function GetSQL_Update_OrderShipmentDetail(ByVal typOrderShipmentDetail As LANTAVIA.Entities.cls_CustomerOrderShipmentDetail, _
                                             ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

    Dim sSQL As String = ""

    Try

      With typOrderShipmentDetail

        sSQL = " UPDATE [OrderShipmentDetail] "
        sSQL &= " SET "
        sSQL &= "  [ReferenceTypeID] = " & .ReferenceTypeID
        sSQL &= ", [ReferenceID] = " & .ReferenceID
        sSQL &= ", [Qty] = " & .Qty
        sSQL &= ", [PackageTypeID] = " & .PackageTypeID
        sSQL &= ", [PackageWeight] = " & .PackageWeight.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL &= ", [TotalWeight] = " & .TotalWeight.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL &= ", [Length] = " & .Length.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL &= ", [Width] = " & .Width.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL &= ", [Height] = " & .Height.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL &= ", [Volume] = " & .Volume.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL &= " WHERE "
        sSQL &= " [ID] "
        sSQL &= " = "
        sSQL &= .ID

      End With

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Deletes a single detail row by its ID. The row's labels are left to
  ''' GetSQL_Delete_CustomerOrderShipmentDetailLabels.
  ''' </summary>
  Public Shared Function GetSQL_Delete_OrderShipmentDetail(ByVal typOrderShipmentDetail As LANTAVIA.Entities.cls_CustomerOrderShipmentDetail, _
                                             ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

    Dim sSQL As String = ""

    Try

      sSQL = " DELETE [OrderShipmentDetail] "
      sSQL &= " WHERE "
      sSQL &= " [ID] = "
      sSQL &= typOrderShipmentDetail.ID


    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Deletes every detail of one customer order, matched on both ReferenceID and the eCustomerOrder
  ''' type. Rows of other reference types that share the same number stay. SaveOrderShipmentDetails
  ''' runs this before reinserting.
  ''' </summary>
  Public Shared Function GetSQL_Delete_CustomerOrderShipmentDetail(ByVal typCustomerOrder As LANTAVIA.Entities.cls_CustomerOrder, _
                                                       ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

    Dim sSQL As String = ""

    Try

      sSQL = " DELETE [OrderShipmentDetail] "
      sSQL &= " WHERE "
      sSQL &= " [ReferenceID] = " & typCustomerOrder.ID
      sSQL &= " AND [ReferenceTypeID] = " & CInt(LANTAVIA.Enums.ReferenceType.eCustomerOrder)


    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Deletes all labels stored under one detail ID. SaveOrderShipmentDetailLabels puts this ahead
  ''' of that detail's inserts, so the labels are replaced rather than added a second time.
  ''' </summary>
  Public Shared Function GetSQL_Delete_CustomerOrderShipmentDetailLabels(ByVal typCustomerOrderShipmentDetail As LANTAVIA.Entities.cls_CustomerOrderShipmentDetail,
                                                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

    Dim sSQL As String = ""

    Try

      sSQL = " DELETE [OrderShipmentDetailLabel] "
      sSQL &= " WHERE "
      sSQL &= " [OrderShipmentDetailID] = " & typCustomerOrderShipmentDetail.ID

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

#End Region

  ''' <summary>
  ''' Looks up a detail by primary key by passing " WHERE [ID] = 42" (for ID 42) to the String
  ''' overload. There [ID] names the derived table's column.
  ''' </summary>
  Public Shared Function GetOrderShipmentDetail(ByVal lOrderShipmentDetailID As Long, _
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_CustomerOrderShipmentDetail
    Dim typOrderShipmentDetail As New LANTAVIA.Entities.cls_CustomerOrderShipmentDetail

    Try
      typOrderShipmentDetail = GetOrderShipmentDetail(" WHERE [ID] = " & lOrderShipmentDetailID, typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return typOrderShipmentDetail

  End Function

  ' Get details by using a passed SQL search clause
  Public Shared Function GetOrderShipmentDetail(ByVal sSearchClause As String, _
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_CustomerOrderShipmentDetail
    Dim typOrderShipmentDetail As New LANTAVIA.Entities.cls_CustomerOrderShipmentDetail

    Try
      Dim sSQL As String = ""

      sSQL = clsCustomerOrderShipmentDetail.GetSQL_CustomerOrderShipmentDetail(typConnection, sSearchClause)
      ' Only row 0 is mapped, so extra matches are ignored. With none, a fresh entity with default
      ' values comes back, so a miss cannot be detected by testing for Nothing.
      typOrderShipmentDetail = clsCustomerOrderShipmentDetail.Populate_OrderShipmentDetail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return typOrderShipmentDetail

  End Function

  ''' <summary>
  ''' Replaces the order's stored details with those in CustomerOrderShipmentDetails. It runs one
  ''' DELETE for all of the order's rows, then one INSERT per entity, and each entity's ID changes
  ''' on every save. ExecTransaction is called without beginning or committing a transaction here,
  ''' which leaves both to the caller. It stops at the first failed insert and returns False. With
  ''' no details, the result is that of the DELETE alone.
  ''' </summary>
  Public Shared Function SaveOrderShipmentDetails(ByVal typCustomerOrder As LANTAVIA.Entities.cls_CustomerOrder, _
                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

    Dim bSuccess As Boolean
    Dim sSQL As String

    Try
      sSQL = ""

      sSQL = clsCustomerOrderShipmentDetail.GetSQL_Delete_CustomerOrderShipmentDetail(typCustomerOrder, typConnection)
      bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

      If bSuccess Then

        For Each objOrderShipmentDetail As LANTAVIA.Entities.cls_CustomerOrderShipmentDetail In typCustomerOrder.CustomerOrderShipmentDetails
          ' Stamping each entity here means new lines need no ReferenceID or ReferenceTypeID set
          ' before saving.
          objOrderShipmentDetail.ReferenceID = typCustomerOrder.ID
          objOrderShipmentDetail.ReferenceTypeID = LANTAVIA.Enums.ReferenceType.eCustomerOrder

          sSQL = clsCustomerOrderShipmentDetail.GetSQL_Insert_OrderShipmentDetail(objOrderShipmentDetail, typConnection)
          bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
          ' Exit comes before Identity(), so a failed insert does not overwrite the entity's ID.
          If Not bSuccess Then Exit For
          ' The line takes its new ID, which its labels are saved under.
          objOrderShipmentDetail.ID = typConnection.dbcConnector.Identity()

        Next objOrderShipmentDetail

      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return bSuccess

  End Function

  ''' <summary>
  ''' Rebuilds the labels of every detail of the order as one newline-joined batch: a DELETE of the
  ''' detail's labels, then an INSERT per label. The INSERTs take IDs from each label's detail link,
  ''' so this must run after SaveOrderShipmentDetails has given the details their new IDs. A detail
  ''' whose label list is Nothing throws in the inner loop; the Catch reports it and the function
  ''' ends without a Return, giving False.
  ''' </summary>
  Public Shared Function SaveOrderShipmentDetailLabels(ByVal typCustomerOrder As LANTAVIA.Entities.cls_CustomerOrder,
                                                       ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

    Try
      Dim sSQL As String = ""

      For Each objOrderShipmentDetail As LANTAVIA.Entities.cls_CustomerOrderShipmentDetail In typCustomerOrder.CustomerOrderShipmentDetails
        sSQL &= clsCustomerOrderShipmentDetail.GetSQL_Delete_CustomerOrderShipmentDetailLabels(objOrderShipmentDetail, typConnection) & vbNewLine
        For Each objOrderShipmentDetailLabel As LANTAVIA.Entities.cls_CustomerOrderShipmentDetailLabel In objOrderShipmentDetail._CustomerOrderShipmentDetailLabels
          sSQL &= clsCustomerOrderShipmentDetail.GetSQL_Insert_OrderShipmentDetailLabel(objOrderShipmentDetailLabel, typConnection) & vbNewLine
        Next objOrderShipmentDetailLabel
      Next objOrderShipmentDetail

      ' The whole batch goes through clsCommonFunctions.CompleteTransaction in one call, and its
      ' Boolean is returned as this function's result.
      Return clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try
  End Function
  ''' <summary>
  ''' Looks up the default subcontractor for the order's customer and destination, then copies its
  ''' ID, charge account and calculation account onto the order. It returns True only when the query
  ''' yields a row whose Default column equals 1. An empty result, no default row, an Errored check
  ''' or an exception all give False.
  ''' </summary>
  Public Shared Function GetDefaultSubcontractor(ByVal typCustomerOrder As LANTAVIA.Entities.cls_CustomerOrder,
                                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    Try
      Dim dtsDefaultSubcontractor As DataSet
      Dim sSQL As String = ""

      sSQL = clsCustomerOrderShipmentDetail.GetSQL_GetDefaultSubcontractor(typCustomerOrder.CustomerID, typCustomerOrder.DestinationID, typConnection)
      dtsDefaultSubcontractor = typConnection.dbcConnector.GetDataSet(sSQL)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDefaultSubcontractor)
        Case LANTAVIA.Enums.TrueFalseErrorType.Errored
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                               typConnection.dbcConnector.GetErrorException(),
                                               MsgBoxStyle.Critical)
        Case LANTAVIA.Enums.TrueFalseErrorType.IsTrue

          Return False

        Case LANTAVIA.Enums.TrueFalseErrorType.IsFalse

          ' Rows are scanned in order and the first whose Default equals 1 is taken. The
          ' comparison is late-bound on the raw column value.
          Dim drDefaultSubcontractor = (From GoRow As DataRow In dtsDefaultSubcontractor.Tables(0)
                                       Where GoRow.Item("Default") = 1).FirstOrDefault

          If drDefaultSubcontractor Is Nothing Then

            Return False

          Else
            typCustomerOrder.SubcontractorID = CLng(drDefaultSubcontractor.Item("ID"))
            typCustomerOrder.SubcontractorChargeAccountID = CLng(drDefaultSubcontractor.Item("ChargeAccountID"))
            typCustomerOrder.SubcontractorCalcAccountID = CLng(drDefaultSubcontractor.Item("CalculateAccountID"))
            Return True
          End If
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try
    Return False
  End Function
  ''' <summary>
  ''' Takes the stored SQL of the grid definition named frmDeliveryChargeAccountListbox and
  ''' substitutes its placeholders: %SENDERRECEIVERID% with the destination ID, then %DEBTORID% with
  ''' the customer ID. For customer 7 and destination 15, every %DEBTORID% becomes 7 and every
  ''' %SENDERRECEIVERID% becomes 15. If fetching the statement fails, sSQL is never assigned and
  ''' Nothing is returned.
  ''' </summary>
  Public Shared Function GetSQL_GetDefaultSubcontractor(ByVal lDebtorID As Long, ByVal lSenderReceiverID As Long,
                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

    Dim sSQL As String

    Try
      sSQL = Replace(Replace(
      clsGridInfo.GetSQLStatement("WHERE Name = 'frmDeliveryChargeAccountListbox' ", typConnection).SQL_Statement,
                              "%SENDERRECEIVERID%",
                              CStr(lSenderReceiverID)), "%DEBTORID%", CStr(lDebtorID))

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

#Region "Order Shipment Detail Label Retrieval"

  ''' <summary>
  ''' Loads the labels for one detail ID through the label SELECT and mapper. If the query step
  ''' throws, the empty list created here comes back. If the mapper fails, it returns Nothing, which
  ''' Populate_OrderShipmentDetail checks for.
  ''' </summary>
  Private Shared Function GetOrderShipmentDetailLabels(ByVal ID As Long,
                                            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_CustomerOrderShipmentDetailLabel)
    Dim typOrderShipmentDetailLabels As New List(Of LANTAVIA.Entities.cls_CustomerOrderShipmentDetailLabel)

    Try
      Dim sSQL As String = ""

      sSQL = GetSQL_CustomerOrderShipmentDetailLabels(typConnection, String.Format("WHERE OrderShipmentDetailID = {0}", ID))
      typOrderShipmentDetailLabels = Populate_OrderShipmentDetailLabels(typConnection.dbcConnector.GetDataSet(sSQL),
                                                                               typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return typOrderShipmentDetailLabels

  End Function

  ''' <summary>
  ''' Uses the same derived-table pattern as GetSQL_CustomerOrderShipmentDetail, so sCondition can
  ''' be a full WHERE clause on the label columns. Here the condition has no default and must be
  ''' given.
  ''' </summary>
  Private Shared Function GetSQL_CustomerOrderShipmentDetailLabels(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal sCondition As String) As String

    Dim sSQL As String = ""

    Try
      sSQL = " SELECT * FROM ("                                 & vbNewLine
      sSQL &= " SELECT "                                        & vbNewLine
      sSQL &= "  [ID] "                                         & vbNewLine
      sSQL &= ", [OrderShipmentDetailID] "                      & vbNewLine
      sSQL &= ", [ItemNo] "                                     & vbNewLine
      sSQL &= ", [Barcode] "                                    & vbNewLine
      sSQL &= ", [BarcodeFormatEnum] "                          & vbNewLine
      sSQL &= " FROM OrderShipmentDetailLabel "                 & vbNewLine
      sSQL &= " ) AS [CustomerOrderShipmentDetailLabel] "       & vbNewLine
      sSQL &= sCondition                                        & vbNewLine
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Maps every row into a label without an empty check, so an empty table gives an empty list. The
  ''' back link to the owning detail is not set here; Populate_OrderShipmentDetail sets it. A NULL
  ''' Barcode, or any other failed conversion, throws, and the function then ends without a Return,
  ''' giving Nothing.
  ''' </summary>
  Private Shared Function Populate_OrderShipmentDetailLabels(ByVal dtsDataset As DataSet,
                                                             ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_CustomerOrderShipmentDetailLabel)
    Try
      Dim dbAllCustomerOrderShipmentDetailLabels As New List(Of LANTAVIA.Entities.cls_CustomerOrderShipmentDetailLabel)

      For Each objRow As DataRow In dtsDataset.Tables(0).Rows
        Dim objNewOrderShipmentDetailLabel As New LANTAVIA.Entities.cls_CustomerOrderShipmentDetailLabel

        objNewOrderShipmentDetailLabel.ID = CLng(objRow("ID"))
        objNewOrderShipmentDetailLabel.ItemNo = CInt(objRow("ItemNo"))
        objNewOrderShipmentDetailLabel.Barcode = CStr(objRow("Barcode"))
        objNewOrderShipmentDetailLabel.BarcodeFormatEnum = CType(objRow("BarcodeFormatEnum"), LANTAVIA.Enums.enumConsignmentBarcodeFormat)

        dbAllCustomerOrderShipmentDetailLabels.Add(objNewOrderShipmentDetailLabel)
      Next objRow

      Return dbAllCustomerOrderShipmentDetailLabels
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try

  End Function

#End Region
  ''' <summary>
  ''' Sums package weight, total weight and volume over all details of one reference type and ID
  ''' into a totals entity. An aggregate without GROUP BY returns one row even when nothing matches,
  ''' and its sums are then NULL. Going through ToString and Val turns those NULLs into 0. For two
  ''' details weighing 2 and 4, PackageWeight comes back as 6. On Errored, the entity keeps its
  ''' defaults.
  ''' </summary>
  Public Shared Function GetShipmentTotals(ByVal iReferenceTypeID As LANTAVIA.Enums.ReferenceType,
                                           ByVal lReferenceID As Long,
                                           ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_CustomerOrderShipmentTotals
    Dim typOrderShipmentTotals As New LANTAVIA.Entities.cls_CustomerOrderShipmentTotals
    Try
      Dim dtsDataset As DataSet
      Dim sSQL As String = ""

      sSQL = GetSQL_GetShipmentTotals(iReferenceTypeID, lReferenceID, typConnection)
      dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case LANTAVIA.Enums.TrueFalseErrorType.Errored
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                               typConnection.dbcConnector.GetErrorException(),
                                               MsgBoxStyle.Critical)

        Case LANTAVIA.Enums.TrueFalseErrorType.IsFalse
          With typOrderShipmentTotals
            .PackageWeight = CDec(Val(dtsDataset.Tables(0).Rows(0).Item("PackageWeight").ToString))
            .TotalWeight = CDec(Val(dtsDataset.Tables(0).Rows(0).Item("TotalWeight").ToString))
            .TotalVolume = CDec(Val(dtsDataset.Tables(0).Rows(0).Item("TotalVolume").ToString))
          End With
        Case Else

      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return typOrderShipmentTotals

  End Function
  ''' <summary>
  ''' Builds the SUM query, filtered on the reference type's integer value and the reference ID. For
  ''' order 42 the filter is "ReferenceTypeID = &lt;enum as integer&gt; AND ReferenceID = 42". On an
  ''' exception the function returns Nothing.
  ''' </summary>
  Private Shared Function GetSQL_GetShipmentTotals(ByVal iReferenceTypeID As LANTAVIA.Enums.ReferenceType,
                                                   ByVal lReferenceID As Long,
                                                   ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Try

      Dim strSQL As String = ""

      strSQL &= ""
      strSQL &= " SELECT "             & vbNewLine
      strSQL &= "    SUM(PackageWeight) AS PackageWeight "             & vbNewLine
      strSQL &= "  , SUM(TotalWeight) AS TotalWeight "                & vbNewLine
      strSQL &= "  , SUM(Volume) AS TotalVolume "                                & vbNewLine
      strSQL &= " FROM OrderShipmentDetail "   & vbNewLine
      strSQL &= " WHERE ReferenceTypeID = " & CInt(iReferenceTypeID) & vbNewLine
      strSQL &= " AND   ReferenceID = " & lReferenceID & vbNewLine

      Return strSQL

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                           ex, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Returns every detail matching sSearchClause as a list. This path goes through
  ''' Populate_OrderShipmentDetailList, so the entities carry no labels and no CommodityID, unlike
  ''' GetOrderShipmentDetail. The list is never Nothing; failures leave it empty or partly filled.
  ''' </summary>
  Public Shared Function GetOrderShipmentDetailList(ByVal sSearchClause As String,
                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_CustomerOrderShipmentDetail)

    Dim colOrderShipmentDetailList As New List(Of LANTAVIA.Entities.cls_CustomerOrderShipmentDetail)

    Try


      Dim sSQL As String = GetSQL_CustomerOrderShipmentDetail(typConnection, sSearchClause)

      colOrderShipmentDetailList = Populate_OrderShipmentDetailList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                           ex, MsgBoxStyle.Critical)
    End Try

    Return colOrderShipmentDetailList

  End Function

End Class
