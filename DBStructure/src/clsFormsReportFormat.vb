''' <summary>
''' Maps rows of the FormsReportFormat table to cls_FormsReportFormat objects and back, using the
''' connector and error handler held in the connection object passed to the constructor. Reads go
''' from GetFormsReportFormat to GetSQL_FormsReportFormat, then the connector's GetDataSet, then
''' Populate_FormsReportFormat on the first row. Writes build INSERT or UPDATE text from an object's
''' properties and run it with ExecSQL, or, in SaveReportLinks, inside one transaction. Every method
''' catches its own exceptions, passes them to chlHandler.Err_Handler with the method's name, and
''' returns what it has built so far rather than throwing.
''' </summary>
Public Class clsFormsReportFormat
    ''' <summary>
    ''' Connection context used by every method: dbcConnector runs SQL and transactions, and
    ''' chlHandler reports errors and supplies the current UserID.
    ''' </summary>
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
    Sub New(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Me._typConnection = typConnection
        Catch ex As Exception
            ' Uses the parameter rather than the field, since the field is only set by the line
            ' above.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reads row lRow of the first table only after the connector reports the dataset as not empty.
    ''' An empty dataset yields a new blank object, and an error from the emptiness check is
    ''' reported with the connector's own exception. lRow is narrowed with CInt, so a value outside
    ''' Int32 range or past the last row throws, is caught, and the blank object is returned.
    ''' </summary>
    Public Function Populate_FormsReportFormat(dtsDataset As DataSet, Optional lRow As Long = 0) As cls_FormsReportFormat
        Dim typFormsReportFormat As New cls_FormsReportFormat
        Try
            Dim cEmptyCheckResult As LANTAVIA.Enums.TrueFalseErrorType = _typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If cEmptyCheckResult <> LANTAVIA.Enums.TrueFalseErrorType.Error Then
                If cEmptyCheckResult = LANTAVIA.Enums.TrueFalseErrorType.False Then
                    typFormsReportFormat = Populate_FormsReportFormat(dtsDataset.Tables(0).Rows(CInt(lRow)))
                End If
            Else
                'The connection has errored while checking if the dataset is empty--> handle the error.
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typFormsReportFormat
    End Function
    ''' <summary>
    ''' Copies columns by name, so a missing column throws and the object comes back filled only up
    ''' to that column. Only the two date columns are checked for DBNull; when they are null they
    ''' keep whatever value the new object starts with.
    ''' </summary>
    Public Function Populate_FormsReportFormat(drRow As DataRow) As cls_FormsReportFormat
        Dim typFormsReportFormat As New cls_FormsReportFormat
        Try
            With drRow
                typFormsReportFormat.ID = .Item("ID")
                typFormsReportFormat.SystemModuleID = .Item("SystemModuleID")
                typFormsReportFormat.ReportItemID = .Item("ReportItemID")
                typFormsReportFormat.UseReportFormatID = .Item("UseReportFormatID")
                typFormsReportFormat.MELNEREXFormID = .Item("MELNEREXFormID")
                typFormsReportFormat.DefaultOutputTypeID = .Item("DefaultOutputTypeID")
                typFormsReportFormat.FormOverrideID = .Item("FormOverrideID")
                typFormsReportFormat.CreatedByID = .Item("CreatedByID")
                typFormsReportFormat.UpdatedByID = .Item("UpdatedByID")
                If Not IsDBNull(.Item("DateCreated")) Then typFormsReportFormat.DateCreated = .Item("DateCreated")
                If Not IsDBNull(.Item("DateUpdated")) Then typFormsReportFormat.DateUpdated = .Item("DateUpdated")
                typFormsReportFormat.Active = .Item("Active")
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typFormsReportFormat
    End Function
    ''' <summary>
    ''' Runs one UPDATE built by GetSQL_Update_FormsReportFormat and returns the connector's success
    ''' flag. A False flag is reported as Critical with the connector's stored exception, and an
    ''' exception before execution also leaves the result False.
    ''' </summary>
    Public Function UpdateFormsReportFormat(typFormsReportFormat As cls_FormsReportFormat) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FormsReportFormat(typFormsReportFormat)
            blnReturn = _typConnection.dbcConnector.ExecSQL(sSQL)

            If Not (blnReturn) Then
                'Handle the error somehow
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return blnReturn
    End Function
    ''' <summary>
    ''' Same flow as UpdateFormsReportFormat but with the INSERT text; ID is never sent, so whatever
    ''' ID the object holds is ignored.
    ''' </summary>
    Public Function InsertFormsReportFormat(typFormsReportFormat As cls_FormsReportFormat) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FormsReportFormat(typFormsReportFormat)
            blnReturn = _typConnection.dbcConnector.ExecSQL(sSQL)

            If Not (blnReturn) Then
                'Handle the error somehow
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return blnReturn
    End Function
    ''' <summary>
    ''' Values are concatenated in the same order as the column list, so the two lists must stay
    ''' aligned when a column is added. ID is not listed, CreatedByID comes from the handler's
    ''' current UserID instead of the object, and both dates use the server's GETDATE(). As a result
    ''' the object's own creator and date values are not written.
    ''' </summary>
    Public Function GetSQL_Insert_FormsReportFormat(typFormsReportFormat As cls_FormsReportFormat) As String
        Dim strReturnSQL As String = ""
        Try
            With typFormsReportFormat
                strReturnSQL = " INSERT INTO [FormsReportFormat] "
                strReturnSQL &= " ( "
                strReturnSQL &= "  [SystemModuleID] "
                strReturnSQL &= ", [ReportItemID] "
                strReturnSQL &= ", [UseReportFormatID] "
                strReturnSQL &= ", [MELNEREXFormID] "
                strReturnSQL &= ", [DefaultOutputTypeID] "
                strReturnSQL &= ", [FormOverrideID] "
                strReturnSQL &= ", [CreatedByID] "
                strReturnSQL &= ", [UpdatedByID] "
                strReturnSQL &= ", [DateCreated] "
                strReturnSQL &= ", [DateUpdated] "
                strReturnSQL &= ", [Active] "
                strReturnSQL &= " ) "
                strReturnSQL &= " VALUES "
                strReturnSQL &= " ( "
                strReturnSQL &= "  " & .SystemModuleID
                strReturnSQL &= ", " & .ReportItemID
                strReturnSQL &= ", " & .UseReportFormatID
                strReturnSQL &= ", " & .MELNEREXFormID
                strReturnSQL &= ", " & .DefaultOutputTypeID
                strReturnSQL &= ", " & .FormOverrideID
                strReturnSQL &= ", " & _typConnection.chlHandler.UserID
                strReturnSQL &= ", " & .UpdatedByID
                strReturnSQL &= ", GETDATE() "
                strReturnSQL &= ", GETDATE() "
                strReturnSQL &= ", " & CInt(.Active)
                strReturnSQL &= " ) "
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return strReturnSQL
    End Function
    ''' <summary>
    ''' Overwrites every editable column of the row whose ID equals .ID, while CreatedByID and
    ''' DateCreated are left untouched. UpdatedByID becomes the handler's current UserID rather than
    ''' the object's value, and DateUpdated uses the server clock. For ID 42 the text ends with '
    ''' WHERE  [ID]  = 42'.
    ''' </summary>
    Public Function GetSQL_Update_FormsReportFormat(typFormsReportFormat As cls_FormsReportFormat) As String
        Dim strReturnSQL As String = ""
        Try
            With typFormsReportFormat
                strReturnSQL = " UPDATE [FormsReportFormat] "
                strReturnSQL &= " SET "
                strReturnSQL &= "  [SystemModuleID] = " & .SystemModuleID
                strReturnSQL &= ", [ReportItemID] = " & .ReportItemID
                strReturnSQL &= ", [UseReportFormatID] = " & .UseReportFormatID
                strReturnSQL &= ", [MELNEREXFormID] = " & .MELNEREXFormID
                strReturnSQL &= ", [DefaultOutputTypeID] = " & .DefaultOutputTypeID
                strReturnSQL &= ", [FormOverrideID] = " & .FormOverrideID
                strReturnSQL &= ", [UpdatedByID] = " & _typConnection.chlHandler.UserID
                strReturnSQL &= ", [DateUpdated] = GETDATE() "
                strReturnSQL &= ", [Active] = " & CInt(.Active)
                strReturnSQL &= " WHERE "
                strReturnSQL &= " [ID] "
                strReturnSQL &= " = "
                strReturnSQL &= .ID
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return strReturnSQL
    End Function
    ''' <summary>
    ''' Only builds the statement, for example ' DELETE [FormsReportFormat]  WHERE  [ID] = 5' for ID
    ''' 5; nothing in this class executes it.
    ''' </summary>
    Public Function GetSQL_Delete_FormsReportFormat(typFormsReportFormat As cls_FormsReportFormat) As String
        Dim strReturnSQL As String = ""
        Try
            strReturnSQL = " DELETE [FormsReportFormat] "
            strReturnSQL &= " WHERE "
            strReturnSQL &= " [ID] = " & typFormsReportFormat.ID
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return strReturnSQL
    End Function
    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must bring its own leading
    ''' space and keyword, such as ' WHERE …'. The empty default selects all rows. The column list
    ''' holds every field that Populate_FormsReportFormat reads by name.
    ''' </summary>
    Public Function GetSQL_FormsReportFormat(Optional sCondition As String = "") As String
        Dim strReturnSQL As String = ""
        Try
            strReturnSQL = " SELECT "
            strReturnSQL &= "  [ID] "
            strReturnSQL &= ", [SystemModuleID] "
            strReturnSQL &= ", [ReportItemID] "
            strReturnSQL &= ", [UseReportFormatID] "
            strReturnSQL &= ", [MELNEREXFormID] "
            strReturnSQL &= ", [DefaultOutputTypeID] "
            strReturnSQL &= ", [FormOverrideID] "
            strReturnSQL &= ", [CreatedByID] "
            strReturnSQL &= ", [UpdatedByID] "
            strReturnSQL &= ", [DateCreated] "
            strReturnSQL &= ", [DateUpdated] "
            strReturnSQL &= ", [Active] "
            strReturnSQL &= " FROM [FormsReportFormat] "
            strReturnSQL &= sCondition
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return strReturnSQL
    End Function
    ''' <summary>
    ''' Turns the ID into a condition, so 42 becomes ' WHERE [ID] = 42', and passes it to the String
    ''' overload, which Visual Basic picks by the argument's type.
    ''' </summary>
    Public Function GetFormsReportFormat(lFormsReportFormatID As Long) As cls_FormsReportFormat
        Dim typFormsReportFormat As New cls_FormsReportFormat
        Try
            typFormsReportFormat = GetFormsReportFormat(" WHERE [ID] = " & lFormsReportFormatID)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typFormsReportFormat
    End Function
    ''' <summary>
    ''' Only the first returned row is used, so a condition matching several rows yields the first
    ''' one in the order the database returns them. No match yields a newly constructed object, not
    ''' Nothing.
    ''' </summary>
    Public Function GetFormsReportFormat(sSearchClause As String) As cls_FormsReportFormat
        Dim typFormsReportFormat As New cls_FormsReportFormat
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_FormsReportFormat(sSearchClause)
            Dim dstTempDataset As DataSet = _typConnection.dbcConnector.GetDataSet(strSQL)
            typFormsReportFormat = Populate_FormsReportFormat(dstTempDataset, 0)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typFormsReportFormat
    End Function
    ''' <summary>
    ''' Collects one statement per modified item, INSERT when its ID is 0 and UPDATE otherwise,
    ''' joined by newlines in list order, and runs the batch inside one transaction. For a list of
    ''' three where only the second (ID 0) and third (ID 12) are modified, the batch is an INSERT
    ''' line followed by an UPDATE for ID 12. A Nothing list returns False, while a list with
    ''' nothing modified returns True without opening a transaction.
    ''' </summary>
    Public Function SaveReportLinks(lstReportLinks As List(Of cls_FormsReportFormat)) As Boolean
        Dim blnAns As Boolean = False
        Try
            Dim strSQL As String = String.Empty
            ' A second instance sharing the same connection builds the statements, which behaves
            ' the same as calling the builders on Me.
            Dim typFormsReportFormat As New clsFormsReportFormat(_typConnection)

            If lstReportLinks IsNot Nothing Then
                For Each rl In lstReportLinks
                    If rl._IsModified = True Then
                        If rl.ID = 0 Then
                            strSQL &= typFormsReportFormat.GetSQL_Insert_FormsReportFormat(rl) & vbNewLine
                        Else
                            strSQL &= typFormsReportFormat.GetSQL_Update_FormsReportFormat(rl) & vbNewLine
                        End If
                    End If
                Next
                ' If every builder failed and returned an empty string, the batch holds only
                ' newlines; Trim makes that count as nothing to save, so True is returned.
                If strSQL.Trim.Length = 0 Then
                    blnAns = True
                    Exit Try
                End If
                blnAns = _typConnection.dbcConnector.BeginTransaction()
                ' If no transaction could be started, False is returned without calling the error
                ' handler here.
                If blnAns = False Then Exit Try
                blnAns = _typConnection.dbcConnector.ExecTransaction(strSQL)
                If blnAns = False Then
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' The batch's failure is returned, whatever the rollback's result.
                    _typConnection.dbcConnector.RollbackTransaction()
                Else
                    ' After a successful batch the result is what CommitTransaction reports, so a
                    ' failed commit still returns False.
                    blnAns = _typConnection.dbcConnector.CommitTransaction()
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            ' Forces False because the exception may arrive after blnAns was already set to True.
            blnAns = False
        End Try
        Return blnAns
    End Function
End Class
