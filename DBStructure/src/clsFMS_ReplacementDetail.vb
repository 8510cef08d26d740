' Turns rows of the FMS_ReplacementDetail table into cls_FMS_ReplacementDetail entities and builds
' the SQL text used to read, insert, update and delete them. A fetch by ID passes to the fetch by
' clause, which builds a SELECT with GetSQL_FMS_ReplacementDetail, runs it through the connector's
' GetDataSet and maps the first row with Populate_FMS_ReplacementDetail. An insert runs in a
' transaction on the shared connector, reads back the new identity and stamps it onto both linked
' invoice headers. Each method catches exceptions, passes them to
' typConnection.chlHandler.Err_Handler and returns the value it has built so far.
Imports LANTAVIA.Enums
Imports LANTAVIA.Wrappers.cls_DBConnector
Imports System.Xml.Serialization
Imports CentralHandlerLibrary

''' <summary>
''' Holds only Shared methods and no state of its own, so each call depends only on its arguments
''' and the connector passed in.
''' </summary>
Public Class clsFMS_ReplacementDetail

#Region "Populating Collections"

    ''' <summary>
    ''' Maps row lRow of the first table into a new entity. DatasetIsEmpty returning Error is
    ''' reported using the connector's last exception. Only False fills the entity, so an empty
    ''' dataset returns a blank entity. bAllDetails must match the flag used to build the query,
    ''' because the joined columns exist only in that SELECT.
    ''' </summary>
    Public Shared Function Populate_FMS_ReplacementDetail(ByVal dtsDataset As DataSet, _
                                                  ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0, Optional ByVal bAllDetails As Boolean = False) As LANTAVIA.Entities.cls_FMS_ReplacementDetail

        Dim rtnValue As New LANTAVIA.Entities.cls_FMS_ReplacementDetail

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' These six columns are read without DBNull checks. ReplacementDate and
                        ' the joined columns are nullable, so they are checked before assignment.
                        rtnValue.ID = .Item("ID")
                        rtnValue.InvoiceID = .Item("InvoiceID")
                        rtnValue.OrigInvoiceID = .Item("OrigInvoiceID")
                        rtnValue.OrigUpdated = .Item("OrigUpdated")
                        rtnValue.ReasonID = .Item("ReasonID")
                        rtnValue.UserID = .Item("UserID")
                        If Not IsDBNull(.Item("ReplacementDate")) Then rtnValue.ReplacementDate = .Item("ReplacementDate")
                        If bAllDetails Then
                            ' The joined display values go straight into the underscore fields. A
                            ' LEFT JOIN with no match yields DBNull, which is skipped and leaves
                            ' the field at its default.
                            If Not IsDBNull(.Item("ReplInvoiceNo")) Then rtnValue._ReplInvoiceNo = .Item("ReplInvoiceNo")
                            If Not IsDBNull(.Item("OrigInvoiceNo")) Then rtnValue._OrigInvoiceNo = .Item("OrigInvoiceNo")
                            If Not IsDBNull(.Item("ReasonDesc")) Then rtnValue._ReasonDesc = .Item("ReasonDesc")
                        End If
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rtnValue

    End Function

#End Region

#Region "Updating Collections"

    ''' <summary>
    ''' Runs the UPDATE directly with ExecSQL, outside any transaction. A False result is reported
    ''' with the connector's last exception and returned to the caller.
    ''' </summary>
    Public Shared Function UpdateFMS_ReplacementDetail(ByVal typFMS_ReplacementDetail As LANTAVIA.Entities.cls_FMS_ReplacementDetail, _
                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim rtnValue As Boolean = False
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FMS_ReplacementDetail(typFMS_ReplacementDetail, typConnection)
            rtnValue = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not rtnValue Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rtnValue

    End Function

    ''' <summary>
    ''' With bWithinTxn False, this method owns the transaction: it begins it, then commits or rolls
    ''' it back. With True, the caller's open transaction is used and left open, and the caller must
    ''' act on the returned Boolean.
    ''' </summary>
    Public Shared Function InsertFMS_ReplacementDetail(ByVal typFMS_ReplacementDetail As LANTAVIA.Entities.cls_FMS_ReplacementDetail, _
                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

        Dim rtnValue As Boolean = False
        Try

            Dim sSQL As String = ""
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_FMS_ReplacementDetail(typFMS_ReplacementDetail, typConnection)
            rtnValue = typConnection.dbcConnector.ExecTransaction(sSQL)
            If rtnValue Then
                With typFMS_ReplacementDetail
                    ' The connector's Identity is read right after the insert and written back
                    ' into the entity passed in. The entity keeps this ID even if the later steps
                    ' roll back.
                    .ID = typConnection.dbcConnector.Identity
                    ' Both UPDATE strings start with a space, so they join into one batch. For
                    ' example, InvoiceID 12, OrigInvoiceID 7 and new ID 40 give two statements
                    ' that each set ReplacementDetailID = 40, one WHERE [ID] = 12 and one WHERE
                    ' [ID] = 7.
                    sSQL = GetSQL_UpdateInvoice(.InvoiceID, .ID, typConnection)
                    sSQL &= GetSQL_UpdateInvoice(.OrigInvoiceID, .ID, typConnection)
                End With
                rtnValue = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            ' Commit is attempted only if both statements succeeded, and its result replaces
            ' rtnValue. A failed insert, invoice update or commit leads to a rollback and an error
            ' report.
            If Not bWithinTxn Then
                If rtnValue Then rtnValue = typConnection.dbcConnector.CommitTransaction()
                If Not rtnValue Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rtnValue

    End Function

    ''' <summary>
    ''' Builds the INSERT without the ID column, which the database assigns. UserID comes from the
    ''' handler's current user and ReplacementDate from the server's getdate(), so the entity's own
    ''' values for those two fields are ignored here.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_ReplacementDetail(ByVal typFMS_ReplacementDetail As LANTAVIA.Entities.cls_FMS_ReplacementDetail, _
                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim rtnValue As String = ""
        Try

            With typFMS_ReplacementDetail
                rtnValue = " INSERT INTO [FMS_ReplacementDetail] "
                rtnValue &= " ( "
                rtnValue &= "  [InvoiceID] "
                rtnValue &= ", [OrigInvoiceID] "
                rtnValue &= ", [OrigUpdated] "
                rtnValue &= ", [ReasonID] "
                rtnValue &= ", [UserID] "
                rtnValue &= ", [ReplacementDate] "
                rtnValue &= " ) "
                rtnValue &= " VALUES "
                rtnValue &= " ( "
                rtnValue &= "  " & .InvoiceID
                rtnValue &= ", " & .OrigInvoiceID
                rtnValue &= ", " & .OrigUpdated
                rtnValue &= ", " & .ReasonID
                rtnValue &= ", " & typConnection.chlHandler.UserID
                rtnValue &= ", getdate() "
                rtnValue &= " ) "
            End With

        Catch ex As Exception
            ' When building fails, the caller gets an EXEC LogCriticalError statement carrying the
            ' method name in place of a partial INSERT. Executing the result then logs the failure
            ' instead of running broken SQL.
            rtnValue = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rtnValue

    End Function

    ''' <summary>
    ''' Unlike the insert, this writes every column from the entity, including UserID and
    ''' ReplacementDate. The date is formatted by the connector's Date2SQL. The row is matched on
    ''' the entity's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_ReplacementDetail(ByVal typFMS_ReplacementDetail As LANTAVIA.Entities.cls_FMS_ReplacementDetail, _
                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim rtnValue As String = ""
        Try

            With typFMS_ReplacementDetail
                rtnValue = " UPDATE [FMS_ReplacementDetail] "
                rtnValue &= " SET "
                rtnValue &= "  [InvoiceID] = " & .InvoiceID
                rtnValue &= ", [OrigInvoiceID] = " & .OrigInvoiceID
                rtnValue &= ", [OrigUpdated] = " & .OrigUpdated
                rtnValue &= ", [ReasonID] = " & .ReasonID
                rtnValue &= ", [UserID] = " & .UserID
                rtnValue &= ", [ReplacementDate] = " & typConnection.dbcConnector.Date2SQL(.ReplacementDate)
                rtnValue &= " WHERE "
                rtnValue &= " [ID] "
                rtnValue &= " = "
                rtnValue &= .ID
            End With

        Catch ex As Exception
            rtnValue = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rtnValue

    End Function

    ''' <summary>
    ''' Only builds the DELETE text for the row matching the entity's ID; the caller must execute
    ''' it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_ReplacementDetail(ByVal typFMS_ReplacementDetail As LANTAVIA.Entities.cls_FMS_ReplacementDetail, _
                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim rtnValue As String = ""
        Try

            rtnValue = " DELETE [FMS_ReplacementDetail] "
            rtnValue &= " WHERE "
            rtnValue &= " [ID] = " & typFMS_ReplacementDetail.ID
        Catch ex As Exception
            rtnValue = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rtnValue

    End Function

#End Region

#Region "Fetching Collections"

    ''' <summary>
    ''' sCondition is appended right after the FROM clause and any joins, with nothing added. It
    ''' must therefore begin with a space and carry its own keyword, as in " WHERE
    ''' [FMS_ReplacementDetail].[ID] = 5".
    ''' </summary>
    Public Shared Function GetSQL_FMS_ReplacementDetail(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                        Optional ByVal sCondition As String = "", _
                                        Optional ByVal bAllDetails As Boolean = False) As String

        Dim rtnValue As String = ""
        Try

            rtnValue = " SELECT "
            rtnValue &= "  [FMS_ReplacementDetail].[ID] "
            rtnValue &= ", [FMS_ReplacementDetail].[InvoiceID] "
            rtnValue &= ", [FMS_ReplacementDetail].[OrigInvoiceID] "
            rtnValue &= ", [FMS_ReplacementDetail].[OrigUpdated] "
            rtnValue &= ", [FMS_ReplacementDetail].[ReasonID] "
            rtnValue &= ", [FMS_ReplacementDetail].[UserID] "
            rtnValue &= ", [FMS_ReplacementDetail].[ReplacementDate] "
            ' The extra columns are aliased ReplInvoiceNo, OrigInvoiceNo and ReasonDesc, which are
            ' the names Populate reads when bAllDetails is set.
            If bAllDetails Then
                rtnValue &= ", [ReplInvoice].[InvoiceNo] AS ReplInvoiceNo "
                rtnValue &= ", [OrigInvoice].[InvoiceNo] AS OrigInvoiceNo "
                rtnValue &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "ReplReason", "ReplReason_ML", "ReasonDesc")
            End If
            rtnValue &= " FROM [FMS_ReplacementDetail] "
            If bAllDetails Then
                ' LEFT JOINs keep a detail row even when an invoice or reason row is missing. The
                ' language test sits in the ON clause, so a reason without a translation still
                ' returns its row.
                rtnValue &= " LEFT JOIN FMS_InvoiceHeader AS ReplInvoice ON ReplInvoice.ID = FMS_ReplacementDetail.InvoiceID "
                rtnValue &= " LEFT JOIN FMS_InvoiceHeader AS OrigInvoice ON OrigInvoice.ID = FMS_ReplacementDetail.OrigInvoiceID "
                rtnValue &= " LEFT JOIN Param AS ReplReason ON ReplReason.ID = FMS_ReplacementDetail.ReasonID "
                rtnValue &= " LEFT JOIN Param_ML AS ReplReason_ML "
                rtnValue &= "     ON ReplReason_ML.ParamID = ReplReason.ID AND ReplReason_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            End If
            rtnValue &= sCondition
        Catch ex As Exception
            rtnValue = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rtnValue

    End Function

    ''' <summary>
    ''' Builds an UPDATE that links one invoice header to a replacement record.
    ''' InsertFMS_ReplacementDetail calls it twice, once for each invoice.
    ''' </summary>
    Public Shared Function GetSQL_UpdateInvoice(ByVal lInvoiceID As Long, ByVal lReplacementID As Long, _
                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim rtnValue As String = ""
        Try

            rtnValue = " UPDATE [FMS_InvoiceHeader] "
            rtnValue &= " SET "
            rtnValue &= "  [ReplacementDetailID] = " & lReplacementID
            rtnValue &= " WHERE [ID] = " & lInvoiceID
        Catch ex As Exception
            rtnValue = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rtnValue

    End Function

    ''' <summary>
    ''' The WHERE clause names the table in full because, with bAllDetails, the joined tables also
    ''' have an ID column and an unqualified [ID] would be ambiguous.
    ''' </summary>
    Public Shared Function GetFMS_ReplacementDetail(ByVal lFMS_ReplacementDetailID As Long, _
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                        Optional ByVal bAllDetails As Boolean = False) As LANTAVIA.Entities.cls_FMS_ReplacementDetail

        Dim rtnValue As New LANTAVIA.Entities.cls_FMS_ReplacementDetail
        Try

            rtnValue = GetFMS_ReplacementDetail(" WHERE [FMS_ReplacementDetail].[ID] = " & lFMS_ReplacementDetailID, typConnection, bAllDetails)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return rtnValue

    End Function

    ''' <summary>
    ''' Returns only the first matching row. Any further matches are ignored, and no match gives a
    ''' blank entity.
    ''' </summary>
    Public Shared Function GetFMS_ReplacementDetail(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bAllDetails As Boolean = False) As LANTAVIA.Entities.cls_FMS_ReplacementDetail

        Dim rtnValue As New LANTAVIA.Entities.cls_FMS_ReplacementDetail
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_ReplacementDetail(typConnection, sSearchClause, bAllDetails)
            ' The omitted lRow argument keeps its default of 0, which selects the first row of the
            ' result.
            rtnValue = Populate_FMS_ReplacementDetail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, , bAllDetails)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return rtnValue

    End Function

#End Region

End Class
