''' <summary>
''' The [PricingMethodPriority] table: the order in which the pricing methods (list price, product
''' price level, customer price, ...; EnumID names the method) are tried. frmPricingMethodPriority
''' edits it.
''' </summary>
Public Class clsPricingMethodPriority

    ''' <summary>
    ''' Code, Description, Priority and EnumID must be in the row; Active is read only when the
    ''' column exists, else the entity default stays. Val gives 0 for non-numeric Priority or EnumID
    ''' text.
    ''' </summary>
    Public Shared Function Populate_PricingMethodPriority(ByVal drRow As DataRow) As cls_PricingMethodPriority
        Dim typReturn As New cls_PricingMethodPriority
        With drRow
            typReturn.ID = CLng(Val(.Item("ID").ToString))
            typReturn.Code = .Item("Code").ToString
            typReturn.Description = .Item("Description").ToString
            typReturn.Priority = CLng(Val(.Item("Priority").ToString))
            typReturn.EnumID = CType(CInt(Val(.Item("EnumID").ToString)), EnumPricingMethodPriority)
            If .Table.Columns.Contains("Active") Then typReturn.Active = clsPriceLevel.YesNoOf(.Item("Active"))
        End With
        Return typReturn
    End Function

    ''' <summary>
    ''' All pricing methods in priority order (Code, Description, Priority, EnumID, Active, ID) in
    ''' table "Table".
    ''' </summary>
    Public Shared Function GetPricingMethodPriority(ByVal typConnection As IConnectionVars) As DataView
        ' Nothing on a failed query or an exception; any result other than ErrorEncountered
        ' returns the view of the first table.
        GetPricingMethodPriority = Nothing
        Try
            ' ID after Priority keeps rows of equal priority in a fixed order.
            Dim dtsPriority As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [Code], [Description], [Priority], [EnumID], [Active], [ID] FROM [PricingMethodPriority] ORDER BY [Priority], [ID]")
            If typConnection.dbcConnector.DatasetIsEmpty(dtsPriority) = TrueFalseErrorType.ErrorEncountered Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            End If
            GetPricingMethodPriority = dtsPriority.Tables(0).DefaultView
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The rows of frmPricingMethodPriority's grid that have a code, as entities.
    ''' </summary>
    Public Shared Function GetPricingMethodPrioritys(ByVal dtvPriority As DataView, ByVal typConnection As IConnectionVars) As cls_PricingMethodPriority()
        Dim lstReturn As New List(Of cls_PricingMethodPriority)
        Try
            For Each drvRow As DataRowView In dtvPriority
                ' Rows whose Code is blank or only spaces are skipped, so they are never saved.
                If drvRow("Code").ToString.Trim <> "" Then
                    lstReturn.Add(Populate_PricingMethodPriority(drvRow.Row))
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' An exception midway returns the rows gathered before it.
        Return lstReturn.ToArray
    End Function

    ''' <summary>
    ''' Updates the rows that have an ID and inserts the others, in one transaction.
    ''' </summary>
    Public Shared Function SavePricingMethodPrioritys(ByVal typPriority() As cls_PricingMethodPriority, ByVal typConnection As IConnectionVars) As Boolean
        ' Stays False on every path except a committed transaction.
        SavePricingMethodPrioritys = False
        Try
            With typConnection.dbcConnector
                ' Nothing is written when the transaction cannot start.
                If Not .BeginTransaction() Then Exit Function
                Dim bOK As Boolean = True
                For Each typRow As cls_PricingMethodPriority In typPriority
                    ' A new Hashtable per row, since Add raises on a key already present.
                    Dim htParameters As New Hashtable
                    htParameters.Add("Code", typRow.Code)
                    htParameters.Add("Description", typRow.Description)
                    htParameters.Add("Priority", typRow.Priority)
                    htParameters.Add("EnumID", CInt(typRow.EnumID))
                    htParameters.Add("Active", CInt(typRow.Active))
                    ' LastUpdated is the client's clock (Now), not the server's.
                    htParameters.Add("LastUpdated", Now)
                    htParameters.Add("UserID", typConnection.chlHandler.UserID)
                    ' ID above 0 updates that row; otherwise a row is inserted and its new ID is
                    ' not read back, so the entity keeps 0.
                    If typRow.ID > 0 Then
                        htParameters.Add("ID", typRow.ID)
                        bOK = .ExecTransaction("UPDATE [PricingMethodPriority] SET [Code] = @Code, [Description] = @Description, [Priority] = @Priority, [EnumID] = @EnumID, " &
                                               "[Active] = @Active, [LastUpdated] = @LastUpdated, [UserID] = @UserID WHERE [ID] = @ID", htParameters)
                    Else
                        bOK = .ExecTransaction("INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [Active], [LastUpdated], [UserID]) " &
                                               "VALUES (@Code, @Description, @Priority, @EnumID, @Active, @LastUpdated, @UserID)", htParameters)
                    End If
                    ' Stops at the first failed statement; the rollback below undoes the earlier
                    ' ones in the transaction.
                    If Not bOK Then Exit For
                Next
                ' A failed commit takes the same rollback and report path as a failed statement.
                If bOK Then bOK = .CommitTransaction()
                If Not bOK Then
                    .RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)
                End If
                SavePricingMethodPrioritys = bOK
            End With
        Catch ex As Exception
            ' Rolls back on an unexpected exception; the function then returns False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
