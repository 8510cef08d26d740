' Turns rows of the FMS_CreditorInvoiceManifest table into cls_FMS_CreditorInvoiceManifest objects
' and builds the SQL text to read, insert, update and delete them. It also rewrites all manifest
' links of one creditor invoice and keeps TMS_Manifest.InvoicedTotal in step with them. Reads
' build a SELECT with GetSQL_FMS_CreditorInvoiceManifest, run it through dbcConnector.GetDataSet
' and map the result in Populate_FMS_CreditorInvoiceManifestList. Writes build statement text with
' the GetSQL_* builders and run it through dbcConnector's transaction calls. Each method catches
' its exceptions and passes them to chlHandler.Err_Handler, so callers get a default result
' instead.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Reflection

Public Class clsCreditorInvoiceManifest

#Region " Populate Functions "

    ''' <summary>
    ''' DatasetIsEmpty gives a three-way answer. Error reports the connector's stored exception,
    ''' True (no rows) returns an empty list, and False maps each row of the first table only. A
    ''' DBNull in any column makes CLng or CDec throw; the exception is reported and the rows mapped
    ''' before it are still returned.
    ''' </summary>
    Public Shared Function Populate_FMS_CreditorInvoiceManifestList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_FMS_CreditorInvoiceManifest)

        Dim lsFMS_CreditorInvoiceManifest As New List(Of cls_FMS_CreditorInvoiceManifest)
        Dim DatasetTypeError As TrueFalseErrorType

        Try

            ' Check if the dataset is valid.
            DatasetTypeError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If DatasetTypeError <> TrueFalseErrorType.Error Then
                If DatasetTypeError = TrueFalseErrorType.False Then
                    For Each drdRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typFMS_CreditorInvoiceManifest As New cls_FMS_CreditorInvoiceManifest

                        ' Populate the FMS_CreditorInvoiceManifest list.
                        typFMS_CreditorInvoiceManifest.ID = CLng(drdRow("ID"))
                        typFMS_CreditorInvoiceManifest.ManifestID = CLng(drdRow("ManifestID"))
                        typFMS_CreditorInvoiceManifest.Amount = CDec(drdRow("Amount"))
                        typFMS_CreditorInvoiceManifest.CreditorInvoiceID = CLng(drdRow("CreditorInvoiceID"))
                        lsFMS_CreditorInvoiceManifest.Add(typFMS_CreditorInvoiceManifest)
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lsFMS_CreditorInvoiceManifest

    End Function

#End Region

#Region " Insert, Update and Delete Statements "

    ''' <summary>
    ''' Runs a single UPDATE in its own transaction and commits only if the statement succeeded. If
    ''' either the statement or the commit fails, it rolls back, reports the connector's stored
    ''' error and returns False.
    ''' </summary>
    Public Shared Function UpdateFMS_CreditorInvoiceManifest(ByVal typFMS_CreditorInvoiceManifest As cls_FMS_CreditorInvoiceManifest,
                                       ByVal typConnection As IConnectionVars) As Boolean

        Dim bReturnValue As Boolean = False
        Dim sSQL As String

        Try

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_FMS_CreditorInvoiceManifest(typFMS_CreditorInvoiceManifest, typConnection)
            bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bReturnValue Then
                bReturnValue = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bReturnValue Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function

    ''' <summary>
    ''' Follows the same begin, execute, commit or roll back sequence as the update. On failure it
    ''' also clears the connector's stored error after reporting it.
    ''' </summary>
    Public Shared Function InsertFMS_CreditorInvoiceManifest(ByVal typFMS_CreditorInvoiceManifest As cls_FMS_CreditorInvoiceManifest,
                                         ByVal typConnection As IConnectionVars) As Boolean

        Dim bReturnValue As Boolean = False
        Dim sSQL As String

        Try

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_FMS_CreditorInvoiceManifest(typFMS_CreditorInvoiceManifest, typConnection)
            bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bReturnValue Then
                bReturnValue = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bReturnValue Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clearing here means the error just reported is no longer held by the connector.
                ' The update method does not do this.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function

    ''' <summary>
    ''' Replaces every manifest link of the given invoice with the ones in InvoiceManifests. It runs
    ''' its statements through ExecTransaction but never begins, commits or rolls back a transaction
    ''' itself. It returns False as soon as any statement fails.
    ''' </summary>
    Public Shared Function SaveCreditorInvoiceManifests(typCreditorInvoice As cls_FMS_CreditorInvoice, typConnection As IConnectionVars) As Boolean

        Try

            ' The first batch undoes the old links before the new ones are written. For example, a
            ' manifest with InvoicedTotal 500 and an old link of 200 drops to 300. If a new link
            ' of 250 is then saved, the loop below raises it to 550.
            Dim sSQL As String = " UPDATE TMS_Manifest SET TMS_Manifest.InvoicedTotal = (M.InvoicedTotal - C.Amount) FROM TMS_Manifest M "
            sSQL &= " INNER JOIN FMS_CreditorInvoiceManifest C ON C.ManifestID = M.ID WHERE C.CreditorInvoiceID = " & typCreditorInvoice.ID & vbCrLf
            ' The subtraction must run before this DELETE, because it reads each old Amount from
            ' the link rows that this statement removes.
            sSQL &= " DELETE FROM FMS_CreditorInvoiceManifest WHERE CreditorInvoiceID = " & typCreditorInvoice.ID & vbCrLf
            ' Any manifest still pointing at this invoice is detached. Only the manifests in the
            ' new list get the ID back in the loop below.
            sSQL &= " UPDATE TMS_Manifest SET CreditorInvoiceID = 0 WHERE CreditorInvoiceID = " & typCreditorInvoice.ID
            Dim bExecTransaction As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bExecTransaction Then
                ' Each item's CreditorInvoiceID is overwritten with the invoice's ID on the
                ' caller's own object before its INSERT is built. With an empty list, the result
                ' is just that of the reset batch.
                For Each invoice In typCreditorInvoice.InvoiceManifests
                    invoice.CreditorInvoiceID = typCreditorInvoice.ID
                    sSQL = GetSQL_Insert_FMS_CreditorInvoiceManifest(invoice, typConnection)
                    bExecTransaction = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bExecTransaction Then
                        ' Links the manifest to the invoice, adds this Amount to its running
                        ' InvoicedTotal and sets SPAEmailedFlag to 1. Amount is written with
                        ' invariant culture so the decimal point stays a dot.
                        sSQL = " UPDATE TMS_Manifest SET TMS_Manifest.CreditorInvoiceID = " & typCreditorInvoice.ID
                        sSQL &= " , TMS_Manifest.InvoicedTotal = TMS_Manifest.InvoicedTotal + " & invoice.Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        sSQL &= " , TMS_Manifest.SPAEmailedFlag = 1 " ' reset as we have done amendments  7/2/2017
                        sSQL &= " WHERE ID = " & invoice.ManifestID
                        bExecTransaction = typConnection.dbcConnector.ExecTransaction(sSQL)
                    End If
                    ' Stops at the first failed statement. Statements already sent for earlier
                    ' items are not undone here.
                    If Not bExecTransaction Then
                        Exit For
                    End If
                Next
            End If

            Return bExecTransaction
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' ID is left out of the column list, and only ManifestID, Amount and CreditorInvoiceID are
    ''' written. For ManifestID 12, Amount 1234.5 and CreditorInvoiceID 7, the values part reads "(
    ''' 12, 1234.5, 7 )". If building the text throws, the returned text is an EXEC of
    ''' LogCriticalError with this method's name, so executing it logs instead of inserting.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_CreditorInvoiceManifest(typFMS_CreditorInvoiceManifest As cls_FMS_CreditorInvoiceManifest, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typFMS_CreditorInvoiceManifest
                sSQL = " INSERT INTO [FMS_CreditorInvoiceManifest] "
                sSQL &= " ( "
                sSQL &= "  [ManifestID] "
                sSQL &= ", [Amount] "
                sSQL &= ", [CreditorInvoiceID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .ManifestID
                sSQL &= ", " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .CreditorInvoiceID
                sSQL &= " ) "
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Overwrites all three data columns of the row whose ID matches. It has the same
    ''' LogCriticalError fallback text as the insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_CreditorInvoiceManifest(typFMS_CreditorInvoiceManifest As cls_FMS_CreditorInvoiceManifest, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typFMS_CreditorInvoiceManifest
                sSQL = " UPDATE [FMS_CreditorInvoiceManifest] "
                sSQL &= " SET "
                sSQL &= " [ManifestID] = " & .ManifestID
                sSQL &= ", [Amount] = " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [CreditorInvoiceID] = " & .CreditorInvoiceID
                sSQL &= " WHERE "
                sSQL &= " [ID] = " & .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Deletes exactly one row by ID. It returns the LogCriticalError text if building the
    ''' statement fails.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_CreditorInvoiceManifest(typFMS_CreditorInvoiceManifest As cls_FMS_CreditorInvoiceManifest, typConnection As IConnectionVars) As String

        Dim sSQL As String

        Try

            sSQL = " DELETE [FMS_CreditorInvoiceManifest] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFMS_CreditorInvoiceManifest.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' The column list matches the names Populate_FMS_CreditorInvoiceManifestList reads. sCondition
    ''' is appended verbatim after the FROM clause, so it must be a complete clause such as "WHERE
    ''' ManifestID = 5". With the default, every row is selected.
    ''' </summary>
    Public Shared Function GetSQL_FMS_CreditorInvoiceManifest(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ManifestID] "
            sSQL &= ", [Amount] "
            sSQL &= ", [CreditorInvoiceID] "
            sSQL &= " FROM [FMS_CreditorInvoiceManifest] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Delegates to the string overload with an ID filter. When no row matches, it returns a fresh,
    ''' unfilled object rather than Nothing.
    ''' </summary>
    Public Shared Function GetFMS_CreditorInvoiceManifest(ByVal lFMS_CreditorInvoiceManifestID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_FMS_CreditorInvoiceManifest
        Dim typFMS_CreditorInvoiceManifest As New cls_FMS_CreditorInvoiceManifest

        Try
            typFMS_CreditorInvoiceManifest = GetFMS_CreditorInvoiceManifest(" WHERE [ID] = " & lFMS_CreditorInvoiceManifestID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CreditorInvoiceManifest
    End Function

    ''' <summary>
    ''' Only the first matching row is returned, and no rows gives a new empty object. If an
    ''' exception is caught before the variable is assigned, the function returns Nothing.
    ''' </summary>
    Public Shared Function GetFMS_CreditorInvoiceManifest(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_FMS_CreditorInvoiceManifest
        Dim typFMS_CreditorInvoiceManifest As cls_FMS_CreditorInvoiceManifest

        Try
            Dim sSQL As String = GetSQL_FMS_CreditorInvoiceManifest(typConnection, sSearchClause)
            Dim lsFMS_CreditorInvoiceManifestList As List(Of cls_FMS_CreditorInvoiceManifest) = Populate_FMS_CreditorInvoiceManifestList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If lsFMS_CreditorInvoiceManifestList.Count > 0 Then
                typFMS_CreditorInvoiceManifest = lsFMS_CreditorInvoiceManifestList.Item(0)
            Else
                typFMS_CreditorInvoiceManifest = New cls_FMS_CreditorInvoiceManifest
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CreditorInvoiceManifest
    End Function

    ''' <summary>
    ''' Returns every link row for one creditor invoice. The list is empty when there are no rows or
    ''' when an error is caught.
    ''' </summary>
    Public Shared Function GetFMS_CreditorInvoiceManifestList(ByVal lInvoiceID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_FMS_CreditorInvoiceManifest)
        Dim lsCreditorInvoiceManifests As New List(Of cls_FMS_CreditorInvoiceManifest)

        Try
            Dim sSql As String = GetSQL_FMS_CreditorInvoiceManifest(typConnection, "WHERE CreditorInvoiceID = " & lInvoiceID)
            lsCreditorInvoiceManifests = Populate_FMS_CreditorInvoiceManifestList(typConnection.dbcConnector.GetDataSet(sSql), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lsCreditorInvoiceManifests
    End Function

    ''' <summary>
    ''' Same as the invoice lookup but filtered on ManifestID. This gives every invoice link that
    ''' points at one manifest.
    ''' </summary>
    Public Shared Function GetFMS_CreditorInvoiceManifestListFromManifestId(ByVal lManifestId As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_FMS_CreditorInvoiceManifest)
        Dim lsCreditorInvoiceManifests As New List(Of cls_FMS_CreditorInvoiceManifest)

        Try
            Dim sSql As String = GetSQL_FMS_CreditorInvoiceManifest(typConnection, "WHERE ManifestID = " & lManifestId)
            lsCreditorInvoiceManifests = Populate_FMS_CreditorInvoiceManifestList(typConnection.dbcConnector.GetDataSet(sSql), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lsCreditorInvoiceManifests
    End Function

#End Region

End Class
