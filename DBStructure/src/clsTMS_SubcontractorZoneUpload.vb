' Validates a spreadsheet-style import of subcontractor zone rows against the database and writes
' the database lookups straight back into the import table. It also provides reflection helpers
' that map DataTable columns to public fields and back, and a transactional insert of zone lines.
' ValidateImport first turns the whole table into entity lists and runs one batched lookup each
' for subcontractor codes, zone codes and postcodes. It then checks each row against those lists,
' calling IsPostcodeExistOnSubcontractorZoneLine for each row that passes the postcode checks.
' Callers are expected to read the row "Error" texts and the returned ErrorCount before saving
' with InsertSubcontractorZoneLines.
Imports System.Collections.Generic
Imports System.Reflection
Imports CentralHandlerLibrary
Imports DBStructure.clsCommonFunctions
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsTMS_SubcontractorZoneUpload

    ''' <summary>
    ''' A shared list of manifest IDs, held once per process rather than once per instance, so every
    ''' caller of this class sees the same list.
    ''' </summary>
    Private Shared _lstManifestsToUpdate As New List(Of Long)

    ''' <summary>
    ''' Returns the type a DataTable column can hold. Nullable(Of X) becomes X, and any other type,
    ''' reference or value, comes back unchanged. If an exception is caught, the function returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetCoreType(ByVal t As Type) As Type
        Try
            ' Figure out the type we should display, unwrapping the nullable
            If t IsNot Nothing And clsTMS_SubcontractorZoneUpload.IsNullable(t) Then
                ' IsNullable is also true for every reference type, so this test sends reference
                ' types back as they are and unwraps only Nullable(Of X).
                If Not t.IsValueType Then Return t Else Return Nullable.GetUnderlyingType(t)
            Else
                Return t
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Builds one new T per row and copies each cell into the public field whose name equals the
    ''' column name. Columns with no matching field are ignored, and a cell that fails to convert
    ''' leaves its field at the default value. If an exception is caught outside the per-field
    ''' conversion, the function returns Nothing.
    ''' </summary>
    Public Shared Function ToList(Of T As New)(ByVal dt As DataTable) As List(Of T)
        Try
            Dim columnNames = dt.Columns()
            Dim properties = GetType(T).GetFields()
            Dim lstOfEntities As New List(Of T)
            For Each dr As DataRow In dt.Rows
                Dim entity As T = Activator.CreateInstance(Of T)
                For Each c As DataColumn In columnNames
                    ' Only public fields are matched, because GetFields is called without binding
                    ' flags, so properties on T are never filled.
                    For Each p In properties.Where(Function(f) f.Name = c.ColumnName)
                        If p.Name = c.ColumnName Then
                            Try
                                Dim eachType As Type = p.FieldType
                                ' Convert.ChangeType converts the cell to the field's declared
                                ' type. Any conversion exception is swallowed here, so one bad
                                ' cell does not drop the rest of the row.
                                p.SetValue(entity, Convert.ChangeType(dr(p.Name), eachType))
                            Catch ex As Exception

                            End Try
                        End If
                    Next
                Next
                lstOfEntities.Add(entity)
            Next
            Return lstOfEntities
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Does the reverse of ToList. It makes one column per public field, named after the field and
    ''' typed by GetCoreType, then one row per item. Values are written in the same field order as
    ''' the columns, so the positional Rows.Add lines up.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Try
            Dim dataTable As New DataTable(GetType(T).Name)
            Dim fieldsinfo() As FieldInfo = GetType(T).GetFields
            For Each field In fieldsinfo
                ' DataTable columns cannot be typed as Nullable(Of X), so the underlying X is used
                ' instead.
                Dim fieldType As Type = GetCoreType(field.FieldType)
                dataTable.Columns.Add(field.Name, fieldType)
            Next

            For Each item As T In items
                Dim values(fieldsinfo.Length - 1) As Object
                For i As Integer = 0 To fieldsinfo.Length - 1
                    values(i) = fieldsinfo(i).GetValue(item)
                Next
                dataTable.Rows.Add(values)
            Next
            Return dataTable

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Mutates dtSCIU_Import in place. For each row it resets and then appends to "Error", and
    ''' fills "_SubcontractorID", "SubcontractorZoneID" and "PostcodeID" when they can be resolved.
    ''' All code, suburb and postcode comparisons ignore case. The result counts rows with at least
    ''' one error, not individual messages. On an exception the handler is called and Nothing is
    ''' returned.
    ''' </summary>
    Public Shared Function ValidateImport(ByVal dtSCIU_Import As DataTable, typConnection As IConnectionVars) As ValidateZoneImportResult
        Dim ValidateZoneImportResult As New ValidateZoneImportResult
        Try
            Dim ls_Subcontractor As List(Of cls_TMS_Subcontractor)
            Dim ls_Zone As List(Of cls_TMS_SubcontractorZone)
            Dim ls_Postcode As List(Of cls_Postcode)

            Dim lstSCIU_DataImported As List(Of cls_TMS_SubcontractorZone) = clsTMS_SubcontractorZoneUpload.ToList(Of cls_TMS_SubcontractorZone)(dtSCIU_Import)
            ' Distinct subcontractor codes from the import, so the database is queried once per
            ' batch rather than once per row.
            Dim Subcontractor As List(Of String) = lstSCIU_DataImported.GroupBy(Of String)(Function(f) f.SubcontractorCode).Select(Function(s) s.Key).ToList
            ls_Subcontractor = ValidateSubcontractorCodes(Subcontractor, typConnection)

            Dim lstZone As List(Of String) = lstSCIU_DataImported.GroupBy(Of String)(Function(f) f.Code).Select(Function(s) s.Key).ToList
            ls_Zone = ValidateZoneCodes(lstZone, typConnection)

            ' The same table is read a second time as postcode entities, so that the "Postcode"
            ' column can be collected with a separate distinct list.
            Dim lstPostcodeStr As List(Of cls_Postcode) = clsTMS_SubcontractorZoneUpload.ToList(Of cls_Postcode)(dtSCIU_Import)
            Dim lstPostcodes As List(Of String) = lstPostcodeStr.GroupBy(Of String)(Function(f) f.Postcode).Select(Function(s) s.Key).ToList
            ls_Postcode = ValidatePostcodes(lstPostcodes, typConnection)

            For Each dr As DataRow In dtSCIU_Import.Rows
                ' Cleared first so that repeat validation of the same table does not pile up old
                ' messages. Every message added later starts with a space.
                dr("Error") = ""
                Dim typSubContractor As New cls_TMS_Subcontractor
                Dim bErrorFlag As Boolean = False
                Dim typSubcontractorZone As New cls_TMS_SubcontractorZone
                Dim typExistingPostcode As New cls_Postcode
                If ls_Subcontractor Is Nothing OrElse ls_Subcontractor.Count = 0 OrElse ls_Subcontractor.Where(Function(f) f.Creditor.Code.ToLower() = dr("SubcontractorCode").ToString().ToLower).Count = 0 Then
                    dr("Error") &= " Subcontractor '" & dr("SubcontractorCode") & "' not found."
                    bErrorFlag = True
                Else
                    'get subcontractor
                    typSubContractor = ls_Subcontractor.Where(Function(f) f.Creditor.Code.ToLower() = dr("SubcontractorCode").ToString().ToLower).FirstOrDefault
                    dr("_SubcontractorID") = typSubContractor.ID
                End If

                If Not bErrorFlag Then
                    ' The zone lookup matched codes across all subcontractors, so it is narrowed
                    ' here to this row's subcontractor. For example, zone "Z1" that belongs to
                    ' another subcontractor counts as not found.
                    Dim lstSubcontractorZones = ls_Zone.Where(Function(f) f.SubcontractorID = typSubContractor.ID).ToList
                    If lstSubcontractorZones Is Nothing OrElse lstSubcontractorZones.Count = 0 OrElse lstSubcontractorZones.Where(Function(f) f.Code.ToLower() = dr("Code").ToString().ToLower).Count = 0 Then
                        'zone not found so add
                        bErrorFlag = False
                        ' A zone that is not found is not an error: ID -1 marks it as a new zone
                        ' to be created. In that case "SubcontractorZoneID" is left as it came in.
                        typSubcontractorZone = New cls_TMS_SubcontractorZone With {.ID = -1}
                    Else
                        typSubcontractorZone = ls_Zone.Where(Function(f) f.Code.ToLower() = dr("Code").ToString().ToLower And f.SubcontractorID = typSubContractor.ID).FirstOrDefault
                        If typSubcontractorZone.SubcontractorID = typSubContractor.ID Then
                            dr("SubcontractorZoneID") = typSubcontractorZone.ID
                        End If
                    End If
                End If

                If Not bErrorFlag Then
                    If ls_Postcode Is Nothing OrElse ls_Postcode.Count = 0 OrElse ls_Postcode.Where(Function(f) f.Postcode.ToLower() = dr("Postcode").ToString().ToLower).Count = 0 Then
                        dr("Error") &= " Postcode '" & dr("Postcode") & "' not found."
                        bErrorFlag = True
                    Else
                        ' The postcode exists, but the row is accepted only if the same postcode
                        ' also has a record with this exact suburb.
                        typExistingPostcode = ls_Postcode.Where(Function(f) f.Postcode.ToLower() = dr("Postcode").ToString().ToLower And f.Suburb.ToLower() = dr("Suburb").ToString().ToLower).FirstOrDefault
                        If typExistingPostcode Is Nothing Then
                            dr("Error") &= " Suburb / Postcode combination of '" & dr("Suburb") & " " & dr("Postcode") & "' not found."
                            bErrorFlag = True
                        End If
                        If Not bErrorFlag Then
                            ' Finds existing zone lines for this postcode in any zone of this
                            ' subcontractor. This is one query per row that reaches this point.
                            Dim lstLines As List(Of cls_TMS_SubcontractorZoneLine) = IsPostcodeExistOnSubcontractorZoneLine(New List(Of Long) From {typExistingPostcode.ID}, typSubContractor, typConnection)
                            ' Duplicates are reported only when the row's zone already exists (ID
                            ' > 0). A row for a new zone (ID -1) passes even when the postcode is
                            ' already used elsewhere.
                            If lstLines.Count > 0 And typSubcontractorZone.ID > 0 Then
                                Dim lstPopulatedZoneLines As New List(Of cls_TMS_SubcontractorZoneLine)
                                ' Chooses the message to show. For example, if the row's zone has
                                ' ID 5 and the postcode already has a line in zone 5, the message
                                ' names that zone. If the line is in zone 7 instead, the message
                                ' says "another zone".
                                Dim lstLinesToCheck = lstLines.Where(Function(f) f.SubcontractorZoneID = typSubcontractorZone.ID).ToList
                                If lstLinesToCheck.Count > 0 Then
                                    dr("Error") &= " Suburb / Postcode combination of '" & dr("Suburb") & " " & dr("Postcode") & "' is already used in zone '" & typSubcontractorZone.Code & "', description '" & typSubcontractorZone.Description & "'. Please remove this from the list before saving."
                                Else
                                    dr("Error") &= " Suburb / Postcode combination of '" & dr("Suburb") & " " & dr("Postcode") & "' is already used in another zone. Please remove this from the list before saving."
                                End If
                                bErrorFlag = True
                            End If
                        End If
                        If Not bErrorFlag Then
                            ' Set only for rows that passed every check, so a filled "PostcodeID"
                            ' marks a postcode that can be saved.
                            dr("PostcodeID") = typExistingPostcode.ID
                        End If

                    End If
                End If

                If bErrorFlag Then
                    ValidateZoneImportResult.ErrorCount += 1
                End If
            Next
            Return ValidateZoneImportResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The TMS_Subcontractor query is joined to Creditor so it can filter on the creditor code.
    ''' Matches in ValidateImport compare Creditor.Code, so the populated subcontractors must carry
    ''' their Creditor. On an exception the function returns Nothing, which ValidateImport treats as
    ''' "not found" for every row.
    ''' </summary>
    Private Shared Function ValidateSubcontractorCodes(SubcontractorCodes As List(Of String), typConnection As IConnectionVars) As List(Of cls_TMS_Subcontractor)
        Try
            Dim SQLstr As String = ""
            SQLstr = clsSubcontractor.GetSQL_TMS_Subcontractor(" JOIN (SELECT ID AS C_ID, CODE FROM Creditor) AS C ON C.C_ID = TMS_Subcontractor.CreditorID WHERE C.CODE IN " & CreateSQLINStatementFromList(SubcontractorCodes, typConnection), typConnection)

            Return clsSubcontractor.Populate_TMS_Subcontractors(typConnection.dbcConnector.GetDataSet(SQLstr), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Fetches every zone whose code appears in the import, whichever subcontractor owns it.
    ''' ValidateImport does the filtering by subcontractor.
    ''' </summary>
    Private Shared Function ValidateZoneCodes(ZoneCodes As List(Of String), typConnection As IConnectionVars) As List(Of cls_TMS_SubcontractorZone)
        Try
            Dim strSQL As String = ""
            strSQL = clsTMS_SubcontractorZone.GetSQL_TMS_SubcontractorZone(" WHERE TMS_SubcontractorZone.Code IN " & CreateSQLINStatementFromList(ZoneCodes, typConnection), typConnection)
            Return clsTMS_SubcontractorZoneUpload.ToList(Of cls_TMS_SubcontractorZone)(typConnection.dbcConnector.GetDataSet(strSQL).Tables(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' Fetches all postcode records for the imported postcodes. One postcode can come back as
    ''' several suburb rows, which the suburb check in ValidateImport relies on.
    ''' </summary>
    Private Shared Function ValidatePostcodes(Postcodes As List(Of String), typConnection As IConnectionVars) As List(Of cls_Postcode)
        Try
            Dim strSQL As String = ""
            strSQL = clsPostcode.GetSQL_Postcode(typConnection, " WHERE Postcode IN " & CreateSQLINStatementFromList(Postcodes, typConnection))
            Return clsTMS_SubcontractorZoneUpload.ToList(Of cls_Postcode)(typConnection.dbcConnector.GetDataSet(strSQL).Tables(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the zone lines whose postcode ID is in the list and whose zone belongs to this
    ''' subcontractor. The join to TMS_SubcontractorZone supplies the SubContractorID to filter on.
    ''' </summary>
    Private Shared Function IsPostcodeExistOnSubcontractorZoneLine(PostcodeIDs As List(Of Long), typSubContractor As cls_TMS_Subcontractor, typConnection As IConnectionVars) As List(Of cls_TMS_SubcontractorZoneLine)
        Try
            Dim sql As String = ""
            Dim sbSQLFilter As New System.Text.StringBuilder("")
            sbSQLFilter.AppendLine("join TMS_SubcontractorZone SZ on SubcontractorZoneID =  SZ.ID")
            sbSQLFilter.AppendLine("WHERE PostCodeID IN " & CreateSQLINStatementFromList(PostcodeIDs, typConnection))
            sbSQLFilter.AppendLine(" AND SZ.SubContractorID = " & typSubContractor.ID)
            sql = clsTMS_SubcontractorZoneLine.GetSQL_TMS_SubcontractorZoneLine(sbSQLFilter.ToString, typConnection)
            Return clsTMS_SubcontractorZoneUpload.ToList(Of cls_TMS_SubcontractorZoneLine)(typConnection.dbcConnector.GetDataSet(sql).Tables(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Inserts all lines in one transaction, so either every line is saved or none is. The first
    ''' insert that fails rolls back, reports the connector's stored error, clears it and returns
    ''' False. An empty list still begins and commits a transaction and returns the result of the
    ''' commit.
    ''' </summary>
    Public Shared Function InsertSubcontractorZoneLines(lstSubcontractorZoneLines As List(Of cls_TMS_SubcontractorZoneLine), typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim SQL As String = ""
            For Each typSCZoneLine As cls_TMS_SubcontractorZoneLine In lstSubcontractorZoneLines
                SQL = clsTMS_SubcontractorZoneLine.GetSQL_Insert_TMS_SubcontractorZoneLine(typSCZoneLine, typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(SQL)
                If Not bSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Cleared after reporting so the next operation on this connector does not
                    ' report a stale error.
                    typConnection.dbcConnector.ClearErrorException()
                    Return False
                End If
            Next
            ' A failed commit is rolled back and reported as well, and the False result from the
            ' commit is returned.
            bSuccess = typConnection.dbcConnector.CommitTransaction()
            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            Return bSuccess
        Catch ex As Exception
            ' Unexpected exceptions roll back and are reported, then control falls through to
            ' return the current bSuccess.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Exit Try
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Treats every reference type as nullable, and a value type as nullable only when it is
    ''' Nullable(Of X). Any exception counts as not nullable.
    ''' </summary>
    Private Shared Function IsNullable(ByVal t As Type) As Boolean
        Try
            Return (Not t.IsValueType OrElse (t.IsGenericType AndAlso t.GetGenericTypeDefinition() Is GetType(Nullable(Of ))))
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
