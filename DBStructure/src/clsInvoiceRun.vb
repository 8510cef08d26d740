' Maps rows of the FMS_InvoiceRun table to and from cls_FMS_InvoiceRun objects by building T-SQL
' text and running it through the connector on the supplied IConnectionVars. The GetSQL_ functions
' only build statements. InsertFMS_InvoiceRun, UpdateFMS_InvoiceRun and
' UpdateInvoiceRunInvoicedFlag execute them. The GetFMS_InvoiceRun overloads chain the select
' builder, GetDataSet and Populate_FMS_InvoiceRun to load one record. Failures are passed to
' chlHandler.Err_Handler, and each function still returns its default or partly built result
' rather than throwing.
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.InterfacesWin

Public Class clsInvoiceRun

    ''' <summary>
    ''' The result depends on what DatasetIsEmpty reports. On Error the connector's exception is
    ''' reported. On False the fields are copied from row lRow of the first table. On True no Case
    ''' matches, so a new, unfilled object is returned.
    ''' </summary>
    Public Shared Function Populate_FMS_InvoiceRun(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_InvoiceRun

        ' Return value - the connected Structure
        ' Takes a dataset with values to populate the Structure items in the row provided and returns the Structure
        ' Requires dtsDataset - A dataset of values with a table that contains value in the right order
        ' Optional lRow - The row in the dataset to use.

        Dim typFMS_InvoiceRun As New cls_FMS_InvoiceRun
        ' Holds the three-way result of the emptiness check, so that an error can be told apart
        ' from an empty dataset.
        Dim tfeEmpty As TrueFalseErrorType

        Try
            tfeEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case tfeEmpty

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False

                    ' lRow is a Long but is narrowed with CInt, so a value outside the Int32 range
                    ' raises an OverflowException, which the Catch below reports. A row index past
                    ' the end also lands in the Catch, leaving the object partly filled.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typFMS_InvoiceRun.ID = CLng(.Item("ID"))
                        typFMS_InvoiceRun.RunNo = .Item("RunNo").ToString
                        typFMS_InvoiceRun.RunTypeID = CLng(.Item("RunTypeID"))
                        ' The three dates are optional. A DBNull leaves the property at the value
                        ' a new cls_FMS_InvoiceRun gives it, while the other columns are converted
                        ' directly and fail on DBNull.
                        If Not IsDBNull(.Item("RunDate")) Then typFMS_InvoiceRun.RunDate = CDate(.Item("RunDate"))
                        If Not IsDBNull(.Item("FromDate")) Then typFMS_InvoiceRun.FromDate = CDate(.Item("FromDate"))
                        If Not IsDBNull(.Item("UpToDate")) Then typFMS_InvoiceRun.UpToDate = CDate(.Item("UpToDate"))
                        ' The stored number is cast straight to YesNoType, mirroring the integer
                        ' written back by the insert and update builders.
                        typFMS_InvoiceRun.Invoiced = CType(.Item("Invoiced"), YesNoType)
                        typFMS_InvoiceRun.UserID = CLng(.Item("UserID"))
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Return the Structure
        Return typFMS_InvoiceRun

    End Function

    ''' <summary>
    ''' Builds the statement with GetSQL_Update_FMS_InvoiceRun and executes it. False is returned
    ''' both when ExecSQL reports failure and when an exception occurs.
    ''' </summary>
    Public Shared Function UpdateFMS_InvoiceRun(typFMS_InvoiceRun As cls_FMS_InvoiceRun, typConnection As IConnectionVars) As Boolean

        ' Return value - True if successful or false otherwise
        ' Updates records in a FMS_InvoiceRun table in the database

        Dim blnUpdatedOK As Boolean = False
        Dim sSQL As String

        Try
            sSQL = ""
            sSQL = GetSQL_Update_FMS_InvoiceRun(typFMS_InvoiceRun, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                blnUpdatedOK = True
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnUpdatedOK

    End Function

    ''' <summary>
    ''' sSQLInvoiceNo is passed through to the insert builder unchanged. When it is empty, RunNo is
    ''' taken from the object instead.
    ''' </summary>
    Public Shared Function InsertFMS_InvoiceRun(ByVal typFMS_InvoiceRun As cls_FMS_InvoiceRun, ByVal typConnection As IConnectionVars, Optional sSQLInvoiceNo As String = "") As Boolean

        ' Return value - True if successful or false otherwise
        ' Inserts records into a FMS_InvoiceRun table in the database

        Dim blnInsertedOK As Boolean = False
        Dim sSQL As String

        Try

            sSQL = ""
            sSQL = sSQL & GetSQL_Insert_FMS_InvoiceRun(typFMS_InvoiceRun, typConnection, sSQLInvoiceNo)

            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                blnInsertedOK = True
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnInsertedOK

    End Function

    ''' <summary>
    ''' Column names and values are appended in the same order, so a change to one list must be
    ''' matched in the other. ID is not listed, so the record's ID property is ignored here.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_InvoiceRun(ByVal typFMS_InvoiceRun As cls_FMS_InvoiceRun, ByVal typConnection As IConnectionVars, Optional sSQLInvoiceAutoNo As String = "") As String

        ' Return value - the new SQL
        ' Builds a SQL insert statement for a record

        Dim sSQL As String = ""

        Try

            With typFMS_InvoiceRun
                sSQL = " INSERT INTO [FMS_InvoiceRun] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [RunNo] "
                sSQL = sSQL & ", [RunTypeID] "
                sSQL = sSQL & ", [RunDate] "
                sSQL = sSQL & ", [FromDate] "
                sSQL = sSQL & ", [UpToDate] "
                sSQL = sSQL & ", [UserID] "
                sSQL = sSQL & ", [Invoiced] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "

                ' With no sSQLInvoiceAutoNo, RunNo is quoted through Str2SQL. Otherwise the text
                ' is inserted verbatim as a SQL expression. For example, passing "(SELECT 5)" puts
                ' that expression, not the quoted RunNo, in the first value slot.
                If sSQLInvoiceAutoNo = "" Then
                    sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.RunNo)
                Else
                    sSQL = sSQL & " " & sSQLInvoiceAutoNo
                End If

                sSQL = sSQL & ", " & .RunTypeID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.RunDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.FromDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.UpToDate)
                sSQL = sSQL & ", " & .UserID
                ' The YesNoType value is written as its underlying integer so that it matches the
                ' numeric column read back in Populate_FMS_InvoiceRun.
                sSQL = sSQL & ", " & CType(.Invoiced, Integer)
                sSQL = sSQL & " ) "

            End With
        Catch ex As Exception
            ' On failure the caller receives a LogCriticalError call instead of an empty or
            ' partial insert, so executing the returned text still does something defined.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Rewrites every column except ID, and the WHERE clause selects the row by the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_InvoiceRun(ByVal typFMS_InvoiceRun As cls_FMS_InvoiceRun, ByVal typConnection As IConnectionVars) As String

        ' Return value - the new SQL
        ' Builds a SQL update statement for a record

        Dim sSQL As String = ""

        Try
            With typFMS_InvoiceRun

                sSQL = " UPDATE [FMS_InvoiceRun] "
                sSQL = sSQL & " SET "

                sSQL = sSQL & "  [RunNo] = " & typConnection.dbcConnector.Str2SQL(.RunNo)
                sSQL = sSQL & ", [RunTypeID] = " & .RunTypeID
                sSQL = sSQL & ", [RunDate] = " & typConnection.dbcConnector.Date2SQL(.RunDate)
                sSQL = sSQL & ", [FromDate] = " & typConnection.dbcConnector.Date2SQL(.FromDate)
                sSQL = sSQL & ", [UpToDate] = " & typConnection.dbcConnector.Date2SQL(.UpToDate)
                sSQL = sSQL & ", [UserID] = " & .UserID
                sSQL = sSQL & ", [Invoiced] = " & CType(.Invoiced, Integer)

                sSQL = sSQL & " WHERE [ID] = " & .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Uses the T-SQL form of DELETE without FROM and removes the single row whose ID matches the
    ''' object.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_InvoiceRun(ByVal typFMS_InvoiceRun As cls_FMS_InvoiceRun, ByVal typConnection As IConnectionVars) As String

        ' Return value - the new SQL
        ' Builds a SQL delete statement for a record

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [FMS_InvoiceRun] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typFMS_InvoiceRun.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must begin with a space and a
    ''' keyword, as in " WHERE [ID] = 7". The columns are later read by name, so their order here
    ''' does not matter to Populate_FMS_InvoiceRun.
    ''' </summary>
    Public Shared Function GetSQL_FMS_InvoiceRun(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        ' Return value - the new SQL
        ' Builds a SQL select statement for a record

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [RunNo] "
            sSQL = sSQL & ", [RunTypeID] "
            sSQL = sSQL & ", [RunDate] "
            sSQL = sSQL & ", [UpToDate] "
            sSQL = sSQL & ", [FromDate] "
            sSQL = sSQL & ", [UserID] "
            sSQL = sSQL & ", [Invoiced] "
            sSQL = sSQL & " FROM [FMS_InvoiceRun] "
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Produces a conditional batch that sets Invoiced to 1 only when no FMS_PreInvoiceHeader row
    ''' still points at the run. For example, run 42 with one remaining pre-invoice header is left
    ''' unchanged. Unlike the other builders, the Catch returns whatever text had been built so far.
    ''' </summary>
    Public Shared Function GetSQL_UpdateInvoiceRunInvoicedFlag(lInvoiceRunID As Long, typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = ""
            sSQL = sSQL & " IF NOT EXISTS(SELECT [ID] FROM [FMS_PreInvoiceHeader] WHERE [InvoiceRunID] = " & lInvoiceRunID & ") " & vbNewLine
            sSQL = sSQL & " BEGIN "
            sSQL = sSQL & "   UPDATE FMS_InvoiceRun "
            sSQL = sSQL & "   SET "
            sSQL = sSQL & "       [Invoiced] = " & 1
            sSQL = sSQL & "   WHERE "
            sSQL = sSQL & "       [ID] = " & lInvoiceRunID
            sSQL = sSQL & " END "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' The flag statement is handed to clsCommonFunctions.CompleteTransaction, and that call's
    ''' Boolean result is returned. False is also returned if building it throws.
    ''' </summary>
    Public Shared Function UpdateInvoiceRunInvoicedFlag(lInvoiceRunID As Long, typConnection As IConnectionVars) As Boolean

        Dim blnSuccess As Boolean = False

        Try

            Dim sSQL As String

            sSQL = GetSQL_UpdateInvoiceRunInvoicedFlag(lInvoiceRunID, typConnection)

            blnSuccess = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccess

    End Function

    ''' <summary>
    ''' Delegates to the string overload with an ID filter. The leading space in the clause is
    ''' needed because that text is appended straight after the table name.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceRun(ByVal lFMS_InvoiceRunID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceRun

        ' Return value - the connected Structure
        ' Returns a Structure for a single record
        ' Requires lFMS_InvoiceRunID - the ID value for the record
        ' which should be populated

        Dim typFMS_InvoiceRun As New cls_FMS_InvoiceRun

        Try
            typFMS_InvoiceRun = GetFMS_InvoiceRun(" WHERE [ID] = " & lFMS_InvoiceRunID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_InvoiceRun

    End Function

    ''' <summary>
    ''' Only row 0 of the result is used. If the clause matches several rows the rest are ignored,
    ''' and if none match, an unfilled object is returned.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceRun(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceRun

        ' Return value - the connected Structure
        ' Returns a Structure for records with values matching the Search Clause
        ' Requires sSearchClause - a valid SQL statement clause to return rows for populating Structure(s)

        Dim typFMS_InvoiceRun As New cls_FMS_InvoiceRun
        Dim sSQL As String = ""

        Try

            ' Build the SQL
            sSQL = GetSQL_FMS_InvoiceRun(typConnection, sSearchClause)

            ' Get the Structure
            typFMS_InvoiceRun = Populate_FMS_InvoiceRun(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_InvoiceRun

    End Function

    ''' <summary>
    ''' Reads the run's RunTypeID and converts that parameter ID to the enum through the
    ''' INVOICE_RUN_TYPE parameter list. If the run is not found, lTypeID stays 0 and 0 is still
    ''' passed to GetParamID.
    ''' </summary>
    Public Shared Function GetInvoiceRunType(lInvoiceRunID As Long, typConnection As IConnectionVars) As eInvoiceRunType

        Dim eResult As eInvoiceRunType
        Dim lTypeID As Long

        Try

            Dim sSQL As String = ""
            sSQL = " SELECT RunTypeID FROM FMS_InvoiceRun WHERE ID = " & lInvoiceRunID

            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False

                    'Load the first record
                    lTypeID = CLng(dtsData.Tables(0).Rows(0).Item("RunTypeID"))

            End Select

            ' The value returned by GetParamID is converted with CInt before the enum cast, so it
            ' has to fit in an Int32. An exception anywhere leaves eResult at the enum's zero
            ' value.
            eResult = CType(CInt(typConnection.prmParameters.GetParamID("INVOICE_RUN_TYPE", SearchParam_Types.ComboList, CStr(lTypeID), SearchParam_SortByTypes.SortOrder)), eInvoiceRunType)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return eResult

    End Function


End Class
