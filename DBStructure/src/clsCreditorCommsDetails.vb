' Reads, writes and edits a creditor's communication-detail rows. Each row pairs an export mailing
' type with a delivery method, email type, attachment file type, telephone type and fax type, and
' each is stored as an ID into the shared [Param] table. Shared functions build the SELECT,
' INSERT, UPDATE and DELETE text, and GetSQL_SaveCreditorCommsDetails picks one statement per
' entity from its ID and _IsDeleted flag. An instance drives one editable grid: SetGrid binds the
' rows plus a trailing blank line, and SetTableStyle caches the grid, view, connection and column
' indices that the event handlers rely on. The instance Populate_CreditorCommsDetails then turns
' the grid rows back into entities for saving.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
''' <summary>
''' One instance serves one grid. The private fields below are filled by SetTableStyle and read by
''' every event handler, while the Shared members use only the connection passed to them.
''' </summary>
Public Class clsCreditorCommsDetails

    ''' <summary>
    ''' Grid and main view stored by SetTableStyle. Every handler writes cells of the current row
    ''' through _grdXtraGrid and checks editor and behaviour options through _gdvGridView.
    ''' </summary>
    Private _grdXtraGrid As LANTAVIAGrid.XtraDBGrid
    Private _gdvGridView As LANTAVIAGrid.XtraDBGridView

    ''' <summary>
    ''' Re-entry guard for gdvDelivery_CellValueChanged. Any CellValueChanged raised while it is
    ''' True returns at once, so the cell writes made by the *_ValueChanged routines cannot start
    ''' another lookup.
    ''' </summary>
    Private _bIsLoading As Boolean

    ''' <summary>
    ''' Column positions looked up once by field name in SetTableStyle and used as the second index
    ''' of _grdXtraGrid.Item. Each visible code column has a hidden ID partner, and the delivery
    ''' method also has a read-only description column.
    ''' </summary>
    Private _iExportMailingTypeIDColumnIndex As Integer
    Private _iExportMailingTypeColumnIndex As Integer
    Private _iDeliveryMethodIDColumnIndex As Integer
    Private _iDeliveryMethodColumnIndex As Integer
    Private _iDeliveryMethodDescColumnIndex As Integer
    Private _iEmailTypeIDColumnIndex As Integer
    Private _iEmailTypeColumnIndex As Integer
    Private _iAttachFileFormatTypeIDColumnIndex As Integer
    Private _iAttachFileFormatTypeColumnIndex As Integer
    Private _iTelephoneTypeIDColumnIndex As Integer
    Private _iTelephoneTypeColumnIndex As Integer
    Private _iFaxTypeIDColumnIndex As Integer
    Private _iFaxTypeColumnIndex As Integer

    ''' <summary>
    ''' Connection captured by SetTableStyle for the event handlers, which receive no connection
    ''' argument. It supplies the parameter searches and browses, the module checks and the error
    ''' handler.
    ''' </summary>
    Private _typConnection As IConnectionVars

    ''' <summary>
    ''' Maps one row of the dataset's first table into a new entity; lRow selects the row and
    ''' defaults to the first. A FUNCTION_ERROR is passed to the error handler with the connector's
    ''' exception, and an exception while reading is caught, so in those cases the caller still gets
    ''' an entity rather than Nothing. When the table has rows, lRow must lie inside the row count.
    ''' </summary>
    Friend Shared Function Populate_CreditorCommsDetails(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_CreditorCommsDetails
        Dim typCreditorCommsDetails As New cls_CreditorCommsDetails

        Try
            ' DatasetIsEmpty gives a three-way result. Data is read only on FALSE (rows present);
            ' TRUE_ has no case here, so the new entity is returned with its default values.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.FALSE
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Only TelephoneTypeID and FaxTypeID are checked for DBNull below. ID,
                        ' CreditorID and the other four type IDs are assigned as read, so the
                        ' query must return values in them.
                        typCreditorCommsDetails.ID = .Item("ID")
                        typCreditorCommsDetails.CreditorID = .Item("CreditorID")
                        typCreditorCommsDetails.ExportMailingTypeID = .Item("ExportMailingTypeID")
                        typCreditorCommsDetails.DeliveryMethodID = .Item("DeliveryMethodID")
                        typCreditorCommsDetails.EmailTypeID = .Item("EmailTypeID")
                        typCreditorCommsDetails.AttachFileFormatTypeID = .Item("AttachFileFormatTypeID")
                        ' A missing telephone or fax type becomes 0, the same value the grid
                        ' overload treats as "not chosen" when it decides whether a row is empty.
                        If Not IsDBNull(.Item("TelephoneTypeID")) Then
                            typCreditorCommsDetails.TelephoneTypeID = .Item("TelephoneTypeID")
                        Else
                            typCreditorCommsDetails.TelephoneTypeID = 0
                        End If
                        If Not IsDBNull(.Item("FaxTypeID")) Then
                            typCreditorCommsDetails.FaxTypeID = .Item("FaxTypeID")
                        Else
                            typCreditorCommsDetails.FaxTypeID = 0
                        End If


                    End With
                Case LANTAVIA.Enums.TrueFalseErrorType.FUNCTION_ERROR
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally

        End Try

        Return typCreditorCommsDetails

    End Function

    ''' <summary>
    ''' Instance overload. It rebuilds typCreditorCommsDetails from every row of the grid's bound
    ''' dataset, index for index, so entity i describes grid row i. It returns True whenever no
    ''' exception is raised. That includes an empty dataset and a FUNCTION_ERROR from
    ''' DatasetIsEmpty, because neither case is handled in the Select; only a thrown exception gives
    ''' False.
    ''' </summary>
    Public Function Populate_CreditorCommsDetails(ByVal grdDataGrid As LANTAVIAGrid.XtraDBGrid, ByRef typCreditorCommsDetails() As cls_CreditorCommsDetails, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Resets the ByRef array to zero length, so a caller whose grid has no rows receives
            ' an empty array rather than the array it passed in.
            ReDim typCreditorCommsDetails(-1)

            ' The grid must be bound to a DataSet, as SetGrid does, and its first table holds the
            ' rows.
            Dim dsDataset As DataSet = grdDataGrid.DataSource
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.FALSE
                    For i As Integer = 0 To dsDataset.Tables(0).Rows.Count - 1
                        With dsDataset.Tables(0).Rows(i)
                            ' The array grows by one slot per row, keeping its length equal to the
                            ' number of rows read so far.
                            ReDim Preserve typCreditorCommsDetails(i)
                            ' The shared overload maps row i. DBNull in the entity's telephone and
                            ' fax IDs has therefore already become 0 when the test below reads
                            ' them from the entity. The other four IDs are compared straight from
                            ' the row.
                            typCreditorCommsDetails(i) = Populate_CreditorCommsDetails(dsDataset, typConnection, i)
                            ' A row whose six type IDs are all zero is flagged deleted. This
                            ' covers the blank entry row appended by AddNewDeliveryLine and any
                            ' row whose entries the user has cleared.
                            ' GetSQL_SaveCreditorCommsDetails then emits a DELETE if the row has
                            ' an ID and nothing if it does not. The conditions are joined with
                            ' And, so all six values are read even when the first is non-zero.
                            If .Item("ExportMailingTypeID") = 0 _
                                    And .Item("DeliveryMethodID") = 0 _
                                    And .Item("EmailTypeID") = 0 _
                                    And .Item("AttachFileFormatTypeID") = 0 _
                                    And typCreditorCommsDetails(i).TelephoneTypeID = 0 _
                                    And typCreditorCommsDetails(i).FaxTypeID = 0 Then
                                typCreditorCommsDetails(i)._IsDeleted = True
                            End If
                        End With
                    Next
            End Select

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Runs the UPDATE from GetSQL_Update_CreditorCommsDetails for one stored entity, keyed on its
    ''' ID. When ExecSQL returns False, the connector's last exception goes to the error handler. A
    ''' thrown exception is reported as well, and both leave the result False.
    ''' </summary>
    Friend Shared Function UpdateCreditorCommsDetails(ByVal typCreditorCommsDetails As cls_CreditorCommsDetails, ByVal typConnection As IConnectionVars) As Boolean
        Dim bUpdated As Boolean = False
        Try
            Dim sSqlString As String = ""
            sSqlString = GetSQL_Update_CreditorCommsDetails(typCreditorCommsDetails, typConnection)
            bUpdated = typConnection.dbcConnector.ExecSQL(sSqlString)
            If Not bUpdated Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally
        End Try
        Return bUpdated
    End Function

    ''' <summary>
    ''' Same flow as UpdateCreditorCommsDetails but for a new row. The INSERT text comes from
    ''' GetSQL_Insert_CreditorCommsDetails, so a CreditorID of 0 or less is replaced by the entity's
    ''' _SQL_CreditorID text.
    ''' </summary>
    Friend Shared Function InsertCreditorCommsDetails(ByVal typCreditorCommsDetails As cls_CreditorCommsDetails, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSqlString As String = ""
            sSqlString = GetSQL_Insert_CreditorCommsDetails(typCreditorCommsDetails, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSqlString)
            If Not bResult Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally
        End Try
        Return bResult
    End Function


#Region " SQL Functions "

    ''' <summary>
    ''' Builds a single INSERT for the seven data columns. ID is not in the column list, so its
    ''' value is left to the database. The VALUES list must keep the same order as the column list.
    ''' Numbers are concatenated straight into the text; for example, DeliveryMethodID 7 adds ", 7".
    ''' </summary>
    Friend Shared Function GetSQL_Insert_CreditorCommsDetails _
                            (ByVal typCreditorCommsDetails As cls_CreditorCommsDetails _
                            , ByVal typConnection As IConnectionVars _
                            ) As String
        GetSQL_Insert_CreditorCommsDetails = ""
        Try
            With typCreditorCommsDetails
                GetSQL_Insert_CreditorCommsDetails = " INSERT INTO [CreditorCommsDetails] "
                GetSQL_Insert_CreditorCommsDetails &= " ( "
                GetSQL_Insert_CreditorCommsDetails &= "  [CreditorID] "
                GetSQL_Insert_CreditorCommsDetails &= ", [ExportMailingTypeID] "
                GetSQL_Insert_CreditorCommsDetails &= ", [DeliveryMethodID] "
                GetSQL_Insert_CreditorCommsDetails &= ", [EmailTypeID] "
                GetSQL_Insert_CreditorCommsDetails &= ", [AttachFileFormatTypeID] "
                GetSQL_Insert_CreditorCommsDetails &= ", [TelephoneTypeID] "
                GetSQL_Insert_CreditorCommsDetails &= ", [FaxTypeID] "
                GetSQL_Insert_CreditorCommsDetails &= " ) "
                GetSQL_Insert_CreditorCommsDetails &= " VALUES "
                GetSQL_Insert_CreditorCommsDetails &= " ( "
                ' A positive CreditorID is written as a number. Otherwise _SQL_CreditorID is
                ' placed in the VALUES list verbatim, so it must hold SQL text that yields the
                ' creditor's ID.
                If .CreditorID > 0 Then
                    GetSQL_Insert_CreditorCommsDetails &= "  " & .CreditorID
                Else
                    GetSQL_Insert_CreditorCommsDetails &= "  " & ._SQL_CreditorID
                End If

                GetSQL_Insert_CreditorCommsDetails &= ", " & .ExportMailingTypeID
                GetSQL_Insert_CreditorCommsDetails &= ", " & .DeliveryMethodID
                GetSQL_Insert_CreditorCommsDetails &= ", " & .EmailTypeID
                GetSQL_Insert_CreditorCommsDetails &= ", " & .AttachFileFormatTypeID
                GetSQL_Insert_CreditorCommsDetails &= ", " & .TelephoneTypeID
                GetSQL_Insert_CreditorCommsDetails &= ", " & .FaxTypeID
                GetSQL_Insert_CreditorCommsDetails &= " ) "
            End With
        Catch ex As Exception
            ' On failure, the partly built statement is replaced by an EXEC of LogCriticalError
            ' naming this method. The caller therefore still receives runnable text, and the
            ' exception also goes to the error handler.
            GetSQL_Insert_CreditorCommsDetails = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Builds one UPDATE that rewrites every data column, including CreditorID, for the row whose
    ''' [ID] equals the entity's ID. Unlike the INSERT there is no _SQL_CreditorID fallback, so
    ''' CreditorID is written as it stands. GetSQL_SaveCreditorCommsDetails chooses this statement
    ''' only when the ID is above 0.
    ''' </summary>
    Friend Shared Function GetSQL_Update_CreditorCommsDetails _
                            (ByVal typCreditorCommsDetails As cls_CreditorCommsDetails _
                            , ByVal typConnection As IConnectionVars _
                            ) As String
        GetSQL_Update_CreditorCommsDetails = ""
        Try
            With typCreditorCommsDetails
                GetSQL_Update_CreditorCommsDetails = " UPDATE [CreditorCommsDetails] "
                GetSQL_Update_CreditorCommsDetails &= " SET "
                GetSQL_Update_CreditorCommsDetails &= "  [CreditorID] = " & .CreditorID
                GetSQL_Update_CreditorCommsDetails &= ", [ExportMailingTypeID] = " & .ExportMailingTypeID
                GetSQL_Update_CreditorCommsDetails &= ", [DeliveryMethodID] = " & .DeliveryMethodID
                GetSQL_Update_CreditorCommsDetails &= ", [EmailTypeID] = " & .EmailTypeID
                GetSQL_Update_CreditorCommsDetails &= ", [AttachFileFormatTypeID] = " & .AttachFileFormatTypeID
                GetSQL_Update_CreditorCommsDetails &= ", [TelephoneTypeID] = " & .TelephoneTypeID
                GetSQL_Update_CreditorCommsDetails &= ", [FaxTypeID] = " & .FaxTypeID
                GetSQL_Update_CreditorCommsDetails &= " WHERE "
                GetSQL_Update_CreditorCommsDetails &= " [ID] "
                GetSQL_Update_CreditorCommsDetails &= " = "
                GetSQL_Update_CreditorCommsDetails &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_CreditorCommsDetails = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Builds a DELETE keyed on the entity's ID alone; no other property is read. SQL Server
    ''' accepts this DELETE form without FROM.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_CreditorCommsDetails _
                            (ByVal typCreditorCommsDetails As cls_CreditorCommsDetails _
                            , ByVal typConnection As IConnectionVars _
                            ) As String
        GetSQL_Delete_CreditorCommsDetails = ""
        Try
            GetSQL_Delete_CreditorCommsDetails = " DELETE [CreditorCommsDetails] "
            GetSQL_Delete_CreditorCommsDetails &= " WHERE "
            GetSQL_Delete_CreditorCommsDetails &= " [ID] = " & typCreditorCommsDetails.ID
        Catch ex As Exception
            GetSQL_Delete_CreditorCommsDetails = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Builds the SELECT used by the single-entity, dataset and grid readers. Each of the six type
    ''' IDs joins its own alias of [Param]. The joins are LEFT, so a row still comes back when an ID
    ''' is 0 or has no Param match, and its code column is then NULL. The output aliases are the
    ''' field names used by the grid columns, InitialiseDataset and Populate_CreditorCommsDetails,
    ''' so renaming one here means renaming it there too.
    ''' </summary>
    Friend Shared Function GetSQL_CreditorCommsDetails _
                            (ByVal sCondition As String _
                            , ByVal typConnection As IConnectionVars _
                            ) As String
        GetSQL_CreditorCommsDetails = ""
        Try
            GetSQL_CreditorCommsDetails = " SELECT "
            ' [ID] is qualified with the table name because every joined [Param] alias also has an
            ' ID column, which would make a bare [ID] ambiguous.
            GetSQL_CreditorCommsDetails &= "  [CreditorCommsDetails].[ID] "
            GetSQL_CreditorCommsDetails &= ", [CreditorID] "
            GetSQL_CreditorCommsDetails &= ", [ExportMailingTypeID] as [ExportMailingTypeID]"
            GetSQL_CreditorCommsDetails &= ", [Param_ExportMailing].[Code] as [ExportMailingType]"
            GetSQL_CreditorCommsDetails &= ", [DeliveryMethodID] as [DeliveryMethodID]"
            GetSQL_CreditorCommsDetails &= ", [Param_DeliveryMethod].[Code]  as [DeliveryMethod]"
            ' Only the delivery method brings its Description as well as its Code; that text fills
            ' the read-only description column of the grid.
            GetSQL_CreditorCommsDetails &= ", [Param_DeliveryMethod].[Description] as [DeliveryMethodDesc]"
            GetSQL_CreditorCommsDetails &= ", [EmailTypeID] as [EmailTypeID]"
            GetSQL_CreditorCommsDetails &= ", [Param_Email].[Code] as [EmailType]"
            GetSQL_CreditorCommsDetails &= ", [AttachFileFormatTypeID] as [AttachFileFormatTypeID]"
            GetSQL_CreditorCommsDetails &= ", [Param_AttachFileFormatType].[Code] as [AttachFileFormatType]"
            GetSQL_CreditorCommsDetails &= ", [TelephoneTypeID] as [TelephoneTypeID]"
            GetSQL_CreditorCommsDetails &= ", [Param_TelephoneType].[Code] as [TelephoneType]"
            GetSQL_CreditorCommsDetails &= ", [FaxTypeID] as [FaxTypeID]"
            GetSQL_CreditorCommsDetails &= ", [Param_FaxType].[Code] as [FaxType]"
            GetSQL_CreditorCommsDetails &= " FROM [CreditorCommsDetails] "
            GetSQL_CreditorCommsDetails &= " LEFT JOIN [Param] AS [Param_Email] ON [Param_Email].[ID] = [CreditorCommsDetails].[EmailTypeID] "
            GetSQL_CreditorCommsDetails &= " LEFT JOIN [Param] AS [Param_ExportMailing] ON [Param_ExportMailing].[ID] = [CreditorCommsDetails].[ExportMailingTypeID] "
            GetSQL_CreditorCommsDetails &= " LEFT JOIN [Param] AS [Param_DeliveryMethod] ON [Param_DeliveryMethod].[ID] = [CreditorCommsDetails].[DeliveryMethodID] "
            GetSQL_CreditorCommsDetails &= " LEFT JOIN [Param] AS [Param_AttachFileFormatType] ON [Param_AttachFileFormatType].[ID] = [CreditorCommsDetails].[AttachFileFormatTypeID] "
            GetSQL_CreditorCommsDetails &= " LEFT JOIN [Param] AS [Param_TelephoneType] ON [Param_TelephoneType].[ID] = [CreditorCommsDetails].[TelephoneTypeID] "
            GetSQL_CreditorCommsDetails &= " LEFT JOIN [Param] AS [Param_FaxType] ON [Param_FaxType].[ID] = [CreditorCommsDetails].[FaxTypeID] "
            ' sCondition is appended verbatim after the last join, whose text already ends with a
            ' space. It must be a complete clause such as "WHERE [CreditorID] = 5", and an empty
            ' string returns every row.
            GetSQL_CreditorCommsDetails &= sCondition

        Catch ex As Exception
            GetSQL_CreditorCommsDetails = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Same column list and joins as GetSQL_CreditorCommsDetails, but with TOP 1, so at most one
    ''' row comes back. When several rows match, which one is returned depends only on any ORDER BY
    ''' the caller puts in sCondition. Both SELECT builders must be changed together to keep their
    ''' columns alike.
    ''' </summary>
    Friend Shared Function GetSQL_CreditorCommsDetailsForInvoice _
                            (ByVal sCondition As String _
                            , ByVal typConnection As IConnectionVars _
                            ) As String
        GetSQL_CreditorCommsDetailsForInvoice = ""
        Try
            GetSQL_CreditorCommsDetailsForInvoice = " SELECT top 1"
            GetSQL_CreditorCommsDetailsForInvoice &= "  [CreditorCommsDetails].[ID] "
            GetSQL_CreditorCommsDetailsForInvoice &= ", [CreditorID] "
            GetSQL_CreditorCommsDetailsForInvoice &= ", [ExportMailingTypeID] as [ExportMailingTypeID]"
            GetSQL_CreditorCommsDetailsForInvoice &= ", [Param_ExportMailing].[Code] as [ExportMailingType]"
            GetSQL_CreditorCommsDetailsForInvoice &= ", [DeliveryMethodID] as [DeliveryMethodID]"
            GetSQL_CreditorCommsDetailsForInvoice &= ", [Param_DeliveryMethod].[Code]  as [DeliveryMethod]"
            GetSQL_CreditorCommsDetailsForInvoice &= ", [Param_DeliveryMethod].[Description] as [DeliveryMethodDesc]"
            GetSQL_CreditorCommsDetailsForInvoice &= ", [EmailTypeID] as [EmailTypeID]"
            GetSQL_CreditorCommsDetailsForInvoice &= ", [Param_Email].[Code] as [EmailType]"
            GetSQL_CreditorCommsDetailsForInvoice &= ", [AttachFileFormatTypeID] as [AttachFileFormatTypeID]"
            GetSQL_CreditorCommsDetailsForInvoice &= ", [Param_AttachFileFormatType].[Code] as [AttachFileFormatType]"
            GetSQL_CreditorCommsDetailsForInvoice &= ", [TelephoneTypeID] as [TelephoneTypeID]"
            GetSQL_CreditorCommsDetailsForInvoice &= ", [Param_TelephoneType].[Code] as [TelephoneType]"
            GetSQL_CreditorCommsDetailsForInvoice &= ", [FaxTypeID] as [FaxTypeID]"
            GetSQL_CreditorCommsDetailsForInvoice &= ", [Param_FaxType].[Code] as [FaxType]"
            GetSQL_CreditorCommsDetailsForInvoice &= " FROM [CreditorCommsDetails] "
            GetSQL_CreditorCommsDetailsForInvoice &= " LEFT JOIN [Param] AS [Param_Email] ON [Param_Email].[ID] = [CreditorCommsDetails].[EmailTypeID] "
            GetSQL_CreditorCommsDetailsForInvoice &= " LEFT JOIN [Param] AS [Param_ExportMailing] ON [Param_ExportMailing].[ID] = [CreditorCommsDetails].[ExportMailingTypeID] "
            GetSQL_CreditorCommsDetailsForInvoice &= " LEFT JOIN [Param] AS [Param_DeliveryMethod] ON [Param_DeliveryMethod].[ID] = [CreditorCommsDetails].[DeliveryMethodID] "
            GetSQL_CreditorCommsDetailsForInvoice &= " LEFT JOIN [Param] AS [Param_AttachFileFormatType] ON [Param_AttachFileFormatType].[ID] = [CreditorCommsDetails].[AttachFileFormatTypeID] "
            GetSQL_CreditorCommsDetailsForInvoice &= " LEFT JOIN [Param] AS [Param_TelephoneType] ON [Param_TelephoneType].[ID] = [CreditorCommsDetails].[TelephoneTypeID] "
            GetSQL_CreditorCommsDetailsForInvoice &= " LEFT JOIN [Param] AS [Param_FaxType] ON [Param_FaxType].[ID] = [CreditorCommsDetails].[FaxTypeID] "
            GetSQL_CreditorCommsDetailsForInvoice &= sCondition

        Catch ex As Exception
            GetSQL_CreditorCommsDetailsForInvoice = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Chooses the statement that brings the database in line with one entity. Deleted with an ID
    ''' above 0 gives a DELETE, and deleted with no ID gives an empty string. Not deleted with an ID
    ''' above 0 gives an UPDATE; otherwise an INSERT. Example: the blank entry row, flagged deleted
    ''' with ID 0, adds nothing, while an edited stored row with ID 42 gives an UPDATE ending in
    ''' "[ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_SaveCreditorCommsDetails(ByVal typTCreditorCommsDetails As cls_CreditorCommsDetails, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_SaveCreditorCommsDetails = ""
        Try
            With typTCreditorCommsDetails
                If ._IsDeleted Then
                    If .ID > 0 Then
                        GetSQL_SaveCreditorCommsDetails &= GetSQL_Delete_CreditorCommsDetails(typTCreditorCommsDetails, typConnection)
                    End If
                Else
                    If .ID > 0 Then 'Record exists or not
                        GetSQL_SaveCreditorCommsDetails &= GetSQL_Update_CreditorCommsDetails(typTCreditorCommsDetails, typConnection)
                    Else
                        GetSQL_SaveCreditorCommsDetails &= GetSQL_Insert_CreditorCommsDetails(typTCreditorCommsDetails, typConnection)
                    End If
                End If
            End With
        Catch ex As Exception
            GetSQL_SaveCreditorCommsDetails = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads one entity by primary key; a Long argument selects this overload. It builds the WHERE
    ''' on the qualified [CreditorCommsDetails].[ID] and hands it to the String overload, which runs
    ''' the query and maps the row.
    ''' </summary>
    Friend Shared Function GetCreditorCommsDetails _
                            (ByVal lCreditorCommsDetailsID As Long _
                            , ByVal typConnection As IConnectionVars _
                            ) As cls_CreditorCommsDetails
        ' Starts with a blank entity, so an exception before the lookup completes still returns an
        ' object.
        GetCreditorCommsDetails = New cls_CreditorCommsDetails
        Try
            GetCreditorCommsDetails = GetCreditorCommsDetails(" WHERE [CreditorCommsDetails].[ID] = " & lCreditorCommsDetailsID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Runs the full SELECT with the caller's clause and maps only row 0 through the shared
    ''' Populate_CreditorCommsDetails. With no match the caller gets the blank entity that Populate
    ''' creates; with several matches, only the first is kept.
    ''' </summary>
    Public Shared Function GetCreditorCommsDetails _
                            (ByVal sSearchClause As String _
                            , ByVal typConnection As IConnectionVars _
                            ) As cls_CreditorCommsDetails
        GetCreditorCommsDetails = New cls_CreditorCommsDetails
        Try
            Dim sSqlString As String = ""
            sSqlString = GetSQL_CreditorCommsDetails(sSearchClause, typConnection)
            GetCreditorCommsDetails = Populate_CreditorCommsDetails(typConnection.dbcConnector.GetDataSet(sSqlString), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw query result for one creditor, with the lookup codes already joined. It does
    ''' not map rows to entities, and unlike GetCreditorCommsDetails_Grid it adds no fallback schema
    ''' or defaults.
    ''' </summary>
    Public Shared Function GetCreditorCommsDetails_Dataset _
                            (ByVal lCreditorID As Long _
                            , ByVal typConnection As IConnectionVars _
                            ) As DataSet
        GetCreditorCommsDetails_Dataset = New DataSet
        Try
            Dim sSqlString As String = ""
            ' The clause has no leading space, but it still parses because the last LEFT JOIN text
            ' ends with one.
            sSqlString = GetSQL_CreditorCommsDetails("WHERE [CreditorID] = " & lCreditorID, typConnection)
            GetCreditorCommsDetails_Dataset = typConnection.dbcConnector.GetDataSet(sSqlString)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Like the String overload of GetCreditorCommsDetails, but through the TOP 1 query. It returns
    ''' the first row's entity, or the blank entity when nothing matches.
    ''' </summary>
    Public Shared Function GetCreditorCommsDetailsForInvoice _
                            (ByVal sSearchClause As String _
                            , ByVal typConnection As IConnectionVars _
                            ) As cls_CreditorCommsDetails
        GetCreditorCommsDetailsForInvoice = New cls_CreditorCommsDetails
        Try
            Dim sSqlString As String = ""
            sSqlString = GetSQL_CreditorCommsDetailsForInvoice(sSearchClause, typConnection)
            GetCreditorCommsDetailsForInvoice = Populate_CreditorCommsDetails(typConnection.dbcConnector.GetDataSet(sSqlString), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Runs when the grid opens a cell editor and does nothing in a read-only view. The six code
    ''' columns get the system browse colour, which marks the cells where the browse key opens a
    ''' parameter list. Every other column is set back to the window colour.
    ''' </summary>
    Private Sub gdvDelivery_ShownEditor(sender As Object, e As System.EventArgs)
        Try
            If _gdvGridView.OptionsBehavior.ReadOnly Then Return
            Select Case _gdvGridView.FocusedColumn.FieldName
                Case "ExportMailingType"
                    _gdvGridView.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
                Case "DeliveryMethod"
                    _gdvGridView.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
                Case "EmailType"
                    _gdvGridView.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
                Case "AttachFileFormatType"
                    _gdvGridView.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
                Case "TelephoneType"
                    _gdvGridView.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
                Case "FaxType"
                    _gdvGridView.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
                Case Else
                    _gdvGridView.ActiveEditor.BackColor = SystemColors.Window
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Sets up a grid once. If the grid already has a table style the Sub exits at once, so a
    ''' second call for the same grid neither overwrites the fields nor adds the event handlers
    ''' again. It defines thirteen columns: each code column is 100 wide and has a hidden ID partner
    ''' of width 0 that holds the Param ID.
    ''' </summary>
    Public Sub SetTableStyle(ByRef grdGrid As LANTAVIAGrid.XtraDBGrid, ByVal typConnection As IConnectionVars)
        Dim tsCreditorCommsDetails As LANTAVIAGrid.clsXtraDBGridTableStyle

        Try
            If grdGrid.TableStyles.Count > 0 Then Exit Sub

            ' These are stored before anything else, so the handlers hooked below find the grid,
            ' view and connection in place.
            _grdXtraGrid = grdGrid
            _gdvGridView = grdGrid.MainView
            _typConnection = typConnection

            tsCreditorCommsDetails = New LANTAVIAGrid.clsXtraDBGridTableStyle(grdGrid)

            Dim grdColExportMailingTypeID As New LANTAVIAGrid.DataGridTextColumn
            Dim grdColExportMailingType As New LANTAVIAGrid.DataGridTextColumn
            Dim grdColDeliveryMethodID As New LANTAVIAGrid.DataGridTextColumn
            Dim grdColDeliveryMethod As New LANTAVIAGrid.DataGridTextColumn
            Dim grdColDeliveryMethodDesc As New LANTAVIAGrid.DataGridTextColumn
            Dim grdColEmailTypeID As New LANTAVIAGrid.DataGridTextColumn
            Dim grdColEmailType As New LANTAVIAGrid.DataGridTextColumn
            Dim grdColAttachFileFormatTypeID As New LANTAVIAGrid.DataGridTextColumn
            Dim grdColAttachFileFormatType As New LANTAVIAGrid.DataGridTextColumn

            Dim grdColTelephoneTypeID As New LANTAVIAGrid.DataGridTextColumn
            Dim grdColTelephoneType As New LANTAVIAGrid.DataGridTextColumn
            Dim grdColFaxTypeID As New LANTAVIAGrid.DataGridTextColumn
            Dim grdColFaxType As New LANTAVIAGrid.DataGridTextColumn

            ' Width 0 hides the ID columns while keeping them in the style, so the handlers can
            ' still write Param IDs into them by index.
            gcmlFunction.SetGridCol(grdColExportMailingTypeID, "ExportMailingTypeID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(grdColExportMailingType, "ExportMailingType", "Type", 100, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(grdColDeliveryMethodID, "DeliveryMethodID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(grdColDeliveryMethod, "DeliveryMethod", "Method", 100, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(grdColDeliveryMethodDesc, "DeliveryMethodDesc", "Description", 100, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(grdColEmailTypeID, "EmailTypeID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(grdColEmailType, "EmailType", "Email Type", 100, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(grdColAttachFileFormatTypeID, "AttachFileFormatTypeID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(grdColAttachFileFormatType, "AttachFileFormatType", "File Type", 100, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(grdColTelephoneTypeID, "TelephoneTypeID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(grdColTelephoneType, "TelephoneType", "Telephone Type", 100, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(grdColFaxTypeID, "FaxTypeID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(grdColFaxType, "FaxType", "Fax Type", 100, HorizontalAlignment.Left, "", 1)

            ' MappingName matches the "Table" name that SetGrid binds as DataMember and that
            ' InitialiseDataset creates.
            tsCreditorCommsDetails.MappingName = "Table"
            tsCreditorCommsDetails.RowHeadersVisible = False
            tsCreditorCommsDetails.AllowSorting = True

            With tsCreditorCommsDetails
                .GridColumnStyles.Add(grdColExportMailingTypeID)
                .GridColumnStyles.Add(grdColExportMailingType)
                .GridColumnStyles.Add(grdColDeliveryMethodID)
                .GridColumnStyles.Add(grdColDeliveryMethod)
                .GridColumnStyles.Add(grdColDeliveryMethodDesc)
                .GridColumnStyles.Add(grdColEmailTypeID)
                .GridColumnStyles.Add(grdColEmailType)
                .GridColumnStyles.Add(grdColAttachFileFormatTypeID)
                .GridColumnStyles.Add(grdColAttachFileFormatType)
                .GridColumnStyles.Add(grdColTelephoneTypeID)
                .GridColumnStyles.Add(grdColTelephoneType)
                .GridColumnStyles.Add(grdColFaxTypeID)
                .GridColumnStyles.Add(grdColFaxType)
            End With

            ' The style is added before the ColIndex lookups below, so the field names are
            ' resolved against a grid that already carries these columns.
            grdGrid.TableStyles.Add(tsCreditorCommsDetails)

            With grdGrid
                _iExportMailingTypeIDColumnIndex = .ColIndex("ExportMailingTypeID")
                _iExportMailingTypeColumnIndex = .ColIndex("ExportMailingType")
                _iDeliveryMethodIDColumnIndex = .ColIndex("DeliveryMethodID")
                _iDeliveryMethodColumnIndex = .ColIndex("DeliveryMethod")
                _iDeliveryMethodDescColumnIndex = .ColIndex("DeliveryMethodDesc")
                _iEmailTypeIDColumnIndex = .ColIndex("EmailTypeID")
                _iEmailTypeColumnIndex = .ColIndex("EmailType")
                _iAttachFileFormatTypeIDColumnIndex = .ColIndex("AttachFileFormatTypeID")
                _iAttachFileFormatTypeColumnIndex = .ColIndex("AttachFileFormatType")

                _iTelephoneTypeIDColumnIndex = .ColIndex("TelephoneTypeID")
                _iTelephoneTypeColumnIndex = .ColIndex("TelephoneType")
                _iFaxTypeIDColumnIndex = .ColIndex("FaxTypeID")
                _iFaxTypeColumnIndex = .ColIndex("FaxType")

            End With

            ' These three handlers form the editing loop. ShownEditor colours the code cells,
            ' ProcessGridKey opens a browse list on the browse key, and CellValueChanged validates
            ' typed codes. The last two also call AddNewDeliveryLine.
            AddHandler DirectCast(grdGrid.MainView, LANTAVIAGrid.XtraDBGridView).ShownEditor, New EventHandler(AddressOf gdvDelivery_ShownEditor)

            AddHandler CType(grdGrid, DevExpress.XtraGrid.GridControl).ProcessGridKey, New KeyEventHandler(AddressOf gdvDelivery_ProcessGridKey)
            AddHandler DirectCast(grdGrid.MainView, LANTAVIAGrid.XtraDBGridView).CellValueChanged, AddressOf gdvDelivery_CellValueChanged
            ' Without the LANTAVIA_PAYMENTS_IN module, delivery method and email type cannot be
            ' typed into. In that case the export mailing type routines set the delivery method
            ' themselves from the PRINTED parameter.
            If Not clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.LANTAVIA_PAYMENTS_IN, _typConnection, False) Then
                grdColDeliveryMethod.ReadOnly = True
                grdColEmailType.ReadOnly = True

            End If
            ' The description is filled only from the chosen delivery method's Param record, so it
            ' is never typed into.
            grdColDeliveryMethodDesc.ReadOnly = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Builds an empty DataSet with one table named "Table" whose fifteen columns mirror the SELECT
    ''' aliases, with Int64 IDs and String codes. GetCreditorCommsDetails_Grid uses it when the
    ''' query fails, so the grid still binds to the field names its styles and handlers expect.
    ''' </summary>
    Private Shared Function InitialiseDataset(ByVal typConnection As IConnectionVars) As DataSet
        InitialiseDataset = New DataSet
        Dim dcColumn As DataColumn
        Dim dcColumns As DataColumnCollection

        InitialiseDataset.Tables.Add("Table")

        With InitialiseDataset.Tables(0)
            dcColumns = .Columns
            dcColumn = New DataColumn("ID", GetType(System.Int64))
            dcColumns.Add(dcColumn)
            dcColumn = New DataColumn("CreditorID", GetType(System.Int64))
            dcColumns.Add(dcColumn)
            dcColumn = New DataColumn("ExportMailingTypeID", GetType(System.Int64))
            dcColumns.Add(dcColumn)
            dcColumn = New DataColumn("ExportMailingType", GetType(System.String))
            dcColumns.Add(dcColumn)
            dcColumn = New DataColumn("DeliveryMethodID", GetType(System.Int64))
            dcColumns.Add(dcColumn)
            dcColumn = New DataColumn("DeliveryMethod", GetType(System.String))
            dcColumns.Add(dcColumn)
            dcColumn = New DataColumn("DeliveryMethodDesc", GetType(System.String))
            dcColumns.Add(dcColumn)
            dcColumn = New DataColumn("EmailTypeID", GetType(System.Int64))
            dcColumns.Add(dcColumn)
            dcColumn = New DataColumn("EmailType", GetType(System.String))
            dcColumns.Add(dcColumn)
            dcColumn = New DataColumn("AttachFileFormatTypeID", GetType(System.Int64))
            dcColumns.Add(dcColumn)
            dcColumn = New DataColumn("AttachFileFormatType", GetType(System.String))
            dcColumns.Add(dcColumn)
            dcColumn = New DataColumn("TelephoneTypeID", GetType(System.Int64))
            dcColumns.Add(dcColumn)
            dcColumn = New DataColumn("TelephoneType", GetType(System.String))
            dcColumns.Add(dcColumn)
            dcColumn = New DataColumn("FaxTypeID", GetType(System.Int64))
            dcColumns.Add(dcColumn)
            dcColumn = New DataColumn("FaxType", GetType(System.String))
            dcColumns.Add(dcColumn)

        End With
    End Function
    ''' <summary>
    ''' Loads one creditor's rows for the editing grid. A FUNCTION_ERROR from DatasetIsEmpty swaps
    ''' in the empty schema from InitialiseDataset. gcmlFunction.SetDefault is then applied to
    ''' whichever dataset is kept.
    ''' </summary>
    Public Shared Function GetCreditorCommsDetails_Grid _
                            (ByVal lCreditorID As Long _
                            , ByVal typConnection As IConnectionVars _
                            ) As DataSet
        GetCreditorCommsDetails_Grid = New DataSet
        Try
            Dim sSqlString As String = ""
            sSqlString = GetSQL_CreditorCommsDetails(" WHERE " & " [CreditorID] = " & lCreditorID, typConnection)
            GetCreditorCommsDetails_Grid = typConnection.dbcConnector.GetDataSet(sSqlString)
            ' Only the error case is replaced. A valid result with no rows (TRUE_) is kept as
            ' GetDataSet returned it.
            If typConnection.dbcConnector.DatasetIsEmpty(GetCreditorCommsDetails_Grid) = LANTAVIA.Enums.TrueFalseErrorType.FUNCTION_ERROR Then
                GetCreditorCommsDetails_Grid = InitialiseDataset(typConnection)
            End If
            gcmlFunction.SetDefault(GetCreditorCommsDetails_Grid, "")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Binds the grid to the creditor's rows, points it at the "Table" member and appends a blank
    ''' entry line, so a row is ready to type into.
    ''' </summary>
    Public Shared Sub SetGrid(ByRef grdDelivery As LANTAVIAGrid.XtraDBGrid, ByVal lCreditorID As Long, ByVal typConnection As IConnectionVars)
        Try
            With grdDelivery
                .DataSource = GetCreditorCommsDetails_Grid(lCreditorID, typConnection)
                .DataMember = "Table"
                AddNewDeliveryLine(typConnection, grdDelivery)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Appends a blank entry row at the bottom when the table has no rows, or when the last row's
    ''' ExportMailingTypeID is anything but 0. OrElse matters here: the right side indexes
    ''' Rows(Count - 1), which would fail on an empty table. Example: the last row has
    ''' ExportMailingTypeID 12, the text "12" differs from "0", and a new row is added. While the
    ''' last row's ID reads 0, later calls add nothing.
    ''' </summary>
    Public Shared Sub AddNewDeliveryLine(ByVal typConnection As IConnectionVars, ByVal grdDelivery As LANTAVIAGrid.XtraDBGrid)
        Try
            Dim _dtlLast As DataRow
            Dim _dsData As DataSet

            _dsData = grdDelivery.DataSource
            If typConnection.dbcConnector.DatasetIsEmpty(_dsData) = LANTAVIA.Enums.TrueFalseErrorType.TRUE_ OrElse
                    _dsData.Tables(0).Rows(_dsData.Tables(0).Rows.Count - 1)("ExportMailingTypeID").ToString <> "0" Then
                _dtlLast = _dsData.Tables(0).NewRow
                _dsData.Tables(0).Rows.Add(_dtlLast)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally
        End Try
    End Sub

#Region "Grid Functions"
    ''' <summary>
    ''' Central validation after a cell edit. _bIsLoading is set before dispatch because the
    ''' *_ValueChanged routines write to other cells of the row. The active editor is closed first,
    ''' so its value is committed before it is read by index. The flag is cleared both on success
    ''' and in the catch; otherwise every later edit would be ignored.
    ''' </summary>
    Private Sub gdvDelivery_CellValueChanged(sender As Object, e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs)
        Try
            If _bIsLoading Or _grdXtraGrid.DataSource Is Nothing Then Return
            _bIsLoading = True
            If _gdvGridView.ActiveEditor IsNot Nothing Then
                _gdvGridView.CloseEditor()
            End If
            ' Dispatch is by FieldName, so only the six visible code columns start a lookup. Edits
            ' reaching ID or description columns fall through to AddNewDeliveryLine alone.
            Select Case e.Column.FieldName
                Case "ExportMailingType"
                    colExportMailingType_ValueChanged(sender, New EventArgs)
                Case "DeliveryMethod"
                    colDeliveryMethod_ValueChanged(sender, New EventArgs)
                Case "EmailType"
                    colEmailType_ValueChanged(sender, New EventArgs)
                Case "AttachFileFormatType"
                    colAttachFileFormatType_ValueChanged(sender, New EventArgs)
                Case "TelephoneType"
                    colTelephoneType_ValueChanged(sender, New EventArgs)
                Case "FaxType"
                    colFaxType_ValueChanged(sender, New EventArgs)
            End Select
            ' Runs after the lookup, so filling in the blank row's export mailing type makes a
            ' fresh blank row appear beneath it.
            AddNewDeliveryLine(_typConnection, _grdXtraGrid)
            _bIsLoading = False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            _bIsLoading = False
        End Try
    End Sub
    ''' <summary>
    ''' Key hook for the grid, which acts only when the view is editable and not read-only. On the
    ''' browse key the event is marked handled, so the grid does not act on the key too, and the
    ''' focused column's *_Keydown routine opens a parameter list. AddNewDeliveryLine then runs for
    ''' every key that passes the first check, not only the browse key.
    ''' </summary>
    Private Sub gdvDelivery_ProcessGridKey(sender As Object, e As System.Windows.Forms.KeyEventArgs)
        Try
            If Not _gdvGridView.OptionsBehavior.Editable Or _gdvGridView.OptionsBehavior.ReadOnly Then Exit Sub

            If gcmlFunction.IsBrowseKeyPressed(e) Then
                e.Handled = True
                Select Case _gdvGridView.FocusedColumn.FieldName
                    Case "ExportMailingType"
                        Call colExportMailingType_Keydown(sender, e)
                    Case "DeliveryMethod"
                        Call colDeliveryMethod_Keydown(sender, e)
                    Case "EmailType"
                        Call colEmailType_Keydown(sender, e)
                    Case "AttachFileFormatType"
                        Call colAttachFileFormatType_Keydown(sender, e)
                    Case "TelephoneType"
                        Call colTelephoneType_Keydown(sender, e)
                    Case "FaxType"
                        Call colFaxType_Keydown(sender, e)
                End Select
            End If
            AddNewDeliveryLine(_typConnection, _grdXtraGrid)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Browse path for the export mailing type. BrowseParameter fills lParamID and puts the chosen
    ''' code into the textbox, and only a positive ID is written back. The dependent defaults then
    ''' follow as in colExportMailingType_ValueChanged: a PRINTED delivery method when the
    ''' LANTAVIA_PAYMENTS_IN module is absent, and the attachment file type when only one exists.
    ''' </summary>
    Private Sub colExportMailingType_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            Dim lParamID As Long
            If gcmlFunction.IsBrowseKeyPressed(e) Then
                Dim txtBrowse As New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
                _typConnection.prmParameters.BrowseParameter("EXPORT_MAILING_TYPE", txtBrowse, Nothing, lParamID, "", Nothing)
                If lParamID > 0 Then
                    ' CurrentRowIndex is the focused row, so the values land in the row where the
                    ' browse key was pressed.
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iExportMailingTypeIDColumnIndex) = lParamID
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iExportMailingTypeColumnIndex) = txtBrowse.Text
                    If Not clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.LANTAVIA_PAYMENTS_IN, _typConnection, False) Then
                        Dim sValue As String = ""
                        Dim lParamType As Long
                        Dim typParamClass As LANTAVIA.Entities.cls_Param

                        sValue = "PRINTED"
                        ' The delivery method is set only when the search for PRINTED finds
                        ' exactly one record; no match or several matches leave the delivery
                        ' columns as they were.
                        If _typConnection.prmParameters.SearchParamID("DELIVERY_METHOD", 3, sValue, lParamType, Nothing) = LANTAVIA.Enums.RecordsFound.ONE_RECORD Then
                            typParamClass = _typConnection.prmParameters.GetParamClass("DELIVERY_METHOD", lParamType)
                            _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lParamType
                            _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = typParamClass.Code
                            _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typParamClass.Description
                        End If
                    End If

                    Dim dsData As DataSet
                    ' When the EMAIL_ATTACH_FILE_TYPE list holds a single row, that row becomes
                    ' the attachment type. With two or more rows, the columns are left for the
                    ' user.
                    dsData = _typConnection.prmParameters.GetParamDataset("EMAIL_ATTACH_FILE_TYPE", True, False)
                    With CType(_grdXtraGrid.TableStyles(0).GridColumnStyles(_iAttachFileFormatTypeColumnIndex), LANTAVIAGrid.DataGridTextColumn)
                        If dsData.Tables(0).Rows.Count = 1 Then
                            _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = dsData.Tables(0).Rows(0)("ID")
                            _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex) = dsData.Tables(0).Rows(0)("Code")
                        End If
                    End With
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Validates a typed export mailing type. The row's ID is reset to 0 first, so a code that
    ''' cannot be resolved leaves no old ID behind. Without the LANTAVIA_PAYMENTS_IN module the
    ''' delivery columns are cleared as well. Then a single exact match replaces the typed text with
    ''' the Param Code and ID; anything else opens the browse list seeded with the typed text.
    ''' </summary>
    Private Sub colExportMailingType_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim sValue As String = "", lParamType As Long, typParamClass As LANTAVIA.Entities.cls_Param, lParamID As Long
            Dim txtBrowse As New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
            With txtBrowse
                _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iExportMailingTypeIDColumnIndex) = 0
                sValue = _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iExportMailingTypeColumnIndex).ToString
                If Not clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.LANTAVIA_PAYMENTS_IN, _typConnection, False) Then
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = 0
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = ""
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = ""
                End If
                ' Leaving here keeps the cleared state; the attachment default below is not
                ' applied to an emptied cell.
                If sValue.Trim = "" Then Exit Sub
                If _typConnection.prmParameters.SearchParamID("EXPORT_MAILING_TYPE", 3, sValue, lParamType, Nothing) = LANTAVIA.Enums.RecordsFound.ONE_RECORD Then
                    typParamClass = _typConnection.prmParameters.GetParamClass("EXPORT_MAILING_TYPE", lParamType)
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iExportMailingTypeIDColumnIndex) = lParamType
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iExportMailingTypeColumnIndex) = typParamClass.Code
                    If Not clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.LANTAVIA_PAYMENTS_IN, _typConnection, False) Then
                        sValue = "PRINTED"
                        If _typConnection.prmParameters.SearchParamID("DELIVERY_METHOD", 3, sValue, lParamType, Nothing) = LANTAVIA.Enums.RecordsFound.ONE_RECORD Then
                            typParamClass = _typConnection.prmParameters.GetParamClass("DELIVERY_METHOD", lParamType)
                            _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lParamType
                            _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = typParamClass.Code
                            _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typParamClass.Description
                        End If
                    End If
                Else
                    ' No single match: the browse opens seeded with sValue. Only a positive
                    ' lParamID writes back; otherwise the typed text stays with ID 0.
                    _typConnection.prmParameters.BrowseParameter("EXPORT_MAILING_TYPE", txtBrowse, Nothing, lParamID, sValue, Nothing)
                    If lParamID > 0 Then
                        _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iExportMailingTypeIDColumnIndex) = lParamID
                        _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iExportMailingTypeColumnIndex) = .Text
                        If Not clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.LANTAVIA_PAYMENTS_IN, _typConnection, False) Then
                            ' ADDED 05/08/2019 SO THAT WHEN NEW TYPE OF RECORD IS INSERTED THE DELIVERY METHOD IS ALSO STORED AS PRINTED
                            sValue = "PRINTED"
                            If _typConnection.prmParameters.SearchParamID("DELIVERY_METHOD", 3, sValue, lParamType, Nothing) = LANTAVIA.Enums.RecordsFound.ONE_RECORD Then
                                typParamClass = _typConnection.prmParameters.GetParamClass("DELIVERY_METHOD", lParamType)
                                _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lParamType
                                _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = typParamClass.Code
                                _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typParamClass.Description
                            End If
                        End If
                    End If
                End If
                ' Reached on every non-empty path, whether or not a type was resolved. A single
                ' attachment file type is therefore filled in even when the mailing type stayed at
                ' ID 0.
                Dim dsData As DataSet
                dsData = _typConnection.prmParameters.GetParamDataset("EMAIL_ATTACH_FILE_TYPE", True, False)

                If dsData.Tables(0).Rows.Count = 1 Then
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = dsData.Tables(0).Rows(0)("ID")
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex) = dsData.Tables(0).Rows(0)("Code")
                End If

            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Browse path for the delivery method, active only with the LANTAVIA_PAYMENTS_IN module. The
    ''' code and ID come from the browse result, and the chosen Param record supplies the
    ''' description column.
    ''' </summary>
    Private Sub colDeliveryMethod_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            If Not clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.LANTAVIA_PAYMENTS_IN, _typConnection, False) Then Exit Sub
            Dim lParamID As Long

            If gcmlFunction.IsBrowseKeyPressed(e) Then
                Dim txtBrowse As New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
                Dim typParamClass As LANTAVIA.Entities.cls_Param
                _typConnection.prmParameters.BrowseParameter("DELIVERY_METHOD", txtBrowse, Nothing, lParamID, "", Nothing)
                typParamClass = _typConnection.prmParameters.GetParamClass("DELIVERY_METHOD", lParamID)
                If lParamID > 0 Then
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lParamID
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = txtBrowse.Text
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typParamClass.Description
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Validates a typed delivery method. ID and description are cleared first; then a single exact
    ''' match, or else a browse choice, fills ID, code and description. Text that resolves to
    ''' nothing stays in the cell with ID 0 and an empty description.
    ''' </summary>
    Private Sub colDeliveryMethod_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim sValue As String = "", lParamType As Long, typParamClass As LANTAVIA.Entities.cls_Param, lParamID As Long
            Dim txtBrowse As New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
            With txtBrowse
                _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = 0
                _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = ""
                sValue = _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex).ToString
                If sValue.Trim = "" Then Exit Sub
                If _typConnection.prmParameters.SearchParamID("DELIVERY_METHOD", 3, sValue, lParamType, Nothing) = LANTAVIA.Enums.RecordsFound.ONE_RECORD Then
                    typParamClass = _typConnection.prmParameters.GetParamClass("DELIVERY_METHOD", lParamType)
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lParamType
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = typParamClass.Code
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typParamClass.Description
                Else
                    _typConnection.prmParameters.BrowseParameter("DELIVERY_METHOD", txtBrowse, Nothing, lParamID, sValue, Nothing)
                    typParamClass = _typConnection.prmParameters.GetParamClass("DELIVERY_METHOD", lParamID)
                    If lParamID > 0 Then
                        _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lParamID
                        _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = .Text
                        _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typParamClass.Description
                    End If
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Browse path for the email type, active only with the LANTAVIA_PAYMENTS_IN module. A positive
    ''' ID from the EMAIL_TYPE list writes the ID and code to the current row.
    ''' </summary>
    Private Sub colEmailType_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            If Not clsModulesInstalled.IsModuleInst(LANTAVIA.Enums.enumLANTAVIAModules.LANTAVIA_PAYMENTS_IN, _typConnection, False) Then Exit Sub
            Dim lParamID As Long
            If gcmlFunction.IsBrowseKeyPressed(e) Then
                Dim txtBrowse As New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
                _typConnection.prmParameters.BrowseParameter("EMAIL_TYPE", txtBrowse, Nothing, lParamID, "", Nothing)
                If lParamID > 0 Then
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = lParamID
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iEmailTypeColumnIndex) = txtBrowse.Text
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Same reset, exact-match and browse-fallback sequence as the other code columns, against the
    ''' EMAIL_TYPE list. No other column depends on this one.
    ''' </summary>
    Private Sub colEmailType_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim sValue As String = "", lParamType As Long, typParamClass As LANTAVIA.Entities.cls_Param, lParamID As Long
            Dim txtBrowse As New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
            With txtBrowse
                _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = 0
                sValue = _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iEmailTypeColumnIndex).ToString
                If sValue.Trim = "" Then Exit Sub
                If _typConnection.prmParameters.SearchParamID("EMAIL_TYPE", 3, sValue, lParamType, Nothing) = LANTAVIA.Enums.RecordsFound.ONE_RECORD Then
                    typParamClass = _typConnection.prmParameters.GetParamClass("EMAIL_TYPE", lParamType)
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = lParamType
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iEmailTypeColumnIndex) = typParamClass.Code
                Else
                    _typConnection.prmParameters.BrowseParameter("EMAIL_TYPE", txtBrowse, Nothing, lParamID, sValue, Nothing)
                    If lParamID > 0 Then
                        _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = lParamID
                        _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iEmailTypeColumnIndex) = .Text
                    End If
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Browse path for the attachment file type over the EMAIL_ATTACH_FILE_TYPE list; no module
    ''' check applies to it.
    ''' </summary>
    Private Sub colAttachFileFormatType_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            Dim lParamID As Long
            If gcmlFunction.IsBrowseKeyPressed(e) Then
                Dim txtBrowse As New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
                _typConnection.prmParameters.BrowseParameter("EMAIL_ATTACH_FILE_TYPE", txtBrowse, Nothing, lParamID, "", Nothing)
                If lParamID > 0 Then
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = lParamID
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex) = txtBrowse.Text
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Validates a typed attachment file type against EMAIL_ATTACH_FILE_TYPE in the usual order:
    ''' clear the ID, stop on empty text, accept a single exact match, otherwise browse seeded with
    ''' the text.
    ''' </summary>
    Private Sub colAttachFileFormatType_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim sValue As String = "", lParamType As Long, typParamClass As LANTAVIA.Entities.cls_Param, lParamID As Long
            Dim txtBrowse As New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
            With txtBrowse
                _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = 0
                sValue = _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex).ToString
                If sValue.Trim = "" Then Exit Sub
                If _typConnection.prmParameters.SearchParamID("EMAIL_ATTACH_FILE_TYPE", 3, sValue, lParamType, Nothing) = LANTAVIA.Enums.RecordsFound.ONE_RECORD Then
                    typParamClass = _typConnection.prmParameters.GetParamClass("EMAIL_ATTACH_FILE_TYPE", lParamType)
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = lParamType
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex) = typParamClass.Code
                Else
                    _typConnection.prmParameters.BrowseParameter("EMAIL_ATTACH_FILE_TYPE", txtBrowse, Nothing, lParamID, sValue, Nothing)
                    If lParamID > 0 Then
                        _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = lParamID
                        _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex) = .Text
                    End If
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Telephone and fax types are both chosen from the TELEPHONE_TYPE parameter list. The INNERSQL
    ''' filter FlagField1 = 0 is passed to this browse, while the fax routines pass FlagField1 = 1.
    ''' </summary>
    Private Sub colTelephoneType_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try

            Dim lParamID As Long
            If gcmlFunction.IsBrowseKeyPressed(e) Then
                Dim txtBrowse As New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
                Dim hshOptionalFilters As New Hashtable
                hshOptionalFilters("INNERSQL") = "FlagField1 = 0"
                _typConnection.prmParameters.BrowseParameter("TELEPHONE_TYPE", txtBrowse, Nothing, lParamID, "", hshOptionalFilters)
                If lParamID > 0 Then
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iTelephoneTypeIDColumnIndex) = lParamID
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iTelephoneTypeColumnIndex) = txtBrowse.Text
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' The FlagField1 = 0 filter is passed to both SearchParamID and BrowseParameter. The ID is
    ''' cleared first, so a code left unresolved is saved as telephone type 0.
    ''' </summary>
    Private Sub colTelephoneType_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim sValue As String = "", lParamType As Long, typParamClass As LANTAVIA.Entities.cls_Param, lParamID As Long
            Dim txtBrowse As New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
            With txtBrowse
                Dim hshOptionalFilters As New Hashtable
                hshOptionalFilters("INNERSQL") = "FlagField1 = 0"
                _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iTelephoneTypeIDColumnIndex) = 0
                sValue = _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iTelephoneTypeColumnIndex).ToString
                If sValue.Trim = "" Then Exit Sub
                If _typConnection.prmParameters.SearchParamID("TELEPHONE_TYPE", 3, sValue, lParamType, hshOptionalFilters) = LANTAVIA.Enums.RecordsFound.ONE_RECORD Then
                    typParamClass = _typConnection.prmParameters.GetParamClass("TELEPHONE_TYPE", lParamType)
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iTelephoneTypeIDColumnIndex) = lParamType
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iTelephoneTypeColumnIndex) = typParamClass.Code
                Else
                    _typConnection.prmParameters.BrowseParameter("TELEPHONE_TYPE", txtBrowse, Nothing, lParamID, sValue, hshOptionalFilters)
                    If lParamID > 0 Then
                        _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iTelephoneTypeIDColumnIndex) = lParamID
                        _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iTelephoneTypeColumnIndex) = .Text
                    End If
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Fax counterpart of colTelephoneType_Keydown: the same TELEPHONE_TYPE list with FlagField1 =
    ''' 1, writing to the fax ID and code columns.
    ''' </summary>
    Private Sub colFaxType_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try

            Dim lParamID As Long
            If gcmlFunction.IsBrowseKeyPressed(e) Then
                Dim txtBrowse As New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
                Dim hshOptionalFilters As New Hashtable
                hshOptionalFilters("INNERSQL") = "FlagField1 = " & "1"
                _typConnection.prmParameters.BrowseParameter("TELEPHONE_TYPE", txtBrowse, Nothing, lParamID, "", hshOptionalFilters)
                If lParamID > 0 Then
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iFaxTypeIDColumnIndex) = lParamID
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iFaxTypeColumnIndex) = txtBrowse.Text
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Validates a typed fax type the same way as colTelephoneType_ValueChanged, with the
    ''' FlagField1 = 1 filter and the fax columns. Because the ID is cleared first, an unresolved
    ''' code is saved as fax type 0.
    ''' </summary>
    Private Sub colFaxType_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim sValue As String = "", lParamType As Long, typParamClass As LANTAVIA.Entities.cls_Param, lParamID As Long
            Dim txtBrowse As New LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced
            With txtBrowse
                Dim hshOptionalFilters As New Hashtable
                hshOptionalFilters("INNERSQL") = "FlagField1 = " & "1"
                _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iFaxTypeIDColumnIndex) = 0
                sValue = _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iFaxTypeColumnIndex).ToString
                If sValue.Trim = "" Then Exit Sub
                If _typConnection.prmParameters.SearchParamID("TELEPHONE_TYPE", 3, sValue, lParamType, hshOptionalFilters) = LANTAVIA.Enums.RecordsFound.ONE_RECORD Then
                    typParamClass = _typConnection.prmParameters.GetParamClass("TELEPHONE_TYPE", lParamType)
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iFaxTypeIDColumnIndex) = lParamType
                    _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iFaxTypeColumnIndex) = typParamClass.Code
                Else
                    _typConnection.prmParameters.BrowseParameter("TELEPHONE_TYPE", txtBrowse, Nothing, lParamID, sValue, hshOptionalFilters)
                    If lParamID > 0 Then
                        _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iFaxTypeIDColumnIndex) = lParamID
                        _grdXtraGrid.Item(_grdXtraGrid.CurrentRowIndex, _iFaxTypeColumnIndex) = .Text
                    End If
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
#End Region


End Class
