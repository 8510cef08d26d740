' Maps WMS_PalletTracking rows to cls_WMS_PalletTracking objects, and builds and runs the SQL that
' reads, inserts, updates and deletes them. The GetSQL_ functions only build statement text.
' InsertWMS_PalletTracking and UpdateWMS_PalletTracking each wrap a single statement in their own
' transaction. SaveDocumentPalletTrackingRecords instead replaces every record of one document
' through ExecTransaction, without beginning or committing. Records belong to a document through a
' reference type ID plus a reference ID, and errors are reported through the connection's error
' handler rather than thrown.
Option Strict On
Option Explicit On

Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

Public Class clsPalletTracking

    ''' <summary>
    ''' Copies the row at iRow of the view into a new object. A missing view or table is reported
    ''' using the connector's last stored error, and an iRow beyond the view's count is silently
    ''' ignored. Either way a new object is returned, never Nothing, so an empty result cannot be
    ''' detected with a null check.
    ''' </summary>
    Public Shared Function Populate_WMS_PalletTracking(ByVal dtvLines As DataView _
                                                       , ByVal typConnection As IConnectionVars _
                                                       , ByVal iRow As Integer) As cls_WMS_PalletTracking

        Dim typWMS_PalletTracking As New cls_WMS_PalletTracking

        Try
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                ' Rows are read through the view, so iRow indexes the view's sorted and filtered
                ' order, not the table's.
                If dtvLines.Count > iRow Then

                    Dim drv As DataRowView = CType(dtvLines.Item(iRow), DataRowView)
                    ' Each column is converted directly, so a DBNull in a numeric column throws
                    ' and is caught below, leaving only the fields set so far.
                    typWMS_PalletTracking.ID = CLng(drv("ID"))
                    typWMS_PalletTracking.ReferenceTypeID = CLng(drv("ReferenceTypeID"))
                    typWMS_PalletTracking.ReferenceID = CLng(drv("ReferenceID"))
                    typWMS_PalletTracking.PalletTypeID = CLng(drv("PalletTypeID"))
                    typWMS_PalletTracking.QtyIn = CDbl(drv("QtyIn"))
                    typWMS_PalletTracking.QtyOut = CDbl(drv("QtyOut"))
                    typWMS_PalletTracking.QtyExchange = CDbl(drv("QtyExchange"))
                    ' ToString turns DBNull into an empty string rather than failing.
                    typWMS_PalletTracking.PalletTransferNo = drv("PalletTransferNo").ToString

                    drv = Nothing

                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Returned outside the Try, so a partly filled object is still handed back after an
        ' exception.
        Return typWMS_PalletTracking

    End Function

    ''' <summary>
    ''' Runs the update statement inside its own transaction and returns True only when both the
    ''' execution and the commit succeed. Any other outcome rolls back and reports the connector's
    ''' error.
    ''' </summary>
    Public Shared Function UpdateWMS_PalletTracking(ByVal typWMS_PalletTracking As cls_WMS_PalletTracking _
                                                    , ByVal typConnection As IConnectionVars) As Boolean

        UpdateWMS_PalletTracking = False

        Try

            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_WMS_PalletTracking(typWMS_PalletTracking, typConnection)
            UpdateWMS_PalletTracking = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The commit is attempted only after a successful execution, and a failed commit also
            ' leads to the rollback below.
            If UpdateWMS_PalletTracking Then
                UpdateWMS_PalletTracking = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not UpdateWMS_PalletTracking Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' Exceptions also roll back before being reported, so the result stays False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same pattern as the update, applied to a new record built by
    ''' GetSQL_Insert_WMS_PalletTracking.
    ''' </summary>
    Public Shared Function InsertWMS_PalletTracking(ByVal typWMS_PalletTracking As cls_WMS_PalletTracking _
                                                    , ByVal typConnection As IConnectionVars) As Boolean

        InsertWMS_PalletTracking = False

        Try

            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_WMS_PalletTracking(typWMS_PalletTracking, typConnection)
            InsertWMS_PalletTracking = typConnection.dbcConnector.ExecTransaction(sSQL)
            If InsertWMS_PalletTracking Then
                InsertWMS_PalletTracking = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not InsertWMS_PalletTracking Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Unlike the update path, the stored connector error is cleared after reporting,
                ' so it does not reappear in a later report.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Replaces all pallet tracking records of one document: it deletes every row with the
    ''' document's reference type and ID, then inserts each list entry. The enum value is turned
    ''' into a reference type ID through the PALLET_TRACK_REFERENCE_TYPE parameter. Unlike the
    ''' insert and update methods, it neither begins, commits nor rolls back a transaction.
    ''' </summary>
    Public Shared Function SaveDocumentPalletTrackingRecords(ByVal eReferenceType As ePalletTrackingReferenceType _
                                                             , ByVal lDocumentID As Long _
                                                             , ByVal lstPalletTracking As List(Of cls_WMS_PalletTracking) _
                                                             , ByVal typConnection As IConnectionVars) As Boolean

        Dim bOk As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim lReferenceTypeID As Long = clsParamVar.GetID(typConnection, "PALLET_TRACK_REFERENCE_TYPE", CInt(eReferenceType), LANTAVIA.Enums.ReturnTypes.NumField1, False)
            ' IDs are concatenated into the statement; for example, reference type 3 and document
            ' 1042 give DELETE FROM WMS_PalletTracking WHERE ReferenceTypeID = 3 AND ReferenceID =
            ' 1042.
            sSQL = "DELETE FROM WMS_PalletTracking WHERE ReferenceTypeID = " & CStr(lReferenceTypeID) & " AND ReferenceID = " & CStr(lDocumentID)
            ' If the delete fails, nothing is inserted and False is returned without an error
            ' being reported here.
            bOk = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bOk Then
                Return False
            End If

            ' Each entry is stamped with the document's IDs before its INSERT is built, so the
            ' caller's objects are changed. An empty list leaves only the delete, and the result
            ' is that of the delete.
            For Each typPalletTrack As cls_WMS_PalletTracking In lstPalletTracking
                typPalletTrack.ReferenceID = lDocumentID
                typPalletTrack.ReferenceTypeID = lReferenceTypeID
                sSQL = GetSQL_Insert_WMS_PalletTracking(typPalletTrack, typConnection)
                bOk = typConnection.dbcConnector.ExecTransaction(sSQL)
                ' The first failing insert stops the loop and the method returns False; statements
                ' already run are not undone here.
                If Not bOk Then Exit For
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bOk = False
        End Try

        Return bOk

    End Function

    ''' <summary>
    ''' Builds an INSERT for one record. ID is not in the column list, so its value on the object is
    ''' ignored.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_PalletTracking(ByVal typWMS_PalletTracking As cls_WMS_PalletTracking _
                                                            , ByVal typConnection As IConnectionVars) As String

        GetSQL_Insert_WMS_PalletTracking = ""

        Try

            With typWMS_PalletTracking

                ' Only PalletTransferNo goes through Str2SQL; the numeric fields are concatenated,
                ' with the quantities written in invariant culture.
                GetSQL_Insert_WMS_PalletTracking = " INSERT INTO [WMS_PalletTracking] "
                GetSQL_Insert_WMS_PalletTracking += " ( "
                GetSQL_Insert_WMS_PalletTracking += "  [ReferenceTypeID] "
                GetSQL_Insert_WMS_PalletTracking += ", [ReferenceID] "
                GetSQL_Insert_WMS_PalletTracking += ", [PalletTypeID] "
                GetSQL_Insert_WMS_PalletTracking += ", [QtyIn] "
                GetSQL_Insert_WMS_PalletTracking += ", [QtyOut] "
                GetSQL_Insert_WMS_PalletTracking += ", [QtyExchange] "
                GetSQL_Insert_WMS_PalletTracking += ", [PalletTransferNo] "
                GetSQL_Insert_WMS_PalletTracking += " ) "
                GetSQL_Insert_WMS_PalletTracking += " VALUES "
                GetSQL_Insert_WMS_PalletTracking += " ( "
                ' Long values become plain digits, such as 1042, without group separators.
                GetSQL_Insert_WMS_PalletTracking += "  " & .ReferenceTypeID
                GetSQL_Insert_WMS_PalletTracking += ", " & .ReferenceID
                GetSQL_Insert_WMS_PalletTracking += ", " & .PalletTypeID
                ' For example, a QtyIn of 12.5 is written as 12.5 even where the current culture
                ' would print 12,5, which would split it into two SQL values.
                GetSQL_Insert_WMS_PalletTracking += ", " & .QtyIn.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_PalletTracking += ", " & .QtyOut.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_PalletTracking += ", " & .QtyExchange.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_PalletTracking += ", " & typConnection.dbcConnector.Str2SQL(.PalletTransferNo)
                GetSQL_Insert_WMS_PalletTracking += " ) "

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Insert_WMS_PalletTracking = ""
        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites every column of the row whose ID matches, formatting the
    ''' numbers the same way as the INSERT builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_PalletTracking(ByVal typWMS_PalletTracking As cls_WMS_PalletTracking _
                                                            , ByVal typConnection As IConnectionVars) As String

        GetSQL_Update_WMS_PalletTracking = ""

        Try
            With typWMS_PalletTracking

                GetSQL_Update_WMS_PalletTracking = " UPDATE [WMS_PalletTracking] "
                GetSQL_Update_WMS_PalletTracking += " SET "
                GetSQL_Update_WMS_PalletTracking += "  [ReferenceTypeID] = " & .ReferenceTypeID
                GetSQL_Update_WMS_PalletTracking += ", [ReferenceID] = " & .ReferenceID
                GetSQL_Update_WMS_PalletTracking += ", [PalletTypeID] = " & .PalletTypeID
                GetSQL_Update_WMS_PalletTracking += ", [QtyIn] = " & .QtyIn.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_PalletTracking += ", [QtyOut] = " & .QtyOut.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_PalletTracking += ", [QtyExchange] = " & .QtyExchange.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_PalletTracking += ", [PalletTransferNo] = " & typConnection.dbcConnector.Str2SQL(.PalletTransferNo)

                GetSQL_Update_WMS_PalletTracking += " WHERE "
                GetSQL_Update_WMS_PalletTracking += " [ID] "
                GetSQL_Update_WMS_PalletTracking += " = "
                ' The row is matched by ID alone, so the object's ID must already hold the stored
                ' record's ID, as Populate_WMS_PalletTracking sets it.
                GetSQL_Update_WMS_PalletTracking += CStr(.ID)

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Update_WMS_PalletTracking = ""
        End Try

    End Function

    ''' <summary>
    ''' Builds, but does not run, a DELETE of the row whose ID matches; the statement omits the FROM
    ''' keyword.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_PalletTracking(ByVal typWMS_PalletTracking As cls_WMS_PalletTracking _
                                                            , ByVal typConnection As IConnectionVars) As String

        GetSQL_Delete_WMS_PalletTracking = ""

        Try

            GetSQL_Delete_WMS_PalletTracking = " DELETE [WMS_PalletTracking] "
            GetSQL_Delete_WMS_PalletTracking += " WHERE "
            GetSQL_Delete_WMS_PalletTracking += " [ID] = " & typWMS_PalletTracking.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Delete_WMS_PalletTracking = ""
        End Try

    End Function

    ''' <summary>
    ''' Builds the SELECT whose columns are the ones Populate_WMS_PalletTracking reads. sCondition
    ''' is appended verbatim after the table name and its trailing space, so it can be a clause such
    ''' as WHERE ReferenceID = 5; an empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_PalletTracking(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_WMS_PalletTracking = ""

        Try
            GetSQL_WMS_PalletTracking = " SELECT "
            GetSQL_WMS_PalletTracking += "  [ID] "
            GetSQL_WMS_PalletTracking += ", [ReferenceTypeID] "
            GetSQL_WMS_PalletTracking += ", [ReferenceID] "
            GetSQL_WMS_PalletTracking += ", [PalletTypeID] "
            GetSQL_WMS_PalletTracking += ", [QtyIn] "
            GetSQL_WMS_PalletTracking += ", [QtyOut] "
            GetSQL_WMS_PalletTracking += ", [QtyExchange] "
            GetSQL_WMS_PalletTracking += ", [PalletTransferNo] "
            GetSQL_WMS_PalletTracking += " FROM [WMS_PalletTracking] "
            GetSQL_WMS_PalletTracking += sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_WMS_PalletTracking = ""
        End Try

    End Function

End Class
