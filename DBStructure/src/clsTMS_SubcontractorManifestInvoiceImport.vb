''' <summary>
''' Checks an imported table of subcontractor manifest invoices against the database, then stores
''' accepted invoices and pushes their cost onto the matching manifests. ValidateImport turns the
''' table into typed rows with ToList and gathers the distinct subcontractor codes and manifest
''' numbers. It then runs three lookups and loads every past upload, and writes a per-row message
''' into the table's Error column while counting failing rows and duplicates.
''' InsertSubcontractorManifestInvoices later runs, in one transaction, an INSERT and a manifest
''' UPDATE per invoice, built by the two GetSQL functions. Every method reports exceptions through
''' the connection's handler rather than throwing.
''' </summary>
Public Class ValidateImportResult
    Public ErrorCount As Integer
    Public RowCount As Integer
    Public UpdateCount As Integer
    Public ReversalCount As Integer
    Public DuplicateCount As Integer
    Public Havecancelled As Boolean
End Class
Public Class clsTMS_SubcontractorManifestInvoiceImport

    Private Shared _lstManifestsToUpdate As New List(Of Long)

    ''' <summary>
    ''' Unwraps Nullable types. Nullable(Of Integer) gives Integer, while a reference type or a
    ''' plain value type such as Integer comes back unchanged. A Nothing argument makes IsNullable
    ''' fail inside its own Try and return False, so Nothing is returned.
    ''' </summary>
    Public Shared Function GetCoreType(ByVal t As Type) As Type
        Try
            If t IsNot Nothing And IsNullable(t) Then
                If Not t.IsValueType Then
                    Return t
                Else
                    Return Nullable.GetUnderlyingType(t)
                End If
            Else
                Return t
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Copies each DataRow into a new T by matching public fields to columns of exactly the same
    ''' name. Fields with no matching column keep their default value. For example, a column "Cost"
    ''' holding "12.5" fills a Decimal field with 12.5.
    ''' </summary>
    Public Shared Function ToList(Of T As New)(ByVal dt As DataTable) As List(Of T)
        Try
            Dim result As New List(Of T)()
            Dim columns As DataColumnCollection = dt.Columns
            Dim myFields = GetType(T).GetFields()

            For Each dr As DataRow In dt.Rows
                Dim obj As T = Activator.CreateInstance(Of T)()

                For Each column As DataColumn In columns

                    For Each prop As Reflection.FieldInfo In myFields.Where(Function(f) f.Name = column.ColumnName)
                        If prop.Name = column.ColumnName Then
                            Try
                                Dim coreType = prop.FieldType
                                ' Convert.ChangeType throws for DBNull or unconvertible text. The
                                ' empty Catch then leaves that one field at its default and
                                ' carries on with the rest of the row.
                                prop.SetValue(obj, Convert.ChangeType(dr(prop.Name), coreType))
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                Next
                result.Add(obj)
            Next

            Return result
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' The table must have SubcontractorCode, ManifestNo, InvoiceNo and a writable Error column,
    ''' and the same table is changed in place. On any exception the handler is called and Nothing
    ''' is returned.
    ''' </summary>
    Public Shared Function ValidateImport(ByVal dtSCIU_Import As DataTable, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal WithReversal As Boolean = False) As ValidateImportResult
        Try
            Dim result As New ValidateImportResult
            Dim lstCCIU_Import As List(Of cls_TMS_SubcontractorManifestImport) = ToList(Of cls_TMS_SubcontractorManifestImport)(dtSCIU_Import)
            ' The distinct codes and manifest numbers let each lookup below run as a single IN
            ' query rather than one query per row.
            Dim lstSubcontractorCodes As List(Of String) = lstCCIU_Import.GroupBy(Function(f) f.SubcontractorCode).Select(Function(s) s.Key).ToList
            Dim lstManifestNos As List(Of String) = lstCCIU_Import.GroupBy(Function(f) f.ManifestNo).Select(Function(s) s.Key).ToList

            Dim lstTMS_Subcontractors As List(Of LANTAVIA.Entities.cls_TMS_Subcontractor) = ValidateSubcontractorCodes(lstSubcontractorCodes, typConnection)
            Dim lstTMS_Manifests As List(Of LANTAVIA.Entities.cls_TMS_Manifest) = ValidateManifestNos(lstManifestNos, typConnection)
            ' The three lookups are independent. A failed one yields Nothing, and calling
            ' .Tables(0) on a Nothing here sends control to this method's Catch.
            Dim dtManifestMatches As DataTable = ValidateSubcontractorManifests(lstSubcontractorCodes, lstManifestNos, typConnection).Tables(0)

            Dim dtSCIU_Uploads As DataTable = GetTMS_SubcontractorInvoiceUploads(typConnection)

            For Each dr As DataRow In dtSCIU_Import.Rows
                ' Cleared first so messages from an earlier run do not pile up. Each check below
                ' appends a message starting with a space, for example " X1 Subcontractor not
                ' found. No match found for Subcontractor / Manifest No ".
                dr("Error") = ""
                Dim isError As Boolean = False
                'Check Subcontractor Exists.
                If lstTMS_Subcontractors Is Nothing OrElse lstTMS_Subcontractors.Count = 0 OrElse lstTMS_Subcontractors.Where(Function(f) f.Creditor.Code = dr("SubcontractorCode").ToString).Count() = 0 Then
                    dr("Error") &= " " & dr("SubcontractorCode") & " Subcontractor not found."
                    isError = True
                End If

                'Check Manifest
                If lstTMS_Manifests IsNot Nothing Then

                    If lstTMS_Manifests Is Nothing OrElse lstTMS_Manifests.Where(Function(f) f.ManifestNumber = dr("ManifestNo").ToString).Count() = 0 Then
                        dr("Error") &= " " & dr("ManifestNo") & " Manifest not found."
                        isError = True
                    End If
                End If

                'Check if the manifest and subcontractor code is invalid
                Dim isMatchFound As Boolean = False
                ' The match table only holds pairs where the manifest really belongs to that
                ' subcontractor. So a known code and a known manifest can still fail here when
                ' they are not linked.
                For Each matchRow As DataRow In dtManifestMatches.Rows
                    If dr("SubcontractorCode") = matchRow("Code") And dr("ManifestNo") = matchRow("ManifestNumber") Then
                        isMatchFound = True
                    End If
                Next
                If Not isMatchFound Then
                    dr("Error") &= " No match found for Subcontractor / Manifest No "
                    isError = True
                End If

                'Check if the invoice is already in the system
                For Each upload As DataRow In dtSCIU_Uploads.Rows
                    ' A row is a duplicate only when invoice, subcontractor and manifest all equal
                    ' a stored upload. DuplicateCount grows once per matching stored row, so one
                    ' import row may add more than one.
                    If dr("InvoiceNo") = upload("InvoiceNo") And dr("SubcontractorCode") = upload("SubcontractorCode") And dr("ManifestNo") = upload("ManifestNo") Then
                        dr("Error") &= " Invoice Exists."
                        result.DuplicateCount += 1
                        isError = True
                    End If
                Next


                ' ErrorCount counts rows, not messages, so a row failing all four checks adds just
                ' 1.
                If isError Then result.ErrorCount += 1
            Next
            Return result

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Loads the whole upload table with no filter, and ValidateImport scans it once for each
    ''' import row.
    ''' </summary>
    Private Shared Function GetTMS_SubcontractorInvoiceUploads(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataTable
        Try
            Dim strSQL As String = ""
            strSQL = " SELECT * FROM TMS_SubcontractorManifestImport"
            GetTMS_SubcontractorInvoiceUploads = typConnection.dbcConnector.GetDataSet(strSQL).Tables(0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the manifests whose numbers appear in the list, or Nothing if building or running
    ''' the query fails.
    ''' </summary>
    Private Shared Function ValidateManifestNos(ByVal ManifestNos As List(Of String), ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_TMS_Manifest)
        Try
            Dim strSQL As String = ""
            strSQL = clsTMS_Manifest.GetSQL_TMS_Manifest("WHERE ManifestNumber IN " + clsCommonFunctions.CreateSQLINStatementFromList(ManifestNos, typConnection), typConnection)
            ValidateManifestNos = clsTMS_Manifest.Populate_TMS_Manifests(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Shared Function ValidateSubcontractorCodes(ByVal SubcontractorCodes As List(Of String), ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_TMS_Subcontractor)
        Try
            Dim strSQL As String = ""
            ' Joins TMS_Subcontractor to Creditor through CreditorID so subcontractors can be
            ' filtered by creditor code.
            strSQL = clsSubcontractor.GetSQL_TMS_Subcontractor(" JOIN (SELECT ID AS C_ID, CODE FROM Creditor) AS C ON C.C_ID = TMS_Subcontractor.CreditorID WHERE C.CODE IN " + clsCommonFunctions.CreateSQLINStatementFromList(SubcontractorCodes, typConnection), typConnection)
            ValidateSubcontractorCodes = clsSubcontractor.Populate_TMS_Subcontractors(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns distinct ManifestNumber and creditor Code pairs reached through TMS_Manifest,
    ''' TMS_Subcontractor and Creditor. Both IN filters are applied independently, and the exact
    ''' pairing is checked row by row in ValidateImport.
    ''' </summary>
    Private Shared Function ValidateSubcontractorManifests(ByVal SubcontractorCodes As List(Of String), ByVal ManifestNos As List(Of String), ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataSet
        Try
            Dim strSQL As String = ""
            Dim subcontractorList As String = clsCommonFunctions.CreateSQLINStatementFromList(SubcontractorCodes, typConnection)
            Dim manifestList As String = clsCommonFunctions.CreateSQLINStatementFromList(ManifestNos, typConnection)
            strSQL = " SELECT DISTINCT M.ManifestNumber, CR.Code FROM TMS_Manifest M "
            strSQL += " JOIN TMS_Subcontractor S ON M.SubcontractorID = S.ID "
            strSQL += " JOIN Creditor CR on CR.ID = S.CreditorID "
            strSQL += " WHERE CR.Code IN " + subcontractorList
            strSQL += " AND  M.ManifestNumber IN " + manifestList

            ValidateSubcontractorManifests = typConnection.dbcConnector.GetDataSet(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' True for any reference type or any Nullable(Of ) construction, and False for other value
    ''' types.
    ''' </summary>
    Private Shared Function IsNullable(ByVal t As Type) As Boolean
        Try
            Return (Not t.IsValueType) OrElse
                (t.IsGenericType AndAlso
                 t.GetGenericTypeDefinition() Is GetType(Nullable(Of )))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' All inserts and updates share one transaction, so either every invoice and manifest cost is
    ''' written or none is. The return value stays False until a statement succeeds, so an empty
    ''' list ends in a rollback and an error report.
    ''' </summary>
    Public Shared Function InsertSubcontractorManifestInvoices(ByVal lstSubcontractorInvoices As List(Of cls_TMS_SubcontractorManifestImport), ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        InsertSubcontractorManifestInvoices = False

        Try
            Dim strSQL As String
            Dim strSQL_UPDATE_TMS_Manifest As String
            typConnection.dbcConnector.BeginTransaction()
            For Each ciu As cls_TMS_SubcontractorManifestImport In lstSubcontractorInvoices
                strSQL = GetSQL_Insert_TMS_SubcontractorManifestImport(ciu, typConnection)
                InsertSubcontractorManifestInvoices = typConnection.dbcConnector.ExecTransaction(strSQL)
                ' The first failing statement stops the loop. The rollback below then undoes every
                ' statement already run for earlier invoices.
                If Not InsertSubcontractorManifestInvoices Then Exit For

                strSQL_UPDATE_TMS_Manifest = GetSQL_UPDATE_TMS_ManifestWithSubcontractorImportCost(ciu, typConnection)
                InsertSubcontractorManifestInvoices = typConnection.dbcConnector.ExecTransaction(strSQL_UPDATE_TMS_Manifest)
                If Not InsertSubcontractorManifestInvoices Then Exit For
            Next
            ' The commit's own result becomes the return value, so a failed commit is also rolled
            ' back and reported.
            If InsertSubcontractorManifestInvoices Then InsertSubcontractorManifestInvoices = typConnection.dbcConnector.CommitTransaction()
            If Not InsertSubcontractorManifestInvoices Then
                typConnection.dbcConnector.RollbackTransaction()
                ' The failure here comes from the connector's return value, not an exception, so
                ' its stored exception is fetched for the report.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds one INSERT for TMS_SubcontractorManifestImport. This is the table
    ''' GetTMS_SubcontractorInvoiceUploads reads, so a stored invoice is caught as a duplicate on
    ''' later imports.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_SubcontractorManifestImport(ByVal typTMS_SubcontractorInvoiceUpload As cls_TMS_SubcontractorManifestImport, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Insert_TMS_SubcontractorManifestImport = ""

        Try
            With typTMS_SubcontractorInvoiceUpload
                GetSQL_Insert_TMS_SubcontractorManifestImport = " INSERT INTO [TMS_SubcontractorManifestImport] "
                GetSQL_Insert_TMS_SubcontractorManifestImport += " ( "
                GetSQL_Insert_TMS_SubcontractorManifestImport += "  [SubcontractorCode] "
                GetSQL_Insert_TMS_SubcontractorManifestImport += ", [ManifestNo] "
                GetSQL_Insert_TMS_SubcontractorManifestImport += ", [InvoiceNo] "
                GetSQL_Insert_TMS_SubcontractorManifestImport += ", [Cost] "
                GetSQL_Insert_TMS_SubcontractorManifestImport += ", [UploadDateTime] "

                GetSQL_Insert_TMS_SubcontractorManifestImport += " ) "
                GetSQL_Insert_TMS_SubcontractorManifestImport += " VALUES "
                GetSQL_Insert_TMS_SubcontractorManifestImport += " ( "
                GetSQL_Insert_TMS_SubcontractorManifestImport += "  " & typConnection.dbcConnector.Str2SQL(.SubcontractorCode)
                GetSQL_Insert_TMS_SubcontractorManifestImport += ", " & typConnection.dbcConnector.Str2SQL(.ManifestNo)
                GetSQL_Insert_TMS_SubcontractorManifestImport += ", " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)
                ' Cost is appended with its default string conversion and no quotes, while the
                ' text and date values go through Str2SQL and Date2SQL.
                GetSQL_Insert_TMS_SubcontractorManifestImport += ", " & .Cost
                GetSQL_Insert_TMS_SubcontractorManifestImport += ", " & typConnection.dbcConnector.Date2SQL(.UploadDateTime)
                GetSQL_Insert_TMS_SubcontractorManifestImport += " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' On failure the caller receives an empty string rather than a partial statement.
            GetSQL_Insert_TMS_SubcontractorManifestImport = ""
        End Try
    End Function

    ''' <summary>
    ''' Builds the UPDATE that copies an invoice's cost onto its manifest. It sets OverrideSubCost
    ''' to 1 and stamps LastUpdated with the upload time.
    ''' </summary>
    Public Shared Function GetSQL_UPDATE_TMS_ManifestWithSubcontractorImportCost(ByVal typTMS_SubcontractorManifestInvoiceUpload As cls_TMS_SubcontractorManifestImport, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_UPDATE_TMS_ManifestWithSubcontractorImportCost = ""

        Try
            With typTMS_SubcontractorManifestInvoiceUpload
                GetSQL_UPDATE_TMS_ManifestWithSubcontractorImportCost = " UPDATE TMS_Manifest "
                GetSQL_UPDATE_TMS_ManifestWithSubcontractorImportCost += " SET  SubcontractorCost = " & .Cost
                GetSQL_UPDATE_TMS_ManifestWithSubcontractorImportCost += " , OverrideSubCost = 1 "
                GetSQL_UPDATE_TMS_ManifestWithSubcontractorImportCost += " , LastUpdated = " & typConnection.dbcConnector.Date2SQL(.UploadDateTime)
                ' The manifest is found by number through a subquery, so the UPDATE needs that
                ' number to select at most one TMS_Manifest row.
                GetSQL_UPDATE_TMS_ManifestWithSubcontractorImportCost += " WHERE TMS_Manifest.ID = (SELECT ID FROM TMS_Manifest WHERE ManifestNumber = " & typConnection.dbcConnector.Str2SQL(.ManifestNo) & ")"
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' As with the INSERT builder, a failure returns an empty string after the handler has
            ' been called.
            GetSQL_UPDATE_TMS_ManifestWithSubcontractorImportCost = ""
        End Try
    End Function

End Class
