' Reads and writes rows of the ProdKitProd table, which ties a product (ProductID) to component
' products (KitProductID) with a quantity, a sequence, a group and three flags. Writes build an
' INSERT or UPDATE string from a cls_ProdKitProd and run it through Begin, Exec and Commit on
' typConnection.dbcConnector, rolling back when a step fails. Reads share one SELECT from
' GetSQL_ProdKitProd, add the caller's WHERE text, fetch a DataSet and map its rows into objects,
' lists or arrays. Each method catches exceptions, passes them to
' typConnection.chlHandler.Err_Handler and returns whatever its result held at that point.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums


Public Class clsProdKitProd

    ''' <summary>
    ''' Returns True only when both the UPDATE and the commit report success; every other path
    ''' leaves False. The row changed is the one whose ID equals typProdKitProd.ID, so the object
    ''' must carry the stored ID.
    ''' </summary>
    Public Shared Function UpdateProdKitProd(typProdKitProd As cls_ProdKitProd, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        UpdateProdKitProd = False

        Try

            Dim l_strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            l_strSQL = GetSQL_Update_ProdKitProd(typProdKitProd, typConnection)
            UpdateProdKitProd = typConnection.dbcConnector.ExecTransaction(l_strSQL)

            ' Commit is attempted only after ExecTransaction succeeded, and its result becomes the
            ' return value, so a failed commit also reaches the rollback below.
            If UpdateProdKitProd = True Then
                UpdateProdKitProd = typConnection.dbcConnector.CommitTransaction()
            End If

            ' This test covers both a failed execute and a failed commit; no exception was raised
            ' in either case, so the connector's stored error is what gets reported.
            If UpdateProdKitProd = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            ' Rolls back the open transaction before reporting, so an exception from building or
            ' running the SQL does not leave the transaction pending.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Same Begin, Exec, Commit and rollback sequence as UpdateProdKitProd, but adds a row. ID is
    ''' not in the column list, so the new row's ID is left to the database.
    ''' </summary>
    Public Shared Function InsertProdKitProd(typProdKitProd As cls_ProdKitProd, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        InsertProdKitProd = False

        Try

            Dim l_strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            l_strSQL = GetSQL_Insert_ProdKitProd(typProdKitProd, typConnection)

            InsertProdKitProd = typConnection.dbcConnector.ExecTransaction(l_strSQL)

            If InsertProdKitProd = True Then
                InsertProdKitProd = typConnection.dbcConnector.CommitTransaction()
            End If

            If InsertProdKitProd = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Appends the column names and then the values in the same order, so a column added to one
    ''' list must be added at the same position in the other. Example: ProductID 10, KitProductID 25
    ''' and KitQuantity 1.5 give a VALUES list starting " 10, 25, 1.5".
    ''' </summary>
    Public Shared Function GetSQL_Insert_ProdKitProd(typProdKitProd As cls_ProdKitProd, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Insert_ProdKitProd = ""

        Try

            With typProdKitProd
                GetSQL_Insert_ProdKitProd = " INSERT INTO [ProdKitProd] "
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & " ( "
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & "  [ProductID] "
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & ", [KitProductID] "
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & ", [KitQuantity] "
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & ", [Sequence] "
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & ", [KitProductGroupID] "
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & ", [ShowOnReceipt] "
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & ", [ExcludeFromSalesStats] "
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & ", [Mandatory] "
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & " ) "
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & " VALUES "
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & " ( "
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & "  " & CStr(.ProductID)
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & ", " & CStr(.KitProductID)
                ' Invariant culture always writes the decimal point as '.', so 1.5 stays 1.5 even
                ' where the current culture would write 1,5, which SQL would read as two separate
                ' values.
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & ", " & .KitQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' Sequence is the only text column, so it alone goes through the connector's
                ' Str2SQL instead of CStr.
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & ", " & typConnection.dbcConnector.Str2SQL(.Sequence)
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & ", " & CStr(.KitProductGroupID)
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & ", " & CStr(.ShowOnReceipt)
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & ", " & CStr(.ExcludeFromSalesStats)
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & ", " & CStr(.Mandatory)
                GetSQL_Insert_ProdKitProd = GetSQL_Insert_ProdKitProd & " ) "
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            ' An empty string is the failure value handed back to the caller.
            GetSQL_Insert_ProdKitProd = ""
        End Try
    End Function

    ''' <summary>
    ''' Writes every column back, not only changed ones, and can change ProductID itself. Example:
    ''' ID 7 and KitQuantity 2 give " UPDATE [ProdKitProd]  SET ... , [KitQuantity] = 2 ... WHERE
    ''' [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_Update_ProdKitProd(typProdKitProd As cls_ProdKitProd, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Update_ProdKitProd = ""

        Try

            With typProdKitProd
                GetSQL_Update_ProdKitProd = " UPDATE [ProdKitProd] "
                GetSQL_Update_ProdKitProd = GetSQL_Update_ProdKitProd & " SET "
                GetSQL_Update_ProdKitProd = GetSQL_Update_ProdKitProd & "  [ProductID] = " & CStr(.ProductID)
                GetSQL_Update_ProdKitProd = GetSQL_Update_ProdKitProd & ", [KitProductID] = " & CStr(.KitProductID)
                GetSQL_Update_ProdKitProd = GetSQL_Update_ProdKitProd & ", [KitQuantity] = " & .KitQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_ProdKitProd = GetSQL_Update_ProdKitProd & ", [Sequence] = " & typConnection.dbcConnector.Str2SQL(.Sequence)
                GetSQL_Update_ProdKitProd = GetSQL_Update_ProdKitProd & ", [KitProductGroupID] = " & CStr(.KitProductGroupID)
                GetSQL_Update_ProdKitProd = GetSQL_Update_ProdKitProd & ", [ShowOnReceipt] = " & CStr(.ShowOnReceipt)
                GetSQL_Update_ProdKitProd = GetSQL_Update_ProdKitProd & ", [ExcludeFromSalesStats] = " & CStr(.ExcludeFromSalesStats)
                GetSQL_Update_ProdKitProd = GetSQL_Update_ProdKitProd & ", [Mandatory] = " & CStr(.Mandatory)
                ' The WHERE on ID limits the update to one row; an ID that matches no row updates
                ' nothing, and ExecTransaction's result alone decides whether that counts as
                ' success.
                GetSQL_Update_ProdKitProd = GetSQL_Update_ProdKitProd & " WHERE [ID] = " & CStr(.ID)
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            GetSQL_Update_ProdKitProd = ""
        End Try
    End Function

    ''' <summary>
    ''' Only builds the statement, and the caller must run it. Example: lProdKitProdID 42 yields "
    ''' DELETE [ProdKitProd]  WHERE  ID = 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_Entry(lProdKitProdID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Delete_Entry = ""

        Try

            GetSQL_Delete_Entry = " DELETE [ProdKitProd] "
            GetSQL_Delete_Entry = GetSQL_Delete_Entry & " WHERE "
            GetSQL_Delete_Entry = GetSQL_Delete_Entry & " ID = " & CStr(lProdKitProdID)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            GetSQL_Delete_Entry = ""
        End Try
    End Function


#Region " Fetch "


    ''' <summary>
    ''' The SELECT shared by every fetch here. sCondition is appended as given after the last join,
    ''' which already ends in a space, so it must carry its own WHERE keyword and use the aliases
    ''' KIT, PRD and P_KitProductGroup.
    ''' </summary>
    Public Shared Function GetSQL_ProdKitProd(typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional sCondition As String = "") As String
        GetSQL_ProdKitProd = ""

        Try
            GetSQL_ProdKitProd = " SELECT "
            GetSQL_ProdKitProd = GetSQL_ProdKitProd & "  KIT.ID "
            GetSQL_ProdKitProd = GetSQL_ProdKitProd & ", KIT.ProductID "
            GetSQL_ProdKitProd = GetSQL_ProdKitProd & ", KIT.KitProductID "
            GetSQL_ProdKitProd = GetSQL_ProdKitProd & ", KIT.KitQuantity "
            GetSQL_ProdKitProd = GetSQL_ProdKitProd & ", KIT.Sequence "
            GetSQL_ProdKitProd = GetSQL_ProdKitProd & ", KIT.KitProductGroupID "
            ' The group's Code from the Param table comes back as KitProductGroup, which
            ' Populate_ProdKitProds copies into _KitProductGroup.
            GetSQL_ProdKitProd = GetSQL_ProdKitProd & ", P_KitProductGroup.Code AS KitProductGroup "
            GetSQL_ProdKitProd = GetSQL_ProdKitProd & ", KIT.ShowOnReceipt "
            GetSQL_ProdKitProd = GetSQL_ProdKitProd & ", KIT.ExcludeFromSalesStats "
            GetSQL_ProdKitProd = GetSQL_ProdKitProd & ", KIT.Mandatory "
            GetSQL_ProdKitProd = GetSQL_ProdKitProd & ", PRD.Code as KitProdCode "
            GetSQL_ProdKitProd = GetSQL_ProdKitProd & ", PRD.LongDescription as KitProdDesc "
            GetSQL_ProdKitProd = GetSQL_ProdKitProd & " FROM [ProdKitProd] KIT "
            ' LEFT JOINs keep kit rows whose component product or group has no match; KitProdCode,
            ' KitProdDesc and KitProductGroup are then NULL for those rows.
            GetSQL_ProdKitProd = GetSQL_ProdKitProd & " LEFT JOIN Product PRD on PRD.ID = KIT.KitProductID "
            GetSQL_ProdKitProd = GetSQL_ProdKitProd & " LEFT JOIN Param P_KitProductGroup on P_KitProductGroup.ID = KIT.KitProductGroupID "

            GetSQL_ProdKitProd = GetSQL_ProdKitProd & sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            GetSQL_ProdKitProd = ""
        End Try
    End Function

    Public Shared Function GetProdKitProdSet(lProductID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataSet

        'Returns a set of data
        GetProdKitProdSet = New DataSet

        Try
            Dim l_strSQL As String = ""
            Dim sCondition As String = ""

            ' PRD.Active = 1 in the WHERE also drops rows the LEFT JOIN kept without a product,
            ' because NULL never equals 1. Example: product 10 gives " WHERE KIT.ProductID = 10
            ' AND PRD.Active = 1".
            sCondition = " WHERE KIT.ProductID = " & CStr(lProductID) & " AND PRD.Active = " & CStr(1)
            l_strSQL = GetSQL_ProdKitProd(typConnection, sCondition)
            GetProdKitProdSet = typConnection.dbcConnector.GetDataSet(l_strSQL)

            ' Only the Error state replaces the result; an empty but valid DataSet is kept as
            ' returned.
            If typConnection.dbcConnector.DatasetIsEmpty(GetProdKitProdSet) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' The replacement has the same column names as the SELECT, so callers that read
                ' columns by name still find them, just with no rows.
                GetProdKitProdSet = InitialiseDataset(typConnection)
            End If

            ' SetDefault runs on the fetched set and on the replacement alike.
            gcmlFunction.SetDefault(GetProdKitProdSet)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Multiplies each component's KitQuantity by decQtyToMake in SQL and sums the products.
    ''' Example: quantities 2 and 0.5 with decQtyToMake 3 give 2*3 + 0.5*3 = 7.5. Unlike
    ''' GetProdKitProdSet, no Active filter applies, so every component row counts.
    ''' </summary>
    Public Shared Function GetProdKitProd_TotalComponentQty(lProductID As Long, decQtyToMake As Decimal, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Decimal
        GetProdKitProd_TotalComponentQty = New Decimal
        Dim l_dtsDataset As New DataSet

        Try
            Dim l_strSQL As String = ""
            l_strSQL = " SELECT SUM( KitQuantity * " & decQtyToMake.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
            l_strSQL &= " FROM [ProdKitProd]  "
            l_strSQL &= " WHERE ProductID = " & CStr(lProductID)

            l_dtsDataset = typConnection.dbcConnector.GetDataSet(l_strSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(l_dtsDataset) = TrueFalseErrorType.False Then
                ' SUM over no matching rows returns NULL, so a product without components keeps
                ' the initial value 0.
                If Not IsDBNull(l_dtsDataset.Tables(0).Rows(0)(0)) Then
                    GetProdKitProd_TotalComponentQty = CDec(l_dtsDataset.Tables(0).Rows(0)(0))
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a WHERE on KIT.ID and hands it to the search-clause overload. When no row matches,
    ''' the result is a new cls_ProdKitProd with default values.
    ''' </summary>
    Public Shared Function GetProdKitProd(lProdKitProdID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_ProdKitProd
        GetProdKitProd = New cls_ProdKitProd
        Try
            GetProdKitProd = GetProdKitProd(" WHERE KIT.ID = " & CStr(lProdKitProdID), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Columns mirror the SELECT list of GetSQL_ProdKitProd, so code that reads this fallback by
    ''' column name works the same as on a real result.
    ''' </summary>
    Private Shared Function InitialiseDataset(typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataSet
        'Returns a complete dataset structure
        InitialiseDataset = New DataSet
        Try

            InitialiseDataset.Tables.Add(New DataTable("Table"))
            With InitialiseDataset.Tables(0).Columns
                .Add(New DataColumn("ID", GetType(Long)))
                .Add(New DataColumn("ProductID", GetType(Long)))
                .Add(New DataColumn("KitProductID", GetType(Long)))
                .Add(New DataColumn("KitProdCode", GetType(String)))
                .Add(New DataColumn("KitProdDesc", GetType(String)))
                .Add(New DataColumn("KitQuantity", GetType(Decimal)))
                .Add(New DataColumn("KitProductGroupID", GetType(Long)))
                .Add(New DataColumn("KitProductGroup", GetType(String)))
                .Add(New DataColumn("Sequence", GetType(String)))
                .Add(New DataColumn("ShowOnReceipt", GetType(Boolean)))
                .Add(New DataColumn("ExcludeFromSalesStats", GetType(Boolean)))
                .Add(New DataColumn("Mandatory", GetType(Boolean)))
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Maps every row, whereas the array overload skips rows with KitProductID 0; of the mappers
    ''' shown, only this one fills _KitProductGroup. An empty DataSet gives an empty list, and an
    ''' Error state is reported and also gives an empty list. An exception partway through returns
    ''' the rows mapped so far.
    ''' </summary>
    Public Shared Function Populate_ProdKitProds(dtsDataset As DataSet, typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_ProdKitProd)
        Populate_ProdKitProds = New List(Of cls_ProdKitProd)
        Dim typTrueFalseError As TrueFalseErrorType
        Try

            typTrueFalseError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If typTrueFalseError <> TrueFalseErrorType.Error Then
                If typTrueFalseError = TrueFalseErrorType.False Then

                    For Each dtsRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim newProdKitProd As New cls_ProdKitProd
                        newProdKitProd.ID = CLng(dtsRow("ID"))
                        newProdKitProd.ProductID = CLng(dtsRow("ProductID"))
                        newProdKitProd.KitProductID = CLng(dtsRow("KitProductID"))
                        newProdKitProd.Sequence = dtsRow("Sequence").ToString
                        ' KitQuantity passes through its string form before CDbl, which parses
                        ' that string with the current culture.
                        newProdKitProd.KitQuantity = CDbl(dtsRow("KitQuantity").ToString)
                        newProdKitProd.KitProductGroupID = CLng(dtsRow("KitProductGroupID"))
                        newProdKitProd._KitProductGroup = dtsRow("KitProductGroup").ToString
                        ' When the column holds a Boolean, CInt gives -1 for True and 0 for False.
                        newProdKitProd.ShowOnReceipt = CInt(dtsRow("ShowOnReceipt"))
                        newProdKitProd.ExcludeFromSalesStats = CInt(dtsRow("ExcludeFromSalesStats"))
                        newProdKitProd.Mandatory = CInt(dtsRow("Mandatory"))
                        Populate_ProdKitProds.Add(newProdKitProd)
                    Next

                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Returns one element per row whose KitProductID is non-zero, each filled by the single-row
    ''' overload. Example: rows with KitProductID 5, 0 and 7 give a two-element array built from
    ''' rows 0 and 2. The array starts with length 0, so an empty or failed DataSet returns an empty
    ''' array rather than Nothing.
    ''' </summary>
    Public Shared Function Populate_ProdKitProd(dtsDataset As DataSet, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional lProductID As Long = 0) As cls_ProdKitProd()
        Dim arrProdKitProd() As cls_ProdKitProd = Nothing
        Try

            ReDim arrProdKitProd(-1)

            Dim typTrueFalseError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            'Is the result ok and were rows returned ?
            If typTrueFalseError = TrueFalseErrorType.False Then
                'Populate the array of product constituant objects
                For lIndex As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                    ' Val gives 0 for text that does not begin with a number, so rows whose
                    ' KitProductID reads like that are skipped as well.
                    If Val(dtsDataset.Tables(0).Rows(lIndex)("KitProductID")) <> 0 Then
                        Dim lSlot As Integer = arrProdKitProd.Length
                        ' ReDim Preserve grows the array by one and keeps the elements already
                        ' placed.
                        ReDim Preserve arrProdKitProd(lSlot)
                        ' Each mapped row takes the next free slot in the array.
                        arrProdKitProd(lSlot) = Populate_ProdKitProd(CLng(lIndex), dtsDataset, typConnection)

                        ' A positive lProductID overwrites each element's ProductID; the default 0
                        ' keeps the value read from the row.
                        If lProductID > 0 Then
                            arrProdKitProd(lSlot).ProductID = lProductID
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Populate_ProdKitProd = arrProdKitProd
    End Function

    ''' <summary>
    ''' Maps the row at index lRow. An index outside the table raises an exception, which is
    ''' reported and leaves a default object. _KitProductGroup is not set by this mapper.
    ''' </summary>
    Public Shared Function Populate_ProdKitProd(lRow As Long, dtsDataset As DataSet, typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_ProdKitProd
        Populate_ProdKitProd = New cls_ProdKitProd
        Try

            Dim l_intResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If l_intResult <> TrueFalseErrorType.Error Then
                If l_intResult = TrueFalseErrorType.False Then
                    Dim l_dtrRow As DataRow = dtsDataset.Tables(0).Rows(CInt(lRow))

                    With Populate_ProdKitProd
                        .ID = CLng(l_dtrRow("ID"))
                        .ProductID = CLng(l_dtrRow("ProductID"))
                        .KitProductID = CLng(l_dtrRow("KitProductID"))
                        .Sequence = l_dtrRow("Sequence").ToString
                        .KitQuantity = CDbl(l_dtrRow("KitQuantity").ToString)
                        .KitProductGroupID = CLng(l_dtrRow("KitProductGroupID"))
                        .ShowOnReceipt = CInt(l_dtrRow("ShowOnReceipt"))
                        .ExcludeFromSalesStats = CInt(l_dtrRow("ExcludeFromSalesStats"))
                        .Mandatory = CInt(l_dtrRow("Mandatory"))
                    End With

                    l_dtrRow = Nothing
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the shared SELECT with the given clause and maps only row 0; when the clause matches
    ''' several rows, the rest are ignored.
    ''' </summary>
    Public Shared Function GetProdKitProd(sSearchClause As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_ProdKitProd
        GetProdKitProd = New cls_ProdKitProd
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_ProdKitProd(typConnection, sSearchClause)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            GetProdKitProd = Populate_ProdKitProd(0, dtsDataset, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as the single-object overload, but maps every returned row into the
    ''' list.
    ''' </summary>
    Public Shared Function GetProdKitProds(sSearchClause As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_ProdKitProd)
        GetProdKitProds = New List(Of cls_ProdKitProd)
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_ProdKitProd(typConnection, sSearchClause)
            GetProdKitProds = Populate_ProdKitProds(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function


#End Region


End Class
