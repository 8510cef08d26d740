' Maps rows of the TMS_ConsignmentBookingReferences table to cls_TMS_ConsignmentBookingReference
' objects and writes objects back, by building SQL text and running it through the dbcConnector
' carried on the passed clsConnectionVars. Reads go from the private SELECT builder, with a
' caller-supplied clause appended, through GetDataSet into
' Populate_TMS_ConsignmentBookingReferenceList. The Get methods then return either the whole list
' or its first item. Inserts and updates each wrap one generated statement in a transaction of
' their own: begin, execute, commit, and roll back if any step fails. Exceptions caught in each
' method go to chlHandler.Err_Handler, and the method returns a default value instead of
' rethrowing.
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Groups functions for <see cref="cls_TMS_ConsignmentBookingReference"></see> items.
''' </summary>
Public Class clsTMS_ConsignmentBookingReference

#Region "Select"

    ''' <summary>
    ''' Converts the first table of a dataset into objects. DatasetIsEmpty gives a three-way answer:
    ''' Error reports the connector's stored exception and returns the empty list, True (no rows)
    ''' returns the empty list, and False walks every row. A failed cast partway through is caught
    ''' below, so the list returned then holds only the rows read before the bad one.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentBookingReferenceList(dtsDataset As DataSet, typConnection As clsConnectionVars) As List(Of cls_TMS_ConsignmentBookingReference)

        Dim lstReturn As New List(Of cls_TMS_ConsignmentBookingReference)
        Dim returnValue As TrueFalseErrorType

        Try
            returnValue = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case returnValue
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    For Each seqRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typTMS_ConsignmentBookingReference As New cls_TMS_ConsignmentBookingReference

                        typTMS_ConsignmentBookingReference.ID = CType(seqRow("ID"), Long)
                        typTMS_ConsignmentBookingReference.ConsignmentID = CType(seqRow("ConsignmentID"), Long)
                        ' DBNull.ToString yields an empty string, so a null BookingReference
                        ' becomes "" rather than failing.
                        typTMS_ConsignmentBookingReference.BookingReference = seqRow("BookingReference").ToString()
                        ' LastUpdated is the only column checked for DBNull; when it is null, the
                        ' property keeps whatever the new object starts with. A DBNull in ID,
                        ' ConsignmentID or LastUserID makes CType throw, which ends the loop in
                        ' the Catch.
                        If Not IsDBNull(seqRow("LastUpdated")) Then typTMS_ConsignmentBookingReference.LastUpdated = CType(seqRow("LastUpdated"), Date)
                        typTMS_ConsignmentBookingReference.LastUserID = CType(seqRow("LastUserID"), Long)

                        lstReturn.Add(typTMS_ConsignmentBookingReference)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return lstReturn

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Saves an existing row, matched by its ID, inside its own transaction. Returns True only when
    ''' both the execute and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateTMS_ConsignmentBookingReference(typTMS_ConsignmentBookingReference As cls_TMS_ConsignmentBookingReference, typConnection As clsConnectionVars) As Boolean

        Dim blnReturn As Boolean = False

        Try
            Dim strCommand As String = ""

            typConnection.dbcConnector.BeginTransaction()

            strCommand = GetSQL_Update_TMS_BookingReference(typTMS_ConsignmentBookingReference, typConnection)
            blnReturn = typConnection.dbcConnector.ExecTransaction(strCommand)
            ' Commit is attempted only after a successful execute; a failed commit sets blnReturn
            ' to False, so the rollback below runs as well.
            If blnReturn Then blnReturn = typConnection.dbcConnector.CommitTransaction()

            ' Reached with False when either execution or commit failed; the reported exception is
            ' the one the connector has stored.
            If Not blnReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            ' An exception from the SQL builder or the connector also rolls back, so the
            ' transaction begun above is not left open.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return blnReturn

    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Adds a new row in its own transaction, following the same begin, execute, commit or rollback
    ''' sequence as the update. ID is not in the generated column list, so the object's ID is
    ''' neither sent nor filled in after the insert.
    ''' </summary>
    Public Shared Function InsertTMS_ConsignmentBookingReference(typTMS_ConsignmentBookingReference As cls_TMS_ConsignmentBookingReference, typConnection As clsConnectionVars) As Boolean

        Dim blnReturn As Boolean = False

        Try
            Dim strCommand As String = ""

            typConnection.dbcConnector.BeginTransaction()

            strCommand = GetSQL_Insert_TMS_ConsignmentBookingReference(typTMS_ConsignmentBookingReference, typConnection)
            blnReturn = typConnection.dbcConnector.ExecTransaction(strCommand)
            If blnReturn Then blnReturn = typConnection.dbcConnector.CommitTransaction()

            If Not blnReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' This path clears the connector's stored exception after reporting it; the update
                ' path does not.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return blnReturn

    End Function

#End Region

#Region "Delete"

#End Region

#Region "SQL"

#Region "Insert"

    ''' <summary>
    ''' Builds the INSERT text from the object's properties. Numeric values are concatenated
    ''' directly, while the string and date pass through the connector's Str2SQL and Date2SQL. For
    ''' example, ConsignmentID 12 and LastUserID 3 give VALUES ( 12, &lt;Str2SQL of the
    ''' reference&gt;, &lt;Date2SQL of the date&gt;, 3 ).
    ''' </summary>
    Private Shared Function GetSQL_Insert_TMS_ConsignmentBookingReference(typTMS_ConsignmentBookingReference As cls_TMS_ConsignmentBookingReference, typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""

        Try
            With typTMS_ConsignmentBookingReference
                strReturn = " INSERT INTO [TMS_ConsignmentBookingReferences] "
                strReturn &= " ( "
                strReturn &= "  [ConsignmentID] "
                strReturn &= ", [BookingReference] "
                strReturn &= ", [LastUpdated] "
                strReturn &= ", [LastUserID] "
                strReturn &= " ) "
                strReturn &= " VALUES "
                strReturn &= " ( "
                strReturn &= "  " & .ConsignmentID
                strReturn &= ", " & typConnection.dbcConnector.Str2SQL(.BookingReference)
                strReturn &= ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                strReturn &= ", " & .LastUserID
                strReturn &= " ) "
            End With
        Catch ex As Exception
            ' On failure, the returned text is an EXEC of LogCriticalError naming this method. The
            ' caller therefore still executes a statement rather than an empty string.
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return strReturn

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Overwrites all four data columns of the row chosen by ID alone. For example, ID 7 with
    ''' ConsignmentID 12 yields SET [ConsignmentID] = 12, ... WHERE [ID] = 7.
    ''' </summary>
    Private Shared Function GetSQL_Update_TMS_BookingReference(typTMS_ConsignmentBookingReference As cls_TMS_ConsignmentBookingReference, typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""

        Try
            With typTMS_ConsignmentBookingReference
                strReturn = " UPDATE [TMS_ConsignmentBookingReferences] "
                strReturn &= " SET "
                strReturn &= "  [ConsignmentID] = " & .ConsignmentID
                strReturn &= ", [BookingReference] = " & typConnection.dbcConnector.Str2SQL(.BookingReference)
                strReturn &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                strReturn &= ", [LastUserID] = " & .LastUserID
                strReturn &= " WHERE "
                strReturn &= " [ID] "
                strReturn &= " = "
                strReturn &= .ID
            End With
        Catch ex As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strReturn

    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Builds a DELETE keyed only on the object's ID; the other properties are ignored.
    ''' </summary>
    Private Shared Function GetSQL_Delete_TMS_ConsignmentBookingReference(typTMS_ConsignmentBookingReference As cls_TMS_ConsignmentBookingReference, typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""

        Try
            strReturn = " DELETE [TMS_ConsignmentBookingReferences] "
            strReturn &= " WHERE "
            strReturn &= " [ID] = " & typTMS_ConsignmentBookingReference.ID

        Catch ex As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strReturn

    End Function

#End Region

#Region "Select"

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, which already ends in a space. It
    ''' must therefore start with its own keyword, such as WHERE, and an empty value selects every
    ''' row.
    ''' </summary>
    Private Shared Function GetSQL_TMS_ConsignmentBookingReference(typConnection As clsConnectionVars, Optional sCondition As String = "") As String

        Dim strReturn As String = ""

        Try

            strReturn = " SELECT "
            strReturn &= "  [ID] "
            strReturn &= ", [ConsignmentID] "
            strReturn &= ", [BookingReference] "
            strReturn &= ", [LastUpdated] "
            strReturn &= ", [LastUserID] "
            strReturn &= " FROM [TMS_ConsignmentBookingReferences] "
            strReturn &= sCondition

        Catch ex As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strReturn

    End Function

#End Region

#End Region

#Region "Get"

    Public Shared Function GetTMS_ConsignmentBookingReference(lTMS_ConsignmentBookingReference_ID As Long, typConnection As clsConnectionVars) As cls_TMS_ConsignmentBookingReference

        Dim typReturn As New cls_TMS_ConsignmentBookingReference

        Try

            ' The overload returns a new empty object when no row matches, and Nothing after an
            ' exception. Callers get one of those values rather than an error.
            typReturn = GetTMS_ConsignmentBookingReference(" WHERE [ID] = " & lTMS_ConsignmentBookingReference_ID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typReturn

    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and keeps only the first row read, with no ordering
    ''' applied. When no row matches, or DatasetIsEmpty reports an error, it returns a freshly
    ''' constructed object; after an exception it returns Nothing.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentBookingReference(sSearchClause As String, typConnection As clsConnectionVars) As cls_TMS_ConsignmentBookingReference

        Dim lstReturn As New List(Of cls_TMS_ConsignmentBookingReference)

        Try
            Dim strCommand As String = ""
            strCommand = GetSQL_TMS_ConsignmentBookingReference(typConnection, sSearchClause)

            lstReturn = Populate_TMS_ConsignmentBookingReferenceList(typConnection.dbcConnector.GetDataSet(strCommand), typConnection)
            If lstReturn.Count > 0 Then
                Return lstReturn(0)
            End If
            Return New cls_TMS_ConsignmentBookingReference
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Same query as the single-item overload, but returns every row read. After an exception, the
    ''' list is still the empty one created here, or the partial list from Populate.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentBookingReferenceList(sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_TMS_ConsignmentBookingReference)

        Dim lstReturn As New List(Of cls_TMS_ConsignmentBookingReference)

        Try
            Dim strCommand As String = ""
            strCommand = GetSQL_TMS_ConsignmentBookingReference(typConnection, sSearchClause)
            lstReturn = Populate_TMS_ConsignmentBookingReferenceList(typConnection.dbcConnector.GetDataSet(strCommand), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return lstReturn

    End Function

    ''' <summary>
    ''' Checks whether any row carries the given booking reference, using an equality WHERE and
    ''' DatasetIsEmpty. A connector error is reported and answered as False, and an exception falls
    ''' through to blnReturn, which is still False.
    ''' </summary>
    Public Shared Function IsExist_TMS_ConsignmentBookingReference(sBookingReference As String, typConnection As clsConnectionVars) As Boolean

        Dim blnReturn As Boolean = False

        Try
            Dim strCommand As String = ""

            strCommand = GetSQL_TMS_ConsignmentBookingReference(typConnection,
                                                                " WHERE [BookingReference] = " & typConnection.dbcConnector.Str2SQL(sBookingReference))
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strCommand)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                ' False from DatasetIsEmpty means at least one row matched, so the result is
                ' inverted here.
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return blnReturn

    End Function

#End Region

End Class
