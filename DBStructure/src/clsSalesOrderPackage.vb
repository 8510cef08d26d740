' Reads, writes and rebuilds the links between sales orders and warehouse packages in the
' SalesOrderPackage table. The GetSQL_ builders turn a cls_SalesOrderPackage or an order ID into
' SQL text by concatenating the numeric values. Insert, Update and Save pass that text to the
' connector held by IConnectionVars. Reads go the other way: GetSQL_SalesOrderPackage feeds
' GetDataSet, and the rows are handed to Populate_SalesOrderPackage. SaveSalesOrderPackages first
' releases and deletes an order's existing links, then re-inserts each package line and marks the
' matching WMS_Package row as reserved or despatched. Errors go to chlHandler.Err_Handler and
' reach callers as False, an empty string or a default object rather than as exceptions.
Option Explicit On
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsSalesOrderPackage

    ''' <summary>
    ''' Copies one row of the first table into a new cls_SalesOrderPackage; the row is lRow, or the
    ''' first row when lRow is omitted. The object is created before any check, so an empty dataset,
    ''' a reported dataset error or a failed conversion still returns an object, left with default
    ''' or partly filled values, rather than Nothing.
    ''' </summary>
    Public Shared Function Populate_SalesOrderPackage(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_SalesOrderPackage
        ' Create new variable
        Populate_SalesOrderPackage = New cls_SalesOrderPackage
        Try
            ' Exit function if dataset is empty
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error_Occured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Exit Function still returns the empty object assigned above.
                    Exit Function
                Case TrueFalseErrorType.Is_False
                    With dtsDataset.Tables(0).Rows(lRow)

                        ' CLng and CInt throw on DBNull or non-numeric values; the Catch reports
                        ' it, and any fields already assigned keep their values.
                        Populate_SalesOrderPackage.ID = CLng(.Item("ID"))
                        Populate_SalesOrderPackage.SalesOrderID = CLng(.Item("SalesOrderID"))
                        Populate_SalesOrderPackage.PackageID = CLng(.Item("PackageID"))
                        Populate_SalesOrderPackage.CreatedAfterDespatch = CInt(.Item("CreatedAfterDespatch"))
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Update data in DB
    ''' </summary>
    ''' <param name="typSalesOrderPackage"></param>
    ''' <param name="typConnection"></param>
    ''' <returns>True if successful at updating record, false if not</returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateSalesOrderPackage(ByVal typSalesOrderPackage As cls_SalesOrderPackage, ByVal typConnection As IConnectionVars) As Boolean
        ' Starts as False, so an exception while building or running the SQL leaves the function
        ' reporting failure.
        UpdateSalesOrderPackage = False

        Try
            ' Create variables
            Dim strSQL As String = ""

            ' Get SQL
            strSQL = GetSQL_Update_SalesOrderPackage(typSalesOrderPackage, typConnection)

            ' Execute SQL
            UpdateSalesOrderPackage = typConnection.dbcConnector.ExecSQL(strSQL)

            ' A False result from ExecSQL is reported with the connector's stored exception, so
            ' the caller gets both the message and the False return value.
            If UpdateSalesOrderPackage = False Then
                ' Display error message
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Insert data into DB
    ''' </summary>
    ''' <param name="typSalesOrderPackage"></param>
    ''' <param name="typConnection"></param>
    ''' <returns>True if successful at updating record, false if not</returns>
    ''' <remarks></remarks>
    Public Shared Function InsertSalesOrderPackage(ByVal typSalesOrderPackage As cls_SalesOrderPackage, ByVal typConnection As IConnectionVars) As Boolean
        ' The INSERT leaves out the row's ID, and this method does not set the object's ID
        ' afterwards; SaveSalesOrderPackages reads Identity() to fill it.
        InsertSalesOrderPackage = False

        Try
            ' Create variables
            Dim strSQL As String = ""

            ' Get SQL
            strSQL = GetSQL_Insert_SalesOrderPackage(typSalesOrderPackage, typConnection)

            ' Execute SQL
            InsertSalesOrderPackage = typConnection.dbcConnector.ExecSQL(strSQL)

            If InsertSalesOrderPackage = False Then
                ' Display error message
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    'SQL Builders

    Public Shared Function GetSQL_Insert_SalesOrderPackage(ByVal typSalesOrderPackage As cls_SalesOrderPackage, ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_SalesOrderPackage = ""
        Try
            With typSalesOrderPackage
                GetSQL_Insert_SalesOrderPackage = " INSERT INTO [SalesOrderPackage] "
                GetSQL_Insert_SalesOrderPackage &= " ( "
                ' ID is not listed, so the database assigns it.
                GetSQL_Insert_SalesOrderPackage &= "  [SalesOrderID] "
                GetSQL_Insert_SalesOrderPackage &= ", [PackageID] "
                GetSQL_Insert_SalesOrderPackage &= ", [CreatedAfterDespatch] "

                GetSQL_Insert_SalesOrderPackage &= " ) "
                GetSQL_Insert_SalesOrderPackage &= " VALUES "
                GetSQL_Insert_SalesOrderPackage &= " ( "
                ' Values are concatenated as plain numbers. For example, SalesOrderID 12,
                ' PackageID 34 and CreatedAfterDespatch 0 produce the VALUES list " (  12, 34, 0 )
                ' ".
                GetSQL_Insert_SalesOrderPackage &= "  " & .SalesOrderID
                GetSQL_Insert_SalesOrderPackage &= ", " & .PackageID
                GetSQL_Insert_SalesOrderPackage &= ", " & .CreatedAfterDespatch
                GetSQL_Insert_SalesOrderPackage &= " ) "

            End With

        Catch ex As Exception
            ' On failure the returned text becomes a call to LogCriticalError naming this method,
            ' so a caller that executes the result runs that procedure instead of a partial
            ' statement.
            GetSQL_Insert_SalesOrderPackage = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE of the three data columns, matched on the object's ID, so the object must
    ''' carry the ID of an existing row. For example, ID 7 ends the text with " WHERE  [ID]  = 7".
    ''' </summary>
    Public Shared Function GetSQL_Update_SalesOrderPackage(ByVal typSalesOrderPackage As cls_SalesOrderPackage, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_SalesOrderPackage = ""
        Try
            With typSalesOrderPackage
                GetSQL_Update_SalesOrderPackage = " UPDATE [SalesOrderPackage] "
                GetSQL_Update_SalesOrderPackage &= " SET "
                GetSQL_Update_SalesOrderPackage &= "  [SalesOrderID] = " & .SalesOrderID
                GetSQL_Update_SalesOrderPackage &= ", [PackageID] = " & .PackageID
                GetSQL_Update_SalesOrderPackage &= ", [CreatedAfterDespatch] = " & .CreatedAfterDespatch

                GetSQL_Update_SalesOrderPackage &= " WHERE "
                GetSQL_Update_SalesOrderPackage &= " [ID] "
                GetSQL_Update_SalesOrderPackage &= " = "
                GetSQL_Update_SalesOrderPackage &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_SalesOrderPackage = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a DELETE for the single row whose ID the object carries.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SalesOrderPackage(ByVal typSalesOrderPackage As cls_SalesOrderPackage, ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_SalesOrderPackage = ""
        Try
            GetSQL_Delete_SalesOrderPackage = " DELETE [SalesOrderPackage] "
            GetSQL_Delete_SalesOrderPackage &= " WHERE "
            GetSQL_Delete_SalesOrderPackage &= " [ID] = " & typSalesOrderPackage.ID
        Catch ex As Exception
            GetSQL_Delete_SalesOrderPackage = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended right after the FROM clause with no space added, so it must bring its
    ''' own leading space and keyword, as " WHERE SalesOrderID = ..." does in GetSalesOrderPackage.
    ''' The empty default selects every row.
    ''' </summary>
    Public Shared Function GetSQL_SalesOrderPackage(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_SalesOrderPackage = ""
        Try
            GetSQL_SalesOrderPackage = " SELECT "
            GetSQL_SalesOrderPackage &= "  [ID] "
            GetSQL_SalesOrderPackage &= ", [SalesOrderID] "
            GetSQL_SalesOrderPackage &= ", [PackageID] "
            GetSQL_SalesOrderPackage &= ", [CreatedAfterDespatch] "

            GetSQL_SalesOrderPackage &= " FROM [SalesOrderPackage] "
            GetSQL_SalesOrderPackage &= sCondition
        Catch ex As Exception
            GetSQL_SalesOrderPackage = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_RollbackPackages(ByVal lSalesOrderID As Long, ByVal typConnection As IConnectionVars) As String
        GetSQL_RollbackPackages = ""
        Try
            ' Builds one batch of two statements: first clear IsReserved on every WMS_Package
            ' linked to the order, then delete those links. The UPDATE has to come first because
            ' it finds the packages through the very SalesOrderPackage rows that the DELETE
            ' removes.
            GetSQL_RollbackPackages = " UPDATE WMS_Package SET IsReserved = 0 " & vbNewLine
            GetSQL_RollbackPackages &= " FROM WMS_Package " & vbNewLine
            GetSQL_RollbackPackages &= " INNER JOIN SalesOrderPackage ON SalesOrderPackage.PackageID = WMS_Package.ID " & vbNewLine
            GetSQL_RollbackPackages &= " WHERE SalesOrderPackage.SalesOrderID = " & lSalesOrderID & vbNewLine
            GetSQL_RollbackPackages &= " DELETE FROM SalesOrderPackage WHERE SalesOrderID = " & lSalesOrderID & vbNewLine

        Catch ex As Exception
            GetSQL_RollbackPackages = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites an order's package links from typSalesOrder.PackageLines and sets each package's
    ''' reserved or despatched state. It stops and returns False at the first statement that fails.
    ''' </summary>
    Public Shared Function SaveSalesOrderPackages(typSalesOrder As cls_SalesOrder,
                                                  ByVal bDespatch As Boolean,
                                                  ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' A cancelled order that is not being despatched is left untouched and counts as
            ' success; a cancelled order with bDespatch True still goes through the full save.
            If typSalesOrder.OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Cancelled, typConnection) AndAlso bDespatch = False Then
                Return True
            End If

            'Set SQL
            Dim sSQL As String = ""

            ' Existing links are removed and their packages un-reserved first, so lines dropped
            ' from PackageLines lose their reservation and the loop below can insert every current
            ' line afresh.
            sSQL = GetSQL_RollbackPackages(typSalesOrder.ID, typConnection)

            'Execute SQL
            Dim bResult As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' If the rollback fails, nothing is inserted and False is returned. With no package
            ' lines, the result is simply the rollback's result.
            If bResult Then

                For lLine As Integer = 0 To typSalesOrder.PackageLines.Count - 1

                    ' Set before the insert so each line is written against this order, whatever
                    ' SalesOrderID it held before.
                    typSalesOrder.PackageLines(lLine).SalesOrderID = typSalesOrder.ID

                    sSQL = GetSQL_Insert_SalesOrderPackage(typSalesOrder.PackageLines(lLine), typConnection)
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bResult = False Then Exit For
                    ' Identity() is read straight after this line's insert and stored on the line,
                    ' so the in-memory line carries the ID of the row just written.
                    typSalesOrder.PackageLines(lLine).ID = typConnection.dbcConnector.Identity()

                    If bDespatch = True Then

                        ' A credit note reverses a despatch by clearing IsDespatched, while a
                        ' normal despatch sets it along with the server's current date and the
                        ' handler's UserID.
                        If typSalesOrder.IsCreditNote Then
                            sSQL = "UPDATE WMS_Package SET IsDespatched = " & 0
                            sSQL &= " WHERE ID = " & typSalesOrder.PackageLines(lLine).PackageID
                        Else
                            sSQL = "UPDATE WMS_Package SET IsDespatched = " & 1
                            sSQL &= " ,DateDespatched = GETDATE(), DespatchedByID = " & typConnection.chlHandler.UserID
                            sSQL &= " WHERE ID = " & typSalesOrder.PackageLines(lLine).PackageID
                        End If

                        bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

                    Else

                        ' When not despatching, the package is marked reserved again, redoing the
                        ' reservation that the rollback cleared.
                        sSQL = "UPDATE WMS_Package SET IsReserved = " & 1
                        sSQL &= " WHERE ID = " & typSalesOrder.PackageLines(lLine).PackageID
                        bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

                    End If

                    ' The loop stops at the first failed statement, and the lines before it stay
                    ' written; the False result is returned below.
                    If bResult = False Then Exit For

                Next

            End If

            Return bResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads every link row for one order into a list. An empty result, a reported dataset error or
    ''' an exception all give an empty list, because the function value is preset to a new list.
    ''' </summary>
    Public Shared Function GetSalesOrderPackage(lSalesOrderID As Long,
                                                ByVal typConnection As IConnectionVars) As List(Of cls_SalesOrderPackage)

        GetSalesOrderPackage = New List(Of cls_SalesOrderPackage)

        Try

            Dim sSql As String = ""
            Dim typData As DataSet
            Dim typItemList As New List(Of cls_SalesOrderPackage)

            sSql = GetSQL_SalesOrderPackage(typConnection, " WHERE SalesOrderID = " & lSalesOrderID)

            ' Get data
            typData = typConnection.dbcConnector.GetDataSet(sSql)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(typData)
                Case TrueFalseErrorType.Error_Occured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.Is_False
                    For intRow As Integer = 0 To typData.Tables(0).Rows.Count - 1
                        ' Each row index is passed to Populate_SalesOrderPackage, which reads just
                        ' that row from the same dataset.
                        typItemList.Add(clsSalesOrderPackage.Populate_SalesOrderPackage(typData, typConnection, intRow))
                    Next
            End Select

            Return typItemList

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


End Class
