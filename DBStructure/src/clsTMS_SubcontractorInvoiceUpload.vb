' Imports uploaded subcontractor invoice lines into TMS_SubcontractorInvoiceUpload, checks them
' against subcontractors, consignments and manifests, and later spreads each unprocessed charge
' over manifest consignment cost records. ValidateImport checks an upload table and writes its
' messages and duplicate or reversal marks back into the rows. ImportSubcontractorUpload reshapes
' a table through ToList and ToDataTable and hands it to a stored procedure as a table-valued
' parameter. ProcessSubcontractorInvoices reads the unprocessed lines and runs
' ProcessSubcontractorInvoice on each in its own transaction, collecting touched manifest IDs in
' the shared _lstManifestsToUpdate. UpdateAllManifests then rewrites the subcontractor cost of
' every collected manifest in one further transaction, and the list is cleared only when that
' commit succeeds.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Apart from the shared manifest list, the class keeps no state; each call works from its
''' arguments and the connection passed in.
''' </summary>
Public Class clsTMS_SubcontractorInvoiceUpload


    ''' <summary>
    ''' This list is shared across calls and is cleared once the manifest totals are committed.
    ''' Every manifest ID added stays until then and is included in each later UpdateAllManifests.
    ''' </summary>
    Private Shared _lstManifestsToUpdate As New List(Of Long)

    ''' <summary>
    ''' Upload SubcontractorInvoice
    ''' </summary>
    ''' <param name="dtSubcontractorInvoiceUpload">dtSubcontractorInvoiceUpload as data table</param>
    ''' <param name="typConnection">typConnection as Connection</param>
    ''' <returns>DataView</returns>
    ''' <remarks></remarks>
    Public Shared Function ImportSubcontractorUpload(ByVal dtSubcontractorInvoiceUpload As DataTable, ByVal typConnection As IConnectionVars) As DataView

        Dim lstSubcontractorInvoicesUpload As New List(Of cls_TMS_SubcontractorInvoiceUpload)
        Dim dtSubcontractorInvoicesUploaded As DataTable

        ' Rebuilding the table through the entity keeps only the columns whose names match a
        ' public field of cls_TMS_SubcontractorInvoiceUpload, in field order. Fields with no
        ' matching column get the values a new entity holds, and columns that match no field are
        ' dropped.
        dtSubcontractorInvoicesUploaded = ToDataTable(ToList(Of cls_TMS_SubcontractorInvoiceUpload)(dtSubcontractorInvoiceUpload))

        ' The Boolean result is not used here; InsertSubcontractorInvoices reports its own
        ' failures through Err_Handler, and the processing view below is read either way.
        InsertSubcontractorInvoices(dtSubcontractorInvoicesUploaded, typConnection)

        ' Returns every unprocessed upload line, not only the ones just inserted, each joined to
        ' its consignment, creditor, subcontractor and manifest IDs.
        Return GetTMS_SubcontractorInvoiceUploadProcessing(typConnection)

    End Function

    ''' <summary>
    ''' Gives the type a DataTable column should use. Reference types come back unchanged,
    ''' Nullable(Of T) is unwrapped to T, and plain value types pass through. Example: Nullable(Of
    ''' Decimal) yields Decimal, String stays String, Integer stays Integer. And does not
    ''' short-circuit, so IsNullable is also called for Nothing; its catch answers False, and
    ''' Nothing is returned.
    ''' </summary>
    Public Shared Function GetCoreType(ByVal t As Type) As Type
        Dim core As Type

        Try
            If Not t Is Nothing And IsNullable(t) Then
                If Not t.IsValueType Then
                    Return t
                Else
                    Return Nullable.GetUnderlyingType(t)
                End If
            Else
                core = t
            End If

        Catch ex As Exception
            'Don't manage error here
        End Try

        Return core

    End Function

    ''' <summary>
    ''' Maps each DataRow to a new T by copying each column into the public field with the same
    ''' name, converted to the field's type with Convert.ChangeType. Only fields are filled, not
    ''' properties. A value that cannot be converted, such as DBNull for an Integer field, is
    ''' skipped and that field keeps its default. Any error outside the inner handler makes the
    ''' function end without a Return, which gives Nothing.
    ''' </summary>
    Public Shared Function ToList(Of T As New)(ByVal dt As DataTable) As List(Of T)
        Dim retVal As List(Of T)
        Dim columnNames As DataColumnCollection
        Dim fields() As System.Reflection.FieldInfo
        Try

            retVal = New List(Of T)

            columnNames = dt.Columns
            fields = GetType(T).GetFields()

            For Each row As DataRow In dt.Rows

                Dim value As New T

                For Each column As DataColumn In columnNames
                    ' A column whose name matches no field of T is ignored.
                    For Each fld In From f In fields Where f.Name = column.ColumnName
                        Try
                            Dim fldtype As Type

                            fldtype = fld.FieldType
                            ' row(fld.Name) reads the right column because the filter above makes
                            ' the field name equal to the column name.
                            fld.SetValue(value, Convert.ChangeType(row(fld.Name), fldtype))

                        Catch ex As Exception
                            'Cannot find value/datatype, error handled in Class
                        End Try
                    Next
                Next

                retVal.Add(value)

            Next

            Return retVal

        Catch ex As Exception
            'Don't manage error here
        End Try

    End Function

    ''' <summary>
    ''' Builds a table named after T with one column per public field, in the order GetFields
    ''' returns them, then adds one row per item. The values are filled in that same field order, so
    ''' Rows.Add lines them up with the columns by position.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Dim table As DataTable
        Dim fields() As System.Reflection.FieldInfo
        Try

            table = New DataTable(GetType(T).Name)

            fields = GetType(T).GetFields()

            For Each fld In fields
                Dim type As Type

                ' DataTable columns cannot be typed as Nullable(Of T), so GetCoreType supplies the
                ' underlying type instead.
                type = GetCoreType(fld.FieldType)
                table.Columns.Add(fld.Name, type)
            Next

            For Each item As T In items

                Dim values(fields.Length - 1) As Object

                For i As Integer = 0 To fields.Length - 1
                    values(i) = fields(i).GetValue(item)
                Next

                table.Rows.Add(values)
            Next
            Return table
        Catch ex As Exception
            'Don't manage error here
        End Try

    End Function

    ''' <summary>
    ''' Checks every row of the upload table and writes the findings into the row itself. The table
    ''' must therefore carry Error, Duplicate, Reversed and ID columns besides SubcontractorCode,
    ''' ConsignmentNo, ManifestNo and InvoiceNo. Each lookup runs once for the distinct values
    ''' before the loop. The result counts rows with at least one error and rows blocked as existing
    ''' duplicates; after a reported exception, Nothing is returned.
    ''' </summary>
    Public Shared Function ValidateImport(dtSCIU_Import As DataTable, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional WithReversal As Boolean = False) As ValidateImportResult
        Dim SubcontractorCodes As List(Of String)
        Dim ConsignmentNos As List(Of String)
        Dim lstSubcontractors As List(Of cls_TMS_Subcontractor)
        Dim lstConsignments As List(Of cls_TMS_Consignment)
        Dim dtCreditorManifestConsignment As DataTable
        Dim dtSubcontractorInvoiceUploads As DataTable
        Dim lstManifest As List(Of cls_TMS_Manifest)
        Dim res As ValidateImportResult
        Dim err As Boolean
        Dim ManifestFound As Boolean


        Try
            res = New ValidateImportResult

            ''get distinct Codes.
            SubcontractorCodes = (From f In ToList(Of cls_TMS_SubcontractorInvoiceUpload)(dtSCIU_Import)
                                  Group By f.SubcontractorCode
                                  Into Group
                                  Select SubcontractorCode).ToList

            ' Grouping by the key and selecting it gives one entry per distinct value, so a
            ' consignment repeated on many lines is looked up only once.
            ConsignmentNos = (From f In ToList(Of cls_TMS_SubcontractorInvoiceUpload)(dtSCIU_Import)
                              Group By f.ConsignmentNo
                              Into Group
                              Select ConsignmentNo).ToList

            lstSubcontractors = ValidateSubcontractorCodes(SubcontractorCodes, typConnection)
            lstConsignments = ValidateConsignmentNos(ConsignmentNos, typConnection)
            ' Only the first table is used. It pairs each subcontractor's creditor code with the
            ' consignment numbers and references found on that subcontractor's manifests.
            dtCreditorManifestConsignment = ValidateSubcontractorManifests(SubcontractorCodes, ConsignmentNos, typConnection).Tables(0)
            ' All stored upload rows are read, processed or not, so the duplicate check below
            ' compares against the whole history.
            dtSubcontractorInvoiceUploads = GetTMS_SubcontractorInvoiceUploads(typConnection)

            lstManifest = ValidateManifestNos((From f In ToList(Of cls_TMS_SubcontractorInvoiceUpload)(dtSCIU_Import)
                              Group By f.ManifestNo
                              Into Group
                              Select ManifestNo).ToList, typConnection)

            For Each Row As DataRow In dtSCIU_Import.Rows

                ' The message is reset here. Each failed check then appends a text that starts
                ' with a space, so one row can carry several messages, for example " S01
                ' Subcontractor not found. C100 Consignment not found."
                Row("Error") = ""
                err = False

                'if no SubcontractorCode found in the system.
                If lstSubcontractors Is Nothing OrElse lstSubcontractors.Count = 0 OrElse lstSubcontractors.Where(Function(f) f.Creditor.Code = Row("SubcontractorCode").ToString).Count = 0 Then

                    Row("Error") &= " " & Row("SubcontractorCode") & " Subcontractor not found."
                    err = True

                End If

                'if no ConsignmentNo found in the system check consignment No and consignmentReference
                If lstConsignments Is Nothing OrElse lstConsignments.Where(Function(f) f.Consignment_Number = Row("ConsignmentNo").ToString Or f.Consignment_Reference = Row("ConsignmentNo").ToString).Count = 0 Then
                    ' An upload value counts as found when it equals either the consignment number
                    ' or the consignment reference, the same two columns ValidateConsignmentNos
                    ' searched.
                    Row("Error") &= " " & Row("ConsignmentNo") & " Consignment not found."
                    err = True

                End If

                ' The manifest check runs only when the lookup returned a list. An empty list
                ' still marks every row, because no manifest number can match it.
                If lstManifest IsNot Nothing Then
                    If lstManifest Is Nothing OrElse lstManifest.Where(Function(f) f.ManifestNumber = Row("ManifestNo").ToString).Count = 0 Then
                        Row("Error") &= " " & Row("ManifestNo") & " Manifest not found."
                        err = True

                    End If
                End If


                'if consignment No is not found in Manifest
                ManifestFound = False
                ' A row passes this check when any returned pair has its subcontractor code and
                ' also matches its consignment number or reference, meaning the consignment sits
                ' on a manifest of that subcontractor. The manifest number itself is not compared
                ' here.
                For Each lineRow As DataRow In dtCreditorManifestConsignment.Rows
                    If (Row("SubcontractorCode").ToString = lineRow("Code").ToString And (Row("ConsignmentNo").ToString = lineRow("Consignment_Number").ToString Or Row("ConsignmentNo").ToString = lineRow("Consignment_Reference").ToString)) Then
                        ManifestFound = True
                    End If
                Next
                If Not ManifestFound Then
                    Row("Error") &= " No match found for Subcontractor / Consignment No "
                    err = True
                End If

                'If Invoice Number exists
                For Each line As DataRow In dtSubcontractorInvoiceUploads.Rows
                    ' A stored row counts as the same invoice when invoice number, subcontractor
                    ' code and consignment number all match. Every matching stored row is handled
                    ' in turn, so with several matches the last one's values stay in the row, and
                    ' DuplicateCount can rise more than once for that row.
                    If ((Row("InvoiceNo") = line("InvoiceNo")) And (Row("SubcontractorCode") = line("SubcontractorCode")) And (Row("ConsignmentNo") = line("ConsignmentNo"))) Then

                        'duplicate invoice found. Has it previously been reversed
                        'reversed check and reversal selected
                        If WithReversal = True And line("Reversed") = 0 Then
                            ' With reversal chosen and the stored copy not yet reversed, the row
                            ' gets Reversed = 1 and the stored ID.
                            ' InsertSubcontractorInvoices(list) treats ID > 0 with Reversed = 1 as
                            ' an update that negates Charges, so 150.00 becomes -150.00. This case
                            ' is not counted as an error.
                            Row("Error") &= " Invoice Exists. Reversing"
                            Row("Duplicate") = 1
                            Row("Reversed") = 1
                            Row("ID") = line("ID")

                            'Reversal check and reversal not selected
                        ElseIf WithReversal = False And line("Reversed") = 1 Then
                            ' A stored copy that was already reversed lets the invoice be added
                            ' again. ID 0 and Reversed 0 send it down the insert path.
                            Row("Error") &= " Previously reversed. Allowed to add."
                            Row("Duplicate") = 1
                            Row("Reversed") = 0
                            Row("ID") = 0
                            'reversed check and reversal not selected
                        ElseIf WithReversal = False And line("Reversed") = 0 Then
                            ' Without reversal, an unreversed stored copy blocks the row as both
                            ' an error and a counted duplicate. With reversal chosen and the
                            ' stored copy already reversed, none of the three cases applies, and
                            ' this check leaves the row unmarked.
                            Row("Error") &= " Invoice Exists. Select reversal to remove"
                            Row("Duplicate") = True
                            Row("ID") = line("ID")
                            err = True
                            res.DuplicateCount += 1
                        End If
                    End If
                Next

                ' ErrorCount counts rows, not messages, because err is only a flag per row.
                If err Then
                    res.ErrorCount += 1
                End If

            Next

            Return res

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Reads the whole upload table for the duplicate check in ValidateImport. On an exception the
    ''' error is reported and Nothing is returned.
    ''' </summary>
    Private Shared Function GetTMS_SubcontractorInvoiceUploads(ByVal typConnection As IConnectionVars) As DataTable
        Dim Sql As String = ""

        Try
            Sql = ""
            Sql = " SELECT * FROM TMS_SubcontractorInvoiceUpload "

            Return typConnection.dbcConnector.GetDataSet(Sql).Tables(0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Shared Function ValidateManifestNos(ManifestNos As List(Of String), typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_TMS_Manifest)
        Dim Sql As String = ""

        Try
            Sql = ""

            ' The manifest numbers from the upload go into one IN list, and clsTMS_Manifest turns
            ' the matching rows into entities.
            Sql = clsTMS_Manifest.GetSQL_TMS_Manifest($"WHERE ManifestNumber IN {clsCommonFunctions.CreateSQLINStatementFromList(ManifestNos, typConnection)}", typConnection)

            Return clsTMS_Manifest.Populate_TMS_Manifests(typConnection.dbcConnector.GetDataSet(Sql), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Shared Function ValidateConsignmentNos(ConsignmentNos As List(Of String), typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_TMS_Consignment)
        Dim Sql As String = ""

        Try
            Sql = ""
            Dim sInConsignment As String = clsCommonFunctions.CreateSQLINStatementFromList(ConsignmentNos, typConnection)

            'Search on consignment number and consignment reference
            Sql = clsConsignment.GetSQL_TMS_Consignment($"WHERE Consignment_Number IN {sInConsignment} OR Consignment_Reference IN {sInConsignment}", typConnection)

            Return clsConsignment.Populate_TMS_Consignments(typConnection.dbcConnector.GetDataSet(Sql), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    Private Shared Function ValidateSubcontractorCodes(SubcontractorCodes As List(Of String), typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_TMS_Subcontractor)
        Dim Sql As String = ""

        Try
            Sql = ""
            ' The join to Creditor through CreditorID filters subcontractors by creditor code.
            ' ValidateImport later compares that same value through f.Creditor.Code.
            Sql = clsSubcontractor.GetSQL_TMS_Subcontractor($" JOIN (SELECT ID AS C_ID, CODE FROM Creditor) AS C ON C.C_ID = TMS_Subcontractor.CreditorID WHERE C.CODE IN {clsCommonFunctions.CreateSQLINStatementFromList(SubcontractorCodes, typConnection)}", typConnection)
            Return clsSubcontractor.Populate_TMS_Subcontractors(typConnection.dbcConnector.GetDataSet(Sql), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the distinct consignment number, reference, manifest number and creditor code for
    ''' each manifest line whose manifest belongs to one of the given subcontractors and whose
    ''' consignment matches a given number or reference.
    ''' </summary>
    Private Shared Function ValidateSubcontractorManifests(SubcontractorCodes As List(Of String), ConsignmentNos As List(Of String), typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataSet
        Dim Sql As String = ""

        Try
            Sql = ""
            Dim sINSubcontractor As String = clsCommonFunctions.CreateSQLINStatementFromList(SubcontractorCodes, typConnection)
            Dim sINConsignmentNo As String = clsCommonFunctions.CreateSQLINStatementFromList(ConsignmentNos, typConnection)

            Sql = " Select  DISTINCT C.Consignment_Number, C.Consignment_Reference, M.ManifestNumber,CR.Code from TMS_Manifest M "
            Sql += " Join TMS_ManifestLine ML ON M.ID = ML.ManifestID "
            Sql += " Join TMS_Consignment C ON ML.ConsignmentID = C.ID "
            Sql += " Join TMS_Subcontractor S ON M.SubcontractorID = S.ID "
            Sql += " Join Creditor CR on CR.ID = S.CreditorID "
            Sql += $" WHERE CR.Code in {sINSubcontractor}"
            ' The consignment test is wrapped in parentheses so its OR stays inside the AND with
            ' the creditor filter.
            Sql += $" And (C.Consignment_Number IN {sINConsignmentNo} OR C.Consignment_Reference IN {sINConsignmentNo})"

            Return typConnection.dbcConnector.GetDataSet(Sql)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Answers True for any reference type and for Nullable(Of T), such as Integer?, and False for
    ''' other value types such as Integer. For Nothing, reading IsValueType throws, and the catch
    ''' answers False.
    ''' </summary>
    Private Shared Function IsNullable(ByVal t As Type) As Boolean

        Try
            Return Not t.IsValueType OrElse _
                    (t.IsGenericType AndAlso _
                    t.GetGenericTypeDefinition() Is GetType(Nullable(Of )))
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function ReadFile(Of T)(ByVal filepath As String) As DataTable
    End Function


#Region "Populate / GetSQL"

    ''' <summary>
    ''' Populates a cls_TMS_SubcontractorInvoiceUpload as fetched from the DB.
    ''' </summary>
    ''' <param name="dtsDataset">Dataset containing table data</param>
    ''' <param name="typConnection">typConnection as Connection</param>
    ''' <param name="iRow">Integer as row number</param>
    ''' <returns>cls_TMS_SubcontractorInvoiceUpload</returns>
    ''' <remarks></remarks>
    Public Shared Function Populate_TMS_SubcontractorInvoiceUpload(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TMS_SubcontractorInvoiceUpload

        Dim typTMS_SubcontractorInvoiceUpload As New cls_TMS_SubcontractorInvoiceUpload
        Dim drTMS_SubcontractorInvoiceUpload As DataRow

        Try

            ' DatasetIsEmpty answers True, False or Error. Only False, meaning rows exist, fills
            ' the entity. True returns a blank new entity, and Error reports the connector's
            ' stored exception and returns the blank entity too.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False

                    ' An iRow past the last row throws before any field is set, so the catch
                    ' reports it and the blank entity is returned.
                    drTMS_SubcontractorInvoiceUpload = dtsDataset.Tables(0).Rows(iRow)

                    With typTMS_SubcontractorInvoiceUpload

                        .ID = CType(drTMS_SubcontractorInvoiceUpload("ID"), Long)

                        .SubcontractorCode = drTMS_SubcontractorInvoiceUpload("SubcontractorCode").ToString
                        .ConsignmentNo = drTMS_SubcontractorInvoiceUpload("ConsignmentNo").ToString
                        .InvoiceNo = drTMS_SubcontractorInvoiceUpload("InvoiceNo").ToString
                        .Charges = CType(drTMS_SubcontractorInvoiceUpload("Charges"), Decimal)
                        ' UploadDateTime is the only column checked for DBNull and keeps the
                        ' entity's default when it is NULL. ToString turns NULL text columns into
                        ' empty strings, while the numeric casts throw on NULL; the catch then
                        ' reports it, and the fields already read stay set.
                        If Not IsDBNull(drTMS_SubcontractorInvoiceUpload("UploadDateTime")) Then .UploadDateTime = CType(drTMS_SubcontractorInvoiceUpload("UploadDateTime"), Date)
                        .ManifestNo = drTMS_SubcontractorInvoiceUpload("ManifestNo").ToString
                        .Processed = CType(drTMS_SubcontractorInvoiceUpload("Processed"), Integer)
                        .Reversed = CType(drTMS_SubcontractorInvoiceUpload("Reversed"), Integer)

                    End With

                    drTMS_SubcontractorInvoiceUpload = Nothing

            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typTMS_SubcontractorInvoiceUpload

    End Function
#End Region

#Region "Update"

    ''' <summary>
    ''' Updates an existing record.
    ''' </summary>
    ''' <param name="typTMS_SubcontractorInvoiceUpload">typTMS_SubcontractorInvoiceUpload as Object</param>
    ''' <param name="typConnection">typConnection as Connection</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateTMS_SubcontractorInvoiceUpload(ByVal typTMS_SubcontractorInvoiceUpload As cls_TMS_SubcontractorInvoiceUpload, ByVal typConnection As IConnectionVars, Optional ByVal IsInTransaction As Boolean = False) As Boolean

        Dim bSuccess As Boolean = False
        Dim Sql As String = ""

        Try

            ' IsInTransaction tells whether the caller already opened a transaction on the
            ' connector. When it is True, this method neither begins, commits nor rolls back; it
            ' returns ExecTransaction's result and leaves the outcome to the caller, as
            ' ProcessSubcontractorInvoice does.
            If Not IsInTransaction Then typConnection.dbcConnector.BeginTransaction()

            Sql = GetSQL_Update_TMS_SubcontractorInvoiceUpload(typTMS_SubcontractorInvoiceUpload, typConnection)

            bSuccess = typConnection.dbcConnector.ExecTransaction(Sql)

            If Not IsInTransaction Then
                If bSuccess = True Then bSuccess = typConnection.dbcConnector.CommitTransaction()
            End If

            ' A failed execute or commit is rolled back and reported only when this method owns
            ' the transaction. The caller gets False either way.
            If bSuccess = False And Not IsInTransaction Then

                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End If

        Catch ex As Exception

            If Not IsInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
            End If

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bSuccess

    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Inserts a new record.
    ''' </summary>
    ''' <param name="typTMS_SubcontractorInvoiceUpload">typTMS_SubcontractorInvoiceUpload as Object</param>
    ''' <param name="typConnection">typConnection as Connection</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function InsertTMS_SubcontractorInvoiceUpload(ByVal typTMS_SubcontractorInvoiceUpload As cls_TMS_SubcontractorInvoiceUpload, ByVal typConnection As IConnectionVars) As Boolean

        Dim bSuccess As Boolean = False
        Dim Sql As String = ""

        Try

            ' This method always runs in its own transaction: begin, execute, commit. If the
            ' execute or commit fails, the work is rolled back, the stored error is reported and
            ' then cleared.
            typConnection.dbcConnector.BeginTransaction()

            Sql = GetSQL_Insert_TMS_SubcontractorInvoiceUpload(typTMS_SubcontractorInvoiceUpload, typConnection)

            bSuccess = typConnection.dbcConnector.ExecTransaction(Sql)

            If bSuccess = True Then bSuccess = typConnection.dbcConnector.CommitTransaction()

            If bSuccess = False Then

                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()

            End If

        Catch ex As Exception

            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Inserts the uploaded invoices through the import procedure.
    ''' </summary>
    ''' <param name="dtSubcontractorInvoices">dtSubcontractorInvoices as DataTable</param>
    ''' <param name="typConnection">typConnection as Connection</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function InsertSubcontractorInvoices(ByVal dtSubcontractorInvoices As DataTable, ByVal typConnection As IConnectionVars) As Boolean

        Dim bSuccess As Boolean = False
        Dim Sql As String = ""

        Dim conn As Microsoft.Data.SqlClient.SqlConnection = Nothing
        Dim command As Microsoft.Data.SqlClient.SqlCommand = Nothing

        Try

            ' The procedure name comes from the overload that takes only the connection and
            ' returns an Object, hence CStr.
            Sql = CStr(InsertSubcontractorInvoices(typConnection))

            ' This path opens its own SqlConnection taken from the connector and does not use the
            ' connector's transaction methods, so the stored procedure alone decides how the rows
            ' are written.
            conn = CType(typConnection.dbcConnector.GetSqlConnection, Microsoft.Data.SqlClient.SqlConnection)
            command = New Microsoft.Data.SqlClient.SqlCommand()
            ' SqlDbType.Structured passes the DataTable as a table-valued parameter. Its columns
            ' are sent by position, so their order is the field order set in ToDataTable.
            command.Parameters.Add("@SCUI", SqlDbType.Structured).Value = dtSubcontractorInvoices

            command.Connection = conn

            command.CommandText = Sql
            command.CommandType = CommandType.StoredProcedure

            conn.Open()
            command.ExecuteNonQuery()
            ' True is returned only when ExecuteNonQuery finishes without throwing. Any exception
            ' is reported and False is returned, and the Finally block disposes the command and
            ' closes the connection.
            bSuccess = True
            conn.Close()

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        Finally

            If command IsNot Nothing Then command.Dispose()
            If conn IsNot Nothing Then conn.Close()

        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Inserts or reverses the given invoices.
    ''' </summary>
    ''' <param name="lstSubcontractorInvoices">lstSubcontractorInvoices as List(Of cls_TMS_SubcontractorInvoiceUpload)</param>
    ''' <param name="typConnection">typConnection as Connection</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function InsertSubcontractorInvoices(ByVal lstSubcontractorInvoices As List(Of cls_TMS_SubcontractorInvoiceUpload), ByVal typConnection As IConnectionVars) As Boolean

        Dim bSuccess As Boolean = False
        Dim Sql As String = ""

        Try

            ' All invoices are written in one transaction. The loop stops at the first failed
            ' statement, and the whole batch is then rolled back and reported. The entities passed
            ' in are changed in place. An empty list leaves bSuccess False, so it also ends in a
            ' rollback and a report.
            typConnection.dbcConnector.BeginTransaction()

            For Each SubcontractorInvoice As cls_TMS_SubcontractorInvoiceUpload In lstSubcontractorInvoices

                ' ID > 0 with Reversed = 1 is the mark ValidateImport writes for a duplicate
                ' chosen for reversal. The stored row is overwritten with the negated charge
                ' instead of a new row being added; for example, Charges 150.00 becomes -150.00
                ' under the same ID.
                If SubcontractorInvoice.ID > 0 And SubcontractorInvoice.Reversed = 1 Then

                    ' reverse duplicate
                    SubcontractorInvoice.Charges = SubcontractorInvoice.Charges * -1
                    SubcontractorInvoice.Reversed = 1
                    Sql = GetSQL_Update_TMS_SubcontractorInvoiceUpload(SubcontractorInvoice, typConnection)

                Else

                    ' all other imports
                    SubcontractorInvoice.Reversed = 0
                    ' Any other entity, including a previously reversed invoice given ID 0, is
                    ' inserted as a new row with Reversed forced to 0.
                    Sql = GetSQL_Insert_TMS_SubcontractorInvoiceUpload(SubcontractorInvoice, typConnection)
                End If

                bSuccess = typConnection.dbcConnector.ExecTransaction(Sql)

                If bSuccess = False Then
                    Exit For
                End If

            Next

            If bSuccess = True Then bSuccess = typConnection.dbcConnector.CommitTransaction()

            If bSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Create the insert SQL statement.
    ''' </summary>
    ''' <param name=" typTMS_SubcontractorInvoiceUpload">Object</param>
    ''' <param name="typConnection">typConnection as Connection</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Insert_TMS_SubcontractorInvoiceUpload(ByVal typTMS_SubcontractorInvoiceUpload As cls_TMS_SubcontractorInvoiceUpload, ByVal typConnection As IConnectionVars) As String

        Dim Sql As String = ""

        Try

            With typTMS_SubcontractorInvoiceUpload

                ' Builds a literal INSERT whose text values go through the connector's Str2SQL and
                ' Date2SQL helpers. ID is not in the column list. On an exception the error is
                ' reported and an empty string is returned.
                Sql = " INSERT INTO [TMS_SubcontractorInvoiceUpload] "
                Sql += " ( "
                Sql += "  [SubcontractorCode] "
                Sql += ", [InvoiceNo] "
                Sql += ", [ConsignmentNo] "
                Sql += ", [Charges] "
                Sql += ", [UploadDateTime] "
                Sql += ", [ManifestNo] "
                Sql += ", [Processed] "
                Sql += ", [Reversed] "
                Sql += " ) "
                Sql += " VALUES "
                Sql += " ( "
                Sql += "  " & typConnection.dbcConnector.Str2SQL(.SubcontractorCode)
                Sql += ", " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)
                Sql += ", " & typConnection.dbcConnector.Str2SQL(.ConsignmentNo)
                ' Charges is written with the invariant number format, so the SQL always gets '.'
                ' as the decimal separator. The flags are concatenated as they are.
                Sql += ", " & .Charges.ToString(Globalization.CultureInfo.InvariantCulture)
                Sql += ", " & typConnection.dbcConnector.Date2SQL(.UploadDateTime)
                Sql += ", " & typConnection.dbcConnector.Str2SQL(.ManifestNo)
                Sql += ", " & .Processed
                Sql += ", " & .Reversed
                Sql += " ) "

            End With

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Sql = ""

        End Try

        Return Sql

    End Function

#End Region

#Region "GetSQL"

    ''' <summary>
    ''' Creates the Update SQL Statement
    ''' </summary>
    ''' <param name="typTMS_SubcontractorInvoiceUpload">Object</param>
    ''' <param name="typConnection">typConnection as Connection</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Update_TMS_SubcontractorInvoiceUpload(ByVal typTMS_SubcontractorInvoiceUpload As cls_TMS_SubcontractorInvoiceUpload, ByVal typConnection As IConnectionVars) As String

        Dim Sql As String = ""

        Try

            With typTMS_SubcontractorInvoiceUpload

                ' Every column is written from the entity, so fields left at their defaults
                ' overwrite the stored values. For that reason ProcessSubcontractorInvoice loads
                ' the full row first and changes only Processed.
                Sql = " UPDATE [TMS_SubcontractorInvoiceUpload] "
                Sql += " SET "
                Sql += "  [SubcontractorCode] = " & typConnection.dbcConnector.Str2SQL(.SubcontractorCode)
                Sql += ", [InvoiceNo] = " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)
                Sql += ", [ConsignmentNo] = " & typConnection.dbcConnector.Str2SQL(.ConsignmentNo)
                Sql += ", [Charges] = " & .Charges.ToString(Globalization.CultureInfo.InvariantCulture)
                Sql += ", [UploadDateTime] = " & typConnection.dbcConnector.Date2SQL(.UploadDateTime)
                Sql += ", [ManifestNo] = " & typConnection.dbcConnector.Str2SQL(.ManifestNo)
                Sql += ", [Processed] = " & .Processed
                Sql += ", [Reversed] = " & .Reversed

                Sql += " WHERE "
                Sql += " [ID] "
                Sql += " = "
                ' The row to change is chosen by ID alone.
                Sql &= .ID

            End With

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Sql = ""

        End Try

        Return Sql

    End Function

    ''' <summary>
    ''' Creates the fetch SQL to get a cls_TMS_SubcontractorInvoiceUpload object.
    ''' </summary>
    ''' <param name="typConnection">typConnection as Connection</param>
    ''' <param name="sCondition">String</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_TMS_SubcontractorInvoiceUpload(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim Sql As String = ""

        Try

            ' sCondition is appended unchanged after FROM, so it must begin with a space and a
            ' complete clause, as " WHERE [ID] = 5". The column list matches what
            ' Populate_TMS_SubcontractorInvoiceUpload reads.
            Sql = " SELECT "
            Sql += "  [ID] "
            Sql += ", [SubcontractorCode] "
            Sql += ", [InvoiceNo] "
            Sql += ", [ConsignmentNo] "
            Sql += ", [Charges] "
            Sql += ", [UploadDateTime] "
            Sql += ", [ManifestNo] "
            Sql += ", [Processed] "
            Sql += ", [Reversed] "
            Sql += " FROM [TMS_SubcontractorInvoiceUpload] "
            Sql += sCondition

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Sql = ""

        End Try

        Return Sql

    End Function

    ''' <summary>
    ''' Create the unprocessed Subcontractor Invoices SQL
    ''' </summary>
    ''' <param name="typConnection">typConnection as Connection</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_SubcontractorInvoiceUploadProcessing(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim Sql As String
        Dim sScript As New Text.StringBuilder

        Try

            ' Produces one row per unprocessed upload line with the values
            ' ProcessSubcontractorInvoice reads. The inner joins leave out lines whose
            ' consignment, creditor code or subcontractor cannot be found, so those lines stay
            ' unprocessed. A creditor linked to several subcontractor rows yields one output row
            ' per subcontractor.
            sScript.AppendLine("Select SCIU.ID,  C.ID As ConsignmentID                                                                                    ")
            sScript.AppendLine(",CR.ID as CreditorID")
            sScript.AppendLine(",S.ID as SubcontractorID")
            sScript.AppendLine(",ISNULL(M.ID,0) AS ManifestID")
            sScript.AppendLine(",SCIU.Charges ")
            sScript.AppendLine(",SCIU.Reversed ")
            sScript.AppendLine("From TMS_SubcontractorInvoiceUpload SCIU                                                                                                   ")

            'The join on TMS_Consignment must match on the consignment number or the reference.
            ' grouping and join added to assure that the maximum consignment id joins only when there is duplicate reference in more than one consignment.
            ' max consignment id will be used
            sScript.AppendLine(" JOIN (select max(ID) AS ID, Consignment_Number ")
            sScript.AppendLine(" FROM (")
            sScript.AppendLine(" select ID, Consignment_Number from TMS_Consignment")
            sScript.AppendLine(" union all")
            sScript.AppendLine(" select ID, Consignment_Reference as Consignment_Number from TMS_Consignment")
            sScript.AppendLine(" ) as a group by Consignment_Number ) AS C on SCIU.ConsignmentNo =  C.Consignment_Number ")

            sScript.AppendLine("Join Creditor CR On  CR.Code = SCIU.SubcontractorCode                                                                                     ")
            sScript.AppendLine("Join TMS_Subcontractor S On S.CreditorID = CR.ID                                                                                           ")
            ' The manifest join is optional. A ManifestNo that matches no manifest of that
            ' subcontractor gives ManifestID 0, which ProcessSubcontractorInvoice reads as "no
            ' manifest filter".
            sScript.AppendLine("left Join TMS_Manifest M On M.SubcontractorID = S.ID And M.ManifestNumber = sciu.ManifestNo                                                       ")
            ' This filter keeps lines that ProcessSubcontractorInvoice has already marked with
            ' Processed = 1 from being spread a second time.
            sScript.AppendLine("Where Processed = 0                                                                                                                        ")

            Sql = sScript.ToString

        Catch ex As Exception

        End Try

        Return Sql

    End Function

#End Region

#Region "Data functions"

    ''' <summary>
    ''' Gets the name of the insert procedure for uploaded invoices
    ''' </summary>
    ''' <param name="typConnection">typConnection as Connection</param>
    ''' <returns>Procedure name</returns>
    ''' <remarks></remarks>
    Public Shared Function InsertSubcontractorInvoices(ByVal typConnection As IConnectionVars) As Object

        Dim Sql As String = ""

        Try

            ' Only the stored procedure name is returned, and its trailing space is kept in
            ' CommandText.
            Sql = "InsertSubcontractorInvoices "

        Catch ex As Exception
        End Try

        Return Sql

    End Function

    ''' <summary>
    ''' Gets a SCC object.
    ''' </summary>
    ''' <param name="lTMS_SubcontractorInvoiceUploadID">lTypeID as Long</param>
    ''' <param name="typConnection">typConnection as Connection</param>
    ''' <returns>cls_TMS_SubcontractorInvoiceUpload</returns>
    ''' <remarks></remarks>
    Public Shared Function GetTMS_SubcontractorInvoiceUpload(ByVal lTMS_SubcontractorInvoiceUploadID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_SubcontractorInvoiceUpload

        Dim typTMS_SubcontractorInvoiceUpload As New cls_TMS_SubcontractorInvoiceUpload

        Try

            ' The ID is formatted into the WHERE clause, and the string overload does the fetch.
            ' With no matching row, the result is a blank entity.
            Dim whereClause As String = String.Format(" WHERE [ID] = {0}", lTMS_SubcontractorInvoiceUploadID)

            typTMS_SubcontractorInvoiceUpload = GetTMS_SubcontractorInvoiceUpload(whereClause, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_SubcontractorInvoiceUpload

    End Function

    ''' <summary>
    ''' Gets a SCC object.
    ''' </summary>
    ''' <param name="sSearchClause">SearchClause as String</param>
    ''' <param name="typConnection">typConnection as Connection</param>
    ''' <returns>cls_TMS_SubcontractorInvoiceUpload</returns>
    ''' <remarks></remarks>
    Public Shared Function GetTMS_SubcontractorInvoiceUpload(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_SubcontractorInvoiceUpload

        Dim typTMS_SubcontractorInvoiceUpload As New cls_TMS_SubcontractorInvoiceUpload

        Try

            Dim Sql As String = ""

            Sql = GetSQL_TMS_SubcontractorInvoiceUpload(typConnection, sSearchClause)
            ' Populate reads row 0 only, so a condition that matches several rows yields the first
            ' one returned.
            typTMS_SubcontractorInvoiceUpload = Populate_TMS_SubcontractorInvoiceUpload(typConnection.dbcConnector.GetDataSet(Sql), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_SubcontractorInvoiceUpload

    End Function

    Public Shared Function GetTMS_SubcontractorInvoiceUploadProcessing(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView
        Dim typTMS_SubcontractorInvoiceUpload As New cls_TMS_SubcontractorInvoiceUpload

        Try
            Dim Sql As String = ""

            Sql = GetSQL_SubcontractorInvoiceUploadProcessing(typConnection)

            ' The DefaultView carries no filter or sort, so it covers every row the processing
            ' query found. On an exception the error is reported and Nothing is returned.
            Return typConnection.dbcConnector.GetDataSet(Sql).Tables(0).DefaultView
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' Checks if there is an object with the same code.
    ''' </summary>
    ''' <param name="sCode">Code as String</param>
    ''' <param name="typConnection">typConnection as connection</param>
    ''' <param name="lExceptID">ExceptID as Long</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function IsExist_TMS_SubcontractorInvoiceUpload(ByVal sCode As String, _
                                                   ByVal typConnection As IConnectionVars, _
                                                   Optional ByVal lExceptID As Long = 0) As Boolean

        Dim bExist As Boolean = False
        Dim Sql As String = ""

        Try

            ' The [ID] <> lExceptID term leaves out the record with that ID, so a record can be
            ' checked against all the others.
            Sql = GetSQL_TMS_SubcontractorInvoiceUpload(typConnection, " WHERE [SubcontractorCode] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(Sql)

            ' The answer follows DatasetIsEmpty directly: an empty result gives True and a found
            ' row gives False. An Error result is reported and gives False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True    'No such code exist.
                    Return True
                Case TrueFalseErrorType.False   'Code exist.
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bExist

    End Function

#End Region

#Region "Save"

    ''' <summary>
    ''' Processes all unprocessed subcontractor invoice lines
    ''' </summary>
    ''' <param name="typConnection">typConnection as Connection</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function ProcessSubcontractorInvoices(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bSuccess As Boolean = False

        Try
            Dim dvSCIU As DataView

            dvSCIU = GetTMS_SubcontractorInvoiceUploadProcessing(typConnection)

            ' When there are no unprocessed lines, nothing runs and the method returns False.
            If dvSCIU.Count > 0 Then

                'Create Manifest Consignment Cost records
                For Each drSCUI As DataRow In dvSCIU.Table.Rows
                    ' Each line is handled in its own transaction, and its result is not checked.
                    ' A failed line is rolled back and stays Processed = 0, and the loop moves on
                    ' to the next line.
                    ProcessSubcontractorInvoice(drSCUI, typConnection)
                Next

                ' After the per-line transactions, a separate transaction recomputes the
                ' subcontractor cost of every manifest collected in the shared list.
                bSuccess = typConnection.dbcConnector.BeginTransaction

                If bSuccess Then bSuccess = UpdateAllManifests(_lstManifestsToUpdate, typConnection)

                If Not bSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                Else
                    ' The list is cleared only after a successful commit, so after a rollback or a
                    ' failed commit its IDs are included again in the next call. IDs added by
                    ' lines whose own transaction rolled back also stay in it, and those manifests
                    ' are recomputed from whatever cost rows exist.
                    If typConnection.dbcConnector.CommitTransaction() Then _lstManifestsToUpdate.Clear()
                End If

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try

        Return bSuccess
    End Function

    Private Shared Function UpdateAllManifests(lstManifestsToUpdate As List(Of Long), typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Dim Sql As String

        Try
            ' An empty list returns True, since there is no manifest to update.
            If lstManifestsToUpdate.Count = 0 Then Return True

            Sql = ""
            ' Sets each listed manifest's SubcontractorCost to the sum of all its
            ' TMS_ManifestConsignmentCost rows and sets OverrideSubcost = 1. Example: manifest 12
            ' with cost rows 100.00 and 50.00 gets 150.00. The inner join skips listed manifests
            ' that have no cost rows and leaves them unchanged.
            Sql = " UPDATE TMS_Manifest "
            Sql += " SET  SubcontractorCost = MCC.Cost, OverrideSubcost=1 "
            Sql += " FROM "
            Sql += " TMS_Manifest M "
            Sql += " JOIN (SELECT ManifestID, SUM(Cost) AS Cost FROM TMS_ManifestConsignmentCost GROUP BY ManifestID) AS MCC ON MCC.ManifestID = M.ID "
            Sql += $" WHERE M.ID IN {clsCommonFunctions.CreateSQLINStatementFromList(lstManifestsToUpdate, typConnection)}"

            ' ProcessSubcontractorInvoices begins the transaction before this call and commits or
            ' rolls it back afterwards.
            bSuccess = typConnection.dbcConnector.ExecSQL(Sql)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess


    End Function

    ''' <summary>
    ''' Process a subcontractor invoice from the upload table.
    ''' </summary>
    ''' <param name="drSCUI">drSCUI as DataRow</param>
    ''' <param name="typConnection">typConnection as Connection</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function ProcessSubcontractorInvoice(ByVal drSCUI As DataRow, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Dim Sql As String

        Try

            ' drSCUI must be a row of the processing query. CLng and CDec throw on a NULL value,
            ' which sends control to the catch.
            Dim SCUIID As Long = CLng(drSCUI("ID"))
            Dim ConsignmentID As Long = CLng(drSCUI("ConsignmentID"))
            Dim ManifestID As Long = CLng(drSCUI("ManifestID"))
            Dim SubcontractorId As Long = CLng(drSCUI("SubcontractorID"))
            Dim dCharge As Decimal = CDec(drSCUI("Charges"))

            'Check all manifests for a consignment
            'If there is no manifest number on the upload box then get all manifests that contain this consignment.
            'If there is a manifest number get all manifests that contain this consignment and the manifest number

            Sql = ""

            ' Lists each manifest of this subcontractor that carries the consignment. Grouping the
            ' manifest lines by manifest and consignment gives one row per manifest, even when the
            ' consignment appears on several lines. MCCID and Cost are 0 when no cost row exists
            ' yet.
            Sql = "SELECT M.ID AS ManifestID, ISNULL(MCC.ID,0) as MCCID, MCC.Override AS Override, ISNULL(MCC.Cost,0) AS Cost FROM TMS_Manifest M "
            Sql += " JOIN (SELECT ManifestID, ConsignmentID FROM TMS_ManifestLine GROUP BY ManifestID, ConsignmentID) AS ML ON M.ID = ML.ManifestID "
            Sql += " JOIN TMS_Consignment C ON ML.ConsignmentID = C.ID "
            Sql += " LEFT JOIN TMS_ManifestConsignmentCost MCC ON MCC.ManifestID = M.ID AND MCC.ConsignmentID = C.ID "
            Sql += " WHERE "
            Sql += $" C.ID = {ConsignmentID}"
            ' ManifestID 0 means the upload named no known manifest, so every manifest of the
            ' subcontractor that carries the consignment takes part.
            If ManifestID > 0 Then
                Sql += $" AND M.ID = {ManifestID}"
            End If
            Sql += $" AND M.SubcontractorID = {SubcontractorId}"

            ' The cost writes and the Processed flag share this transaction, so a line is either
            ' fully spread and marked or left as it was.
            bSuccess = typConnection.dbcConnector.BeginTransaction()

            If bSuccess = True Then

                Dim dt As DataTable

                dt = typConnection.dbcConnector.GetDataTable(Sql)

                If bSuccess Then
                    'Goal of this code is to assign the invoice charge to a mancon cost that has cost and a manifest.  This code splits it equally
                    'Section of code marks records with a zero cost to be ignored
                    dt.Columns.Add("Ignore", GetType(Boolean))
                    ' When at least one row has Cost 0, the rows with Cost above 0 are set Ignore,
                    ' so the charge goes only to the zero-cost rows; when no row is 0, every row
                    ' shares it. Rows with a negative cost are never ignored. Example: a charge of
                    ' 300 over manifests with costs 0, 0 and 80 gives 150 to each zero row and
                    ' nothing to the 80 row.
                    If dt.Select("Cost = 0").Count >= 1 Then
                        For Each drTemp As DataRow In dt.Rows
                            If drTemp("Cost") > 0 Then
                                drTemp("Ignore") = True
                            Else
                                drTemp("Ignore") = False
                            End If
                        Next
                    Else
                        For Each drTemp As DataRow In dt.Rows
                            drTemp("Ignore") = False
                        Next
                    End If

                    ' When the query returns no rows, nothing is written, yet the upload line is
                    ' still marked Processed below.
                    For Each drMancon As DataRow In dt.Rows
                        If drMancon("Ignore") <> True Then
                            'Check if Manifest Cost record exists
                            'Does not exist.  Therefore create a new record.
                            If drMancon("MCCID") = 0 Then
                                ' The share is the charge divided by the number of rows not
                                ' ignored, counted again for each row; 300 over three rows gives
                                ' 100 each. A new cost row is created with that share and Override
                                ' = 1.
                                If bSuccess Then bSuccess = clsTMS_ManifestConsignmentCost.InsertTMS_ManifestConsignmentCost(New cls_TMS_ManifestConsignmentCost With {.ConsignmentID = ConsignmentID, .ManifestID = drMancon("ManifestID"), .Cost = CDec(dCharge / dt.Select("Ignore = false").Length), .Override = 1}, typConnection, True)
                            Else
                                Dim cmccCost As cls_TMS_ManifestConsignmentCost = clsTMS_ManifestConsignmentCost.GetTMS_ManifestConsignmentCost(drMancon("MCCID"), typConnection)
                                ' An existing cost row already marked Override = 1 gets the share
                                ' added, so later invoices for the same consignment accumulate.
                                ' Otherwise the share replaces the stored cost and the row becomes
                                ' Override = 1. Example: stored 80 with Override 1 plus a share of
                                ' 100 gives 180, while stored 80 with Override 0 becomes 100.
                                If cmccCost.Override = 1 Then

                                    cmccCost.Cost += CDec(dCharge / dt.Select("Ignore = false").Length)
                                Else
                                    cmccCost.Cost = CDec(dCharge / dt.Select("Ignore = false").Length)

                                    cmccCost.Override = 1

                                End If

                                If bSuccess Then bSuccess = clsTMS_ManifestConsignmentCost.UpdateTMS_ManifestConsignmentCost(cmccCost, typConnection, True)
                            End If
                            'Update the manifest Subcontractor cost with the upload charge as the input value
                            If _lstManifestsToUpdate.Where(Function(f) f = drMancon("ManifestID")).Count = 0 Then
                                _lstManifestsToUpdate.Add(drMancon("ManifestID"))
                            End If


                        End If
                    Next
                End If


                'Mark the SCUI table as processed for this consignment
                If bSuccess Then
                    'Mark the SCUI table as processed
                    Dim tmsSCIU As cls_TMS_SubcontractorInvoiceUpload = clsTMS_SubcontractorInvoiceUpload.GetTMS_SubcontractorInvoiceUpload(SCUIID, typConnection)
                    ' The upload line is reloaded by ID and written back in full with Processed =
                    ' 1. True is passed so the update stays inside this transaction instead of
                    ' committing on its own.
                    tmsSCIU.Processed = 1
                    bSuccess = clsTMS_SubcontractorInvoiceUpload.UpdateTMS_SubcontractorInvoiceUpload(tmsSCIU, typConnection, True)
                End If
            End If

            ' Any failure rolls back all the cost writes and the Processed flag together and
            ' returns False. Success returns the result of the commit.
            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                Return False
            Else
                bSuccess = typConnection.dbcConnector.CommitTransaction()
                Return bSuccess
            End If


        Catch ex As Exception
            ' An exception is rolled back and reported, and control falls through to Return False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


        Return False

    End Function

#End Region

End Class
