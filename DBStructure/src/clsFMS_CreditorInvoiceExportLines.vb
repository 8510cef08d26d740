' Maps rows of the FMS_CreditorInvoiceExportLines table to and from
' cls_FMS_CreditorInvoiceExportLines objects. The GetSQL_ functions build SQL text from an
' object's fields, and the Insert and Update functions pass that text to the connector's ExecSQL.
' Reads go one way: a search clause goes to GetSQL_FMS_CreditorInvoiceExportLines, the connector
' returns a DataSet, and Populate turns one row of it into an object. Failures are not thrown to
' the caller; they go to the connection's Err_Handler, and callers get False, a default object or
' a LogCriticalError statement instead.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary

Public Class clsFMS_CreditorInvoiceExportLines

#Region "#FMS_CreditorInvoiceExportLines"

    ''' <summary>
    ''' lRow picks which row of the first table to read and defaults to the first row; CInt throws
    ''' if it is outside the Integer range, and the Catch reports that.
    ''' </summary>
    Friend Shared Function Populate_FMS_CreditorInvoiceExportLines(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CreditorInvoiceExportLines
        Dim typAddress As New cls_FMS_CreditorInvoiceExportLines

        Try
            Dim eIsEmptyError As TrueFalseErrorType

            ' DatasetIsEmpty gives three answers: Error_ reports the connector's stored exception,
            ' True_ (empty) leaves the object at its defaults, and False_ reads the row.
            eIsEmptyError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If eIsEmptyError <> TrueFalseErrorType.Error_ Then
                If eIsEmptyError = TrueFalseErrorType.False_ Then
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' CLng throws on a DBNull column, so a null ID, HeaderID or CreditorInvID
                        ' ends in the Catch below with only the earlier fields filled in.
                        typAddress.ID = CLng(.Item("ID"))

                        typAddress.HeaderID = CLng(.Item("HeaderID"))
                        typAddress.CreditorInvID = CLng(.Item("CreditorInvID"))
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' A new object is returned even when nothing was read, so callers cannot tell a missing
        ' row from a row of default values by the return alone.
        Return typAddress
    End Function

    Friend Shared Function UpdateFMS_CreditorInvoiceExportLines(ByVal typFMS_CreditorInvoiceExportLines As cls_FMS_CreditorInvoiceExportLines, _
                                                            ByVal typConnection As IConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try
            ' get the update sql
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FMS_CreditorInvoiceExportLines(typFMS_CreditorInvoiceExportLines, typConnection)
            ' do the sql update
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            ' On failure the connector's last exception is reported here, and the caller still
            ' gets False back.
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As System.Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bResult
    End Function

    Friend Shared Function InsertFMS_CreditorInvoiceExportLines(ByVal typFMS_CreditorInvoiceExportLines As cls_FMS_CreditorInvoiceExportLines, _
                                                  ByVal typConnection As IConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try
            Dim sSQL As String = ""
            ' The insert SQL leaves out ID, so any ID already set on the object is ignored.
            sSQL = GetSQL_Insert_FMS_CreditorInvoiceExportLines(typFMS_CreditorInvoiceExportLines, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            If bResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Public, unlike the other builders, so code outside the assembly can get the insert text
    ''' without running it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_CreditorInvoiceExportLines(ByVal typFMS_CreditorInvoiceExportLines As cls_FMS_CreditorInvoiceExportLines, _
                                                    ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFMS_CreditorInvoiceExportLines

                sSQL = " INSERT INTO [FMS_CreditorInvoiceExportLines] "
                sSQL &= " ( "

                sSQL &= "  [HeaderID] "
                sSQL &= ", [CreditorInvID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "

                ' Values are written as numeric literals. HeaderID = 5 and CreditorInvID = 12 give
                ' VALUES (   5, 12 ), with the extra spaces left in place.
                sSQL &= "  " & .HeaderID
                sSQL &= ", " & .CreditorInvID
                sSQL &= " ) "

            End With

        Catch ex As System.Exception
            ' If the build fails, the caller receives this statement in place of a partial insert,
            ' so executing the result runs LogCriticalError with this method's name.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Friend Shared Function GetSQL_Update_FMS_CreditorInvoiceExportLines(ByVal typFMS_CreditorInvoiceExportLines As cls_FMS_CreditorInvoiceExportLines, _
                                                    ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFMS_CreditorInvoiceExportLines

                sSQL = " UPDATE [FMS_CreditorInvoiceExportLines] "
                sSQL &= " SET "

                ' Only HeaderID and CreditorInvID are written; ID is used only in the WHERE
                ' clause.
                sSQL &= "  [HeaderID] = " & .HeaderID
                sSQL &= ", [CreditorInvID] = " & .CreditorInvID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The row is matched by ID alone. For ID = 7 the text ends WHERE  [ID]  =  7, so
                ' an object whose ID was never read from the database updates nothing unless a row
                ' has that default ID.
                sSQL &= .ID

            End With

        Catch ex As System.Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Friend Shared Function GetSQL_Delete_FMS_CreditorInvoiceExportLines(ByVal typFMS_CreditorInvoiceExportLines As cls_FMS_CreditorInvoiceExportLines, _
                                                    ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' DELETE without FROM is accepted by SQL Server and removes only the row whose ID
            ' matches the object's ID.
            sSQL = " DELETE [FMS_CreditorInvoiceExportLines] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFMS_CreditorInvoiceExportLines.ID

        Catch ex As System.Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Friend Shared Function GetSQL_FMS_CreditorInvoiceExportLines(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [HeaderID] "
            sSQL &= ", [CreditorInvID] "
            sSQL &= " FROM [FMS_CreditorInvoiceExportLines] "
            ' sCondition is appended as given, so it must carry its own WHERE or ORDER BY keywords
            ' and leading space; left empty, the query returns every row.
            sSQL &= sCondition

        Catch ex As System.Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Friend Shared Function GetFMS_CreditorInvoiceExportLines(ByVal lFMS_CreditorInvoiceExportLinesID As Long, _
                                          ByVal typConnection As IConnectionVars) As cls_FMS_CreditorInvoiceExportLines

        Dim typFMS_CreditorInvoiceExportLines As New cls_FMS_CreditorInvoiceExportLines

        Try
            ' Builds the clause " WHERE [ID] = n" and passes it to the string overload below, so
            ' both lookups share one query and populate path.
            typFMS_CreditorInvoiceExportLines = GetFMS_CreditorInvoiceExportLines(" WHERE [ID] = " & lFMS_CreditorInvoiceExportLinesID, typConnection)

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CreditorInvoiceExportLines
    End Function

    Friend Shared Function GetFMS_CreditorInvoiceExportLines(ByVal sSearchClause As String, _
                                          ByVal typConnection As IConnectionVars) As cls_FMS_CreditorInvoiceExportLines

        Dim typFMS_CreditorInvoiceExportLines As New cls_FMS_CreditorInvoiceExportLines

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_FMS_CreditorInvoiceExportLines(typConnection, sSearchClause)

            ' Only row 0 is read, so when the clause matches several rows the rest are dropped,
            ' and when it matches none the object keeps its defaults.
            typFMS_CreditorInvoiceExportLines = Populate_FMS_CreditorInvoiceExportLines(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_CreditorInvoiceExportLines
    End Function

#End Region

End Class
