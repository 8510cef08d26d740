#Region "File Help"
' WHAT DOES THIS FILE DO?
'    Contains SQL and other relevant DB functions for FCMRegisterHeader
#End Region

''' <summary>
''' Maps the FCMRegisterHeader table to cls_FCMRegisterHeader objects. The GetSQL_ functions build
''' SELECT, INSERT, UPDATE and DELETE text by concatenation. The Get, Insert and Update functions
''' hand that text to typConnection.dbcConnector and route failures to
''' typConnection.chlHandler.Err_Handler, returning a default value instead of throwing. Reads pass
''' from GetFCMRegisterHeader(ID) to GetFCMRegisterHeader(clause), then GetSQL_FCMRegisterHeader,
''' GetDataSet and finally Populate_FCMRegisterHeader, which copies one row into a new object.
''' SaveFCMFileToDatabase writes file content through a query parameter rather than inlining it. The
''' class also implements AdvancedTextBox.iGetDetails, whose GetDetails resolves a register by ID or
''' register number for a lookup text box.
''' </summary>
Public Class clsFCMRegisterHeader
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Takes a data set, populates the type and returns the type
    ''' </summary>
    ''' <param name="dtsDataset">A data set used to populate values.</param>
    ''' <param name="typConnection">Required for the DB connection details.</param>
    ''' <returns>Returns type populate from data set.</returns>
    Public Shared Function Populate_FCMRegisterHeader(ByVal dtsDataset As DataSet, _
                                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                                      Optional ByVal lRow As Long = 0) As cls_FCMRegisterHeader
        ' Created up front so callers get an object with default field values rather than Nothing
        ' when the data set is empty, faulted, or a conversion throws.
        Dim typFCMRegisterHeader As New cls_FCMRegisterHeader

        Try
            ' DatasetIsEmpty yields three outcomes, and IsEmpty has no branch here, so an empty
            ' result silently returns the default object while Fault reports the connector's
            ' stored exception.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.IsnotEmpty

                    ' lRow picks the row; the default 0 is what the lookup functions use, and an
                    ' index past the last row throws into the Catch, which returns the default
                    ' object.
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' ID, DebtorID, TotalAmount, CreatedBy and StatusID are assigned without a
                        ' DBNull check, so a null in any of them throws and the object comes back
                        ' filled only up to that field.
                        typFCMRegisterHeader.ID = .Item("ID")
                        ' Text columns go through ToString, which turns DBNull into an empty
                        ' string instead of throwing.
                        typFCMRegisterHeader.RegisterNo = .Item("RegisterNo").ToString
                        typFCMRegisterHeader.DebtorID = .Item("DebtorID")
                        ' Nullable date columns are skipped when DBNull, leaving the property at
                        ' whatever default cls_FCMRegisterHeader gives it.
                        If Not IsDBNull(.Item("DateFrom")) Then typFCMRegisterHeader.DateFrom = .Item("DateFrom")
                        If Not IsDBNull(.Item("DateTo")) Then typFCMRegisterHeader.DateTo = .Item("DateTo")
                        typFCMRegisterHeader.TotalAmount = .Item("TotalAmount")
                        typFCMRegisterHeader.Notes = .Item("Notes").ToString
                        typFCMRegisterHeader.FCM_File = .Item("FCM_File").ToString
                        typFCMRegisterHeader.FCM_Filename = .Item("FCM_Filename").ToString
                        typFCMRegisterHeader.CreatedBy = .Item("CreatedBy")
                        If Not IsDBNull(.Item("CreatedDate")) Then typFCMRegisterHeader.CreatedDate = .Item("CreatedDate")
                        typFCMRegisterHeader.StatusID = .Item("StatusID")
                    End With

                Case LANTAVIA.Enums.TrueFalseErrorType.Fault
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFCMRegisterHeader
    End Function

    ''' <summary>
    ''' Saves values to the DB.
    ''' </summary>
    ''' <param name="typFCMRegisterHeader">Type containing required fields of data for update on DB.</param>
    ''' <param name="typConnection">Required for the DB connection details.</param>
    ''' <returns>Boolean indicating success of update.</returns>
    Public Shared Function UpdateFCMRegisterHeader(ByVal typFCMRegisterHeader As cls_FCMRegisterHeader, _
                                            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Stays False unless ExecSQL reports success, so an exception while building or running
        ' the statement also yields False.
        Dim blnReturn As Boolean = False

        Try
            Dim strSQL As String = ""

            ' The whole statement comes from GetSQL_Update_FCMRegisterHeader, which matches the
            ' row on .ID; if building fails it returns a LogCriticalError call, and ExecSQL runs
            ' that instead.
            strSQL = GetSQL_Update_FCMRegisterHeader(typFCMRegisterHeader, typConnection)

            blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)

            ' A False from ExecSQL raises no exception, so the failure is reported using the
            ' exception the connector kept from its last error.
            If Not blnReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Saves values to the DB.
    ''' </summary>
    ''' <param name="typFCMRegisterHeader">Type containing required fields of data for insert on DB.</param>
    ''' <param name="typConnection">Required for the DB connection details.</param>
    ''' <returns>Boolean indicating success of insert.</returns>
    Public Shared Function InsertFCMRegisterHeader(ByVal typFCMRegisterHeader As cls_FCMRegisterHeader, _
                                            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim strSQL As String = ""

            ' The optional register-number override is not passed here, so the insert uses the
            ' object's own RegisterNo.
            strSQL = GetSQL_Insert_FCMRegisterHeader(typFCMRegisterHeader, typConnection)

            blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)

            If Not blnReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Create SQL script for insert action on DB.
    ''' </summary>
    ''' <param name="typFCMRegisterHeader">Type containing required fields for insert on DB.</param>
    ''' <param name="typConnection">Required for the DB connection details.</param>
    ''' <returns>Returns string containing SQL script for insert action.</returns>
    Public Shared Function GetSQL_Insert_FCMRegisterHeader(ByVal typFCMRegisterHeader As cls_FCMRegisterHeader, _
                                                           ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                                           Optional ByVal sFCMRegisterNo As String = "") As String
        Dim strSQL As String = ""

        Try
            With typFCMRegisterHeader

                ' The column list must match the VALUES list below one for one; ID is not
                ' supplied.
                strSQL = " INSERT INTO [FCMRegisterHeader] "
                strSQL &= " ( "
                strSQL &= "  [RegisterNo] "
                strSQL &= ", [DebtorID] "
                strSQL &= ", [DateFrom] "
                strSQL &= ", [DateTo] "
                strSQL &= ", [TotalAmount] "
                strSQL &= ", [Notes] "
                strSQL &= ", [FCM_File] "
                strSQL &= ", [FCM_Filename] "
                strSQL &= ", [CreatedBy] "
                strSQL &= ", [CreatedDate] "
                strSQL &= ", [StatusID] "
                strSQL &= " ) "

                strSQL &= " VALUES "

                strSQL &= " ( "

                ' An empty sFCMRegisterNo means no override. For example, passing 'R-7' stores
                ' 'R-7' whatever .RegisterNo holds, while passing nothing stores .RegisterNo.
                If sFCMRegisterNo = "" Then
                    strSQL &= "  " & typConnection.dbcConnector.Str2SQL(.RegisterNo)
                Else
                    strSQL &= "  " & typConnection.dbcConnector.Str2SQL(sFCMRegisterNo)
                End If
                ' Numeric fields are appended through default string conversion with no quoting,
                ' while strings and dates go through Str2SQL and Date2SQL.
                strSQL &= ", " & .DebtorID
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateFrom)
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateTo)
                strSQL &= ", " & .TotalAmount
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FCM_File)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FCM_Filename)
                ' CreatedBy comes from the handler's current UserID and CreatedDate from the
                ' server's getdate(), not from the object's CreatedBy or CreatedDate properties.
                strSQL &= ", " & typConnection.chlHandler.UserID
                strSQL &= ", " & "getdate() "
                strSQL &= ", " & .StatusID
                strSQL &= " ) "

            End With
        Catch ex As Exception
            ' On failure the caller gets a call to the LogCriticalError procedure, named after
            ' this method, in place of the insert, so anything executing the returned text runs
            ' that instead.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Create SQL script for update action on DB.
    ''' </summary>
    ''' <param name="typFCMRegisterHeader">Type containing required fields for update on DB.</param>
    ''' <param name="typConnection">Required for the DB connection details.</param>
    ''' <returns>Returns string containing SQL script for update action.</returns>
    Public Shared Function GetSQL_Update_FCMRegisterHeader(ByVal typFCMRegisterHeader As cls_FCMRegisterHeader, _
                                                           ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typFCMRegisterHeader

                strSQL = " UPDATE [FCMRegisterHeader] "
                strSQL &= " SET "
                ' RegisterNo, DebtorID, both dates, the amount, notes, file fields and StatusID
                ' are overwritten; CreatedBy and CreatedDate are left out, so they keep the values
                ' set at insert.
                strSQL &= "  [RegisterNo] = " & typConnection.dbcConnector.Str2SQL(.RegisterNo)
                strSQL &= ", [DebtorID] = " & .DebtorID
                strSQL &= ", [DateFrom] = " & typConnection.dbcConnector.Date2SQL(.DateFrom)
                strSQL &= ", [DateTo] = " & typConnection.dbcConnector.Date2SQL(.DateTo)
                strSQL &= ", [TotalAmount] = " & .TotalAmount
                strSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL &= ", [FCM_File] = " & typConnection.dbcConnector.Str2SQL(.FCM_File)
                strSQL &= ", [FCM_Filename] = " & typConnection.dbcConnector.Str2SQL(.FCM_Filename)
                strSQL &= ", [StatusID] = " & .StatusID

                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                ' The row is matched on .ID alone; with an ID not in the table the statement
                ' changes no rows.
                strSQL &= .ID

            End With
        Catch ex As Exception
            ' Same fallback as the insert builder: the LogCriticalError call replaces the update
            ' text.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Create SQL script for delete action on DB.
    ''' </summary>
    ''' <param name="typFCMRegisterHeader">Type containing required fields for delete on DB.</param>
    ''' <param name="typConnection">Required for the DB connection details.</param>
    ''' <returns>Returns string containing SQL script for delete action.</returns>
    Public Shared Function GetSQL_Delete_FCMRegisterHeader(ByVal typFCMRegisterHeader As cls_FCMRegisterHeader, _
                                                           ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            ' Only .ID is read from the object; every other property is ignored.
            strSQL = " DELETE [FCMRegisterHeader] "

            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typFCMRegisterHeader.ID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Build select script for DB.
    ''' </summary>
    ''' <param name="sCondition">A string containing the WHERE clause and SQL statement.</param>
    ''' <param name="typConnection">Required for the DB connection details.</param>
    ''' <returns>Returns SQL script for selecting data.</returns>
    Public Shared Function GetSQL_FCMRegisterHeader(ByVal sCondition As String, _
                                            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [RegisterNo] "
            strSQL &= ", [DebtorID] "
            strSQL &= ", [DateFrom] "
            strSQL &= ", [DateTo] "
            strSQL &= ", [TotalAmount] "
            strSQL &= ", [Notes] "
            strSQL &= ", [FCM_File] "
            strSQL &= ", [FCM_Filename] "
            strSQL &= ", [CreatedBy] "
            strSQL &= ", [CreatedDate] "
            strSQL &= ", [StatusID] "
            strSQL &= " FROM [FCMRegisterHeader] "
            ' sCondition is appended verbatim, so it should carry its own WHERE keyword, as
            ' GetFCMRegisterHeader passes it; an empty string selects every row.
            strSQL &= sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Gets the details from the DB for the given ID
    ''' </summary>
    ''' <param name="lFCMRegisterHeaderID">Uniqueidentifier for which items to return details for.</param>
    ''' <param name="typConnection">Required for the DB connection details.</param>
    ''' <returns>Returns a populated type with the contents of the DB or empty type.</returns>
    Public Shared Function GetFCMRegisterHeader(ByVal lFCMRegisterHeaderID As Long, _
                                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_FCMRegisterHeader
        Dim typFCMRegisterHeader As New cls_FCMRegisterHeader

        Try
            ' Delegates to the string overload. For ID 42 the clause is ' WHERE [ID] = 42', giving
            ' SELECT ... FROM [FCMRegisterHeader] WHERE [ID] = 42.
            typFCMRegisterHeader = clsFCMRegisterHeader.GetFCMRegisterHeader(" WHERE [ID] = " & lFCMRegisterHeaderID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFCMRegisterHeader

    End Function

    ''' <summary>
    ''' Gets the details that are specified in the search clause
    ''' </summary>
    ''' <param name="sSearchClause">Where clause indicating which items to return details for</param>
    ''' <param name="typConnection">Required for the DB connection details.</param>
    ''' <returns>Returns a populated type with the contents of the DB or empty type.</returns>
    Public Shared Function GetFCMRegisterHeader(ByVal sSearchClause As String, _
                                            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_FCMRegisterHeader
        Dim typFCMRegisterHeader As New cls_FCMRegisterHeader

        Try
            Dim strSQL As String = ""

            strSQL = clsFCMRegisterHeader.GetSQL_FCMRegisterHeader(sSearchClause, typConnection)
            ' Populate_FCMRegisterHeader is called with its default row 0, so when the clause
            ' matches several rows only the first is returned.
            typFCMRegisterHeader = Populate_FCMRegisterHeader(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFCMRegisterHeader

    End Function
    ''' <summary>
    ''' Reads just the RegisterNo of header lHeaderID and returns an empty string when no row
    ''' matches, the query faults, or an exception is caught.
    ''' </summary>
    Friend Shared Function GetRegisterNo(ByVal lHeaderID As Long, _
                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sFCMRegisterNo As String = ""
        Try
            Dim strSQL As String = ""

            strSQL = " SELECT [RegisterNo] FROM [FCMRegisterHeader]" & _
                     " WHERE [ID] = " & lHeaderID

            Dim dtsFCMRegisters As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFCMRegisters)

                Case LANTAVIA.Enums.TrueFalseErrorType.IsnotEmpty
                    ' Only the first row is read; ID lookups are expected to yield at most one.
                    sFCMRegisterNo = dtsFCMRegisters.Tables(0).Rows(0).Item("RegisterNo").ToString

                Case LANTAVIA.Enums.TrueFalseErrorType.Fault
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sFCMRegisterNo
    End Function
    ''' <summary>
    ''' Stores the built file text and its name on header lHeaderID, returning True only when
    ''' ExecTransaction reports success.
    ''' </summary>
    Friend Shared Function SaveFCMFileToDatabase(ByVal stbFileContent As System.Text.StringBuilder, _
                                                 ByVal sFilename As String, _
                                                 ByVal lHeaderID As Long, _
                                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim strSQL As String = ""
            Dim hshParams As New Hashtable

            ' The file content is bound as @Parameter1 rather than run through Str2SQL, so its
            ' full text travels as a value; the key must match the placeholder in the SET clause
            ' below.
            hshParams("@Parameter1") = stbFileContent.ToString

            strSQL &= " UPDATE [FCMRegisterHeader] "
            ' The file name, unlike the content, is inlined as a quoted literal.
            strSQL &= "    SET [FCM_Filename] = " & typConnection.dbcConnector.Str2SQL(sFilename)
            strSQL &= "      , [FCM_FILE] = @Parameter1 "

            strSQL &= " WHERE [ID] = " & lHeaderID

            ' ExecTransaction receives the statement and the parameter table together; the String
            ' and NVarChar arguments give the type used for @Parameter1.
            blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL, hshParams, _
                                                                   Data.DbType.String, Data.SqlDbType.NVarChar)

            If Not blnReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function


    ''' <summary>
    ''' Resolves a register for the lookup box. An ID search loads row lID directly; otherwise
    ''' RegisterNo is matched against sCode or sDescription among registers in the
    ''' RegisterExtractCreated status. On a single match it writes back lID and sCode and clears
    ''' sDescription.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim strSQL As String = ""
            Dim dtsFCMRegisters As DataSet
            Dim typConnection As LANTAVIA.Interfaces.IConnectionVars

            Dim typParameters As New ManageParameters.clsManageParameters
            typParameters.CentralHandler = chlHandler

            ' Builds its own connection vars from the handler because this interface method
            ' receives only chlHandler, not an IConnectionVars.
            typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, typParameters)

            ' The shared status lookup is created on first use and reused afterwards; it must
            ' exist before GetValue is called below.
            If IsNothing(clsFCMRegister.typFCMRegisterStatusVar) Then clsFCMRegister.typFCMRegisterStatusVar = New clsFCMRegisterStatusVar(typConnection)

            If eSearch <> AdvancedTextBox.eSearchField.eSearchFieldID Then
                ' TOP 2 is enough to tell a unique match from an ambiguous one, which the row
                ' count check further down relies on.
                strSQL &= " SELECT TOP 2 * FROM ("
            End If

            strSQL &= " SELECT "
            strSQL &= "    FCMRegisterHeader.[ID] "
            strSQL &= "  , FCMRegisterHeader.RegisterNo "
            strSQL &= "  , FCMRegisterHeader.StatusID "

            strSQL &= " FROM "
            strSQL &= "   [FCMRegisterHeader] "

            If eSearch = AdvancedTextBox.eSearchField.eSearchFieldID Then
                ' ID searches read the table directly, with no status filter and no outer query.
                strSQL &= " WHERE [FCMRegisterHeader].[ID] = " & lID
            Else
                ' The alias closes the derived table opened above; the filters that follow apply
                ' to its RegisterNo and StatusID columns.
                strSQL &= " ) As [Register] "

                strSQL &= " WHERE "

                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.eSearchFieldCode
                        strSQL &= " [RegisterNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                    Case AdvancedTextBox.eSearchField.eSearchFieldDescription
                        ' A description search also compares against RegisterNo, since the query
                        ' returns no separate description column.
                        strSQL &= " [RegisterNo] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select

                ' Only registers whose status maps to RegisterExtractCreated qualify. For example,
                ' a code that exists only under another status returns no rows, and the function
                ' gives False.
                strSQL &= " AND StatusID = " & clsFCMRegister.typFCMRegisterStatusVar.GetValue(eFCMRegisterStatus.RegisterExtractCreated, LANTAVIA.Enums.ReturnTypes.ID, typConnection)
            End If

            dtsFCMRegisters = chlHandler.DatabaseObject.GetDataSet(strSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsFCMRegisters)
                Case LANTAVIA.Enums.TrueFalseErrorType.Fault
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case LANTAVIA.Enums.TrueFalseErrorType.IsEmpty
                    Return False

                Case LANTAVIA.Enums.TrueFalseErrorType.IsnotEmpty
                    ' Two rows mean the code matched more than one register, so nothing is written
                    ' back and the lookup fails.
                    If dtsFCMRegisters.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    sCode = dtsFCMRegisters.Tables(0).Rows(0).Item("RegisterNo")
                    ' Cleared because the query selects no description column to return.
                    sDescription = ""
                    lID = dtsFCMRegisters.Tables(0).Rows(0).Item("ID")

                    Return True
            End Select

        Catch ex As Exception
            ' Errors here are shown with Exclamation rather than Critical, and the lookup reports
            ' no match.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Exclamation)

            Return False
        End Try

        ' Reached only when DatasetIsEmpty returns a value that none of the cases above handle.
        Return False
    End Function


End Class
