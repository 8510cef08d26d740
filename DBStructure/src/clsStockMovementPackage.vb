' Stores a stock movement's package rows in the StockMovementPackage table and turns those
' packages into paired stock transactions and package location updates. The GetSQL_ functions
' build SQL text by joining field values into strings. The Insert, Update, Save and UpdatePackages
' methods pass that text to typConnection.dbcConnector and report failures through
' typConnection.chlHandler.Err_Handler. SaveStockMovementPackages replaces a movement's rows by
' deleting them by movement ID and then inserting each package, all through ExecTransaction.
' PopulatePackageTransactions gives each line of one package an outgoing record at the source bin
' and a matching incoming record at the destination bin.
Imports System.Collections.Generic
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsStockMovementPackage
    ''' <summary>
    ''' Copies row iRow of the view into a new entity. If iRow is at or past the row count, the
    ''' entity comes back with its default values. If reading throws, the error goes to the handler
    ''' and the partly filled entity is still returned.
    ''' </summary>
    Public Shared Function Populate_StockMovementPackage(ByVal dtvLines As DataView, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_StockMovementPackage
        Dim typStockMovementPackage As New cls_StockMovementPackage
        Try

            ' Reports a missing view or table using the connector's last error, then carries on to
            ' the row check below. With a Nothing view that check throws, and the Catch reports
            ' it.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            If dtvLines.Count > iRow Then
                With dtvLines.Item(iRow)
                    ' Columns are read by name, so the view must contain ID, StockMovementID,
                    ' PackageID, FromBinLocationID and ToBinLocationID, as the SELECT from
                    ' GetSQL_StockMovementPackage does.
                    typStockMovementPackage.ID = .Item("ID")
                    typStockMovementPackage.StockMovementID = .Item("StockMovementID")
                    typStockMovementPackage.PackageID = .Item("PackageID")
                    typStockMovementPackage.FromBinLocationID = .Item("FromBinLocationID")
                    typStockMovementPackage.ToBinLocationID = .Item("ToBinLocationID")
                End With
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return typStockMovementPackage
    End Function

    ''' <summary>
    ''' Runs an UPDATE keyed on the entity's ID with ExecSQL. It reports the connector's error when
    ''' ExecSQL returns False, reports the exception if building or running throws, and returns
    ''' False in both cases.
    ''' </summary>
    Public Shared Function UpdateStockMovementPackage(ByVal typStockMovementPackage As cls_StockMovementPackage, _
                          ByVal typConnection As IConnectionVars) As Boolean

        Dim bUpdate As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_StockMovementPackage(typStockMovementPackage, _
                                                                   typConnection)

            bUpdate = typConnection.dbcConnector.ExecSQL(strSQL)

            If Not bUpdate Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return bUpdate
    End Function

    ''' <summary>
    ''' Inserts one row through ExecSQL, with the same error reporting as the update. The entity's
    ''' ID is not part of the INSERT.
    ''' </summary>
    Public Shared Function InsertStockMovementPackage(ByVal typStockMovementPackage As cls_StockMovementPackage, _
                              ByVal typConnection As IConnectionVars) As Boolean

        Dim bInsert As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Insert_StockMovementPackage(typStockMovementPackage, _
                                                            typConnection)

            bInsert = typConnection.dbcConnector.ExecSQL(strSQL)
            If Not bInsert Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return bInsert
    End Function

    ''' <summary>
    ''' Replaces every package row of the movement with the packages now in its list. It returns
    ''' False if the delete, any insert or any step throws.
    ''' </summary>
    Public Shared Function SaveStockMovementPackages(ByVal typStockMovement As cls_StockMovement, _
                                             ByVal typConnection As IConnectionVars) As Boolean

        Dim bSave As Boolean
        Try
            Dim strSQL As String = ""
            ' Deleting first removes rows for packages that are no longer in the list. A movement
            ' with no packages ends with no rows and returns the delete's result.
            strSQL = GetSQL_Delete_StockMovementPackage(typStockMovement.ID, typConnection)
            bSave = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' A failed delete returns False at once, without calling the error handler.
            If Not bSave Then
                Return False
            End If

            For I As Integer = 0 To typStockMovement.StockMovementPackages.Count - 1
                ' Gives each package its parent's ID before its INSERT is built, so all rows link
                ' to this movement. This also changes the package objects in the caller's list.
                typStockMovement.StockMovementPackages(I).StockMovementID = typStockMovement.ID
                strSQL = GetSQL_Insert_StockMovementPackage(typStockMovement.StockMovementPackages(I), _
                                                                typConnection)
                bSave = typConnection.dbcConnector.ExecTransaction(strSQL)
                ' The loop stops at the first failed insert, and False is returned. Statements
                ' already run are not undone by this method.
                If Not bSave Then
                    Exit For
                End If
            Next I
        Catch Ex As Exception
            ' Set explicitly because bSave may still hold True from an earlier statement.
            bSave = False
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return bSave
    End Function

    ''' <summary>
    ''' Values are joined in without quotes, so all four IDs must be numeric. For example,
    ''' StockMovementID 12, PackageID 7 and bins 3 and 5 give "VALUES ( 12, 7, 3, 5 )".
    ''' </summary>
    Public Shared Function GetSQL_Insert_StockMovementPackage(ByVal typStockMovementPackage As cls_StockMovementPackage, _
                                                      ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try

            'Get the SQL command.

            With typStockMovementPackage
                strSQL = " INSERT INTO [StockMovementPackage] "
                strSQL &= " ( "
                strSQL &= "  [StockMovementID] "
                strSQL &= ", [PackageID] "
                strSQL &= ", [FromBinLocationID] "
                strSQL &= ", [ToBinLocationID] "
                strSQL &= " ) "

                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .StockMovementID
                strSQL &= ", " & .PackageID
                strSQL &= ", " & .FromBinLocationID
                strSQL &= ", " & .ToBinLocationID
                strSQL &= " ) "
            End With
        Catch Ex As Exception
            ' On an exception, returns a call to LogCriticalError naming this method, so a caller
            ' that runs the string still runs a statement rather than empty text.
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    Public Shared Function GetSQL_Update_StockMovementPackage(ByVal typStockMovementPackage As cls_StockMovementPackage, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try

            'Get the SQL command.

            With typStockMovementPackage
                strSQL = " UPDATE [StockMovementPackage] "
                strSQL &= " SET "
                ' Every column is rewritten, StockMovementID included, so the entity must hold all
                ' current values and not just the changed ones.
                strSQL &= "  [StockMovementID] = " & .StockMovementID
                strSQL &= ", [PackageID] = " & .PackageID
                strSQL &= ", [FromBinLocationID] = " & .FromBinLocationID
                strSQL &= ", [ToBinLocationID] = " & .ToBinLocationID
                strSQL &= " WHERE "

                strSQL &= " [ID] "
                strSQL &= " = "
                ' The row is chosen only by ID. For example, ID 40 gives "WHERE [ID] = 40".
                strSQL &= .ID
            End With
        Catch Ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    Public Shared Function GetSQL_Delete_StockMovementPackage(ByVal lStockMovementID As Long, _
                                                  ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            ' Targets every package row of one movement rather than a single package row.
            strSQL = " DELETE [StockMovementPackage] "
            strSQL &= " WHERE "
            strSQL &= " [StockMovementID] = " & lStockMovementID
        Catch Ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function
    ''' <summary>
    ''' sCondition is appended straight after the FROM clause with no separator added, so it needs
    ''' its own leading space and keyword, such as " WHERE [StockMovementID] = 12". An empty
    ''' condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_StockMovementPackage(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [StockMovementID] "
            sSQL &= ", [PackageID] "
            sSQL &= ", [FromBinLocationID] "
            sSQL &= ", [ToBinLocationID] "

            sSQL &= " FROM [StockMovementPackage] "

            sSQL &= sCondition

        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds two transactions for each line of the package at index iPackageNo. An index out of
    ''' range throws into the Catch, and whatever list was built so far is returned.
    ''' </summary>
    Public Shared Function PopulatePackageTransactions(ByVal typStockMovement As cls_StockMovement, _
                                                       ByVal iPackageNo As Integer, _
                                                       ByVal typConnection As IConnectionVars) As List(Of cls_WMS_StockTransaction)

        Dim lstPackageTransactions As New List(Of cls_WMS_StockTransaction)

        Try
            Dim objWMS_StockTransaction As cls_WMS_StockTransaction
            With typStockMovement
                Dim iLinesNo As Integer
                For iLinesNo = 0 To .StockMovementPackages(iPackageNo)._PackageLines.Count - 1
                    With .StockMovementPackages(iPackageNo)._PackageLines(iLinesNo)
                        objWMS_StockTransaction = New cls_WMS_StockTransaction
                        objWMS_StockTransaction.PrincipalID = typStockMovement.PrincipalID
                        ' Now is read once per line, so the two records of a line share a
                        ' timestamp, but different lines may differ slightly.
                        objWMS_StockTransaction.TransactionDate = Now
                        objWMS_StockTransaction.TransactionType = StockTransType.SMT
                        objWMS_StockTransaction.ReferenceID = typStockMovement.ID
                        objWMS_StockTransaction.UserID = typConnection.chlHandler.UserID
                        objWMS_StockTransaction.DocumentDate = typStockMovement.StockMovementDate
                        objWMS_StockTransaction.ProductID = .ProductID
                        ' Looks up the unit by principal, product and the line's unit code, and
                        ' stores the ID of the object returned.
                        objWMS_StockTransaction.UOMID = clsProdAltUOM.GetProdAltUOM(typConnection, typStockMovement.PrincipalID, .ProductID, ._UOMCode).ID
                        objWMS_StockTransaction.Serial_Batch = .SerialBatch
                        objWMS_StockTransaction.GradeID = .GradeID
                        objWMS_StockTransaction.MfgDate = .MfgDate
                        objWMS_StockTransaction.UseByDate = .UseByDate
                        objWMS_StockTransaction.WarehouseID = typStockMovement.FromWarehouseID
                        objWMS_StockTransaction.BinLocationID = typStockMovement.StockMovementPackages(iPackageNo).FromBinLocationID
                        objWMS_StockTransaction.PackageID = typStockMovement.StockMovementPackages(iPackageNo).PackageID
                        ' The outgoing record is negated and placed at the movement's source
                        ' warehouse and the package's source bin. For example, a Quantity of 10 is
                        ' stored as -10 in both Qty and TransactionQty.
                        objWMS_StockTransaction.Qty = .Quantity * -1
                        objWMS_StockTransaction.TransactionQty = .Quantity * -1
                        lstPackageTransactions.Add(objWMS_StockTransaction)

                        ' The incoming record starts from a Clone of the outgoing one. Only the
                        ' quantity sign, warehouse and bin are changed, so -10 becomes 10 at
                        ' ToWarehouseID and ToBinLocationID, while product, batch, dates and
                        ' PackageID stay the same.
                        objWMS_StockTransaction = objWMS_StockTransaction.Clone
                        objWMS_StockTransaction.Qty *= -1
                        objWMS_StockTransaction.TransactionQty *= -1
                        objWMS_StockTransaction.WarehouseID = typStockMovement.ToWarehouseID
                        objWMS_StockTransaction.BinLocationID = typStockMovement.StockMovementPackages(iPackageNo).ToBinLocationID
                        lstPackageTransactions.Add(objWMS_StockTransaction)
                    End With
                Next
            End With

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return lstPackageTransactions
    End Function
    ''' <summary>
    ''' Sets each package's location to its destination bin and the movement's ToWarehouseID, one
    ''' statement per package. An empty package list returns True without running anything.
    ''' </summary>
    Public Shared Function UpdatePackages(ByVal typStockMovement As cls_StockMovement, _
                                      ByVal typConnection As IConnectionVars) As Boolean

        Dim bResult As Boolean
        Try
            Dim strSQL As String = ""
            If typStockMovement.StockMovementPackages.Count = 0 Then
                Return (True)
            End If
            With typStockMovement
                For I As Integer = 0 To .StockMovementPackages.Count - 1
                    With .StockMovementPackages(I)
                        strSQL = clsPackage.GetSQL_UpdatePackageLocation(.PackageID, .ToBinLocationID, typStockMovement.ToWarehouseID, typConnection)
                        ' Each update goes through ExecTransaction. The loop stops at the first
                        ' failure and returns False, and earlier updates are not reversed here.
                        bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                        If Not bResult Then
                            Exit For
                        End If
                    End With
                Next
            End With

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            ' Returns False directly because bResult may still hold True from an earlier package.
            Return False
        End Try

        Return bResult
    End Function


End Class
