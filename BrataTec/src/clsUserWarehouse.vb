' Saves a user's warehouse links in the UserWarehouse table and reads them back. Every method
' takes a clsConnectionVars and uses its dbcConnector and chlHandler, so the caller chooses the
' connection and the error handler. SaveUserWarehouse picks delete, update or insert for each link
' and runs each generated statement on its own. GetUserWarehouseList returns just the warehouse
' IDs. When the SQL builders fail, they return an EXEC LogCriticalError call naming the method, so
' the caller still receives a statement to run.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Public Class clsUserWarehouse
#Region "Populate"
    ''' <summary>
    ''' Reads row iRow of the view, so any sort or filter on the DataView decides which record is
    ''' returned. On an out-of-range index or a DBNull, the error is reported and a default entity
    ''' is returned.
    ''' </summary>
    Public Shared Function Populate_UserWarehouse(ByVal dtvWarehouses As DataView, ByVal typConnection As DBStructure.clsConnectionVars, ByVal iRow As Integer) As LANTAVIA.Entities.cls_UserWarehouse
        Dim typReturn As New LANTAVIA.Entities.cls_UserWarehouse
        Try
            With dtvWarehouses.Item(iRow)
                typReturn.ID = CLng(.Item("ID"))
                typReturn.UserID = CLng(.Item("UserID"))
                typReturn.WarehouseID = CLng(.Item("WarehouseID"))
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
#End Region
#Region "Save"
    Public Shared Function SaveUserWarehouse(typUser As LANTAVIA.Entities.cls_User, ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = True
        Try
            Dim sSQL As String

            ' An empty UserWarehouses list skips the loop, and the method returns True.
            For Each typUserWarehouse As LANTAVIA.Entities.cls_UserWarehouse In typUser.UserWarehouses
                ' Each link gets the owning user's ID first, so typUser.ID must already be set
                ' (for a new user, after it has been saved); otherwise the links are written with
                ' whatever ID it currently holds.
                typUserWarehouse.UserID = typUser.ID
                ' IsDeleted is checked before ID, so a deleted link always gets a DELETE; for an
                ' unsaved link with ID 0 that DELETE matches no row. ID > 0 means an existing row
                ' to update, and anything else is inserted.
                If typUserWarehouse.IsDeleted Then
                    sSQL = GetSQL_Delete_UserWarehouse(typUserWarehouse, typConnection)
                ElseIf typUserWarehouse.ID > 0 Then
                    sSQL = GetSQL_Update_UserWarehouse(typUserWarehouse, typConnection)
                Else
                    sSQL = GetSQL_Insert_UserWarehouse(typUserWarehouse, typConnection)
                End If
                ' Each statement is a separate ExecTransaction call. The loop stops at the first
                ' False, and statements run in earlier iterations are not undone here.
                blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not blnReturn Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        Return blnReturn
    End Function
#End Region
#Region "Get SQL"
#Region "Insert"

    Public Shared Function GetSQL_Insert_UserWarehouse(ByVal typUserWarehouse As LANTAVIA.Entities.cls_UserWarehouse, ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            With typUserWarehouse
                sReturn = " INSERT INTO [UserWarehouse] "
                sReturn &= " ( "
                sReturn &= "  [UserID] "
                sReturn &= ", [WarehouseID] "
                sReturn &= " ) "
                sReturn &= " VALUES "
                sReturn &= " ( "
                sReturn &= "  " & .UserID
                sReturn &= ", " & .WarehouseID
                sReturn &= " ) "
            End With
        Catch ex As Exception
            ' Returning a logging call instead of an empty string gives SaveUserWarehouse a
            ' statement to execute after a failure.
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
#End Region
#Region "Update"
    Public Shared Function GetSQL_Update_UserWarehouse(ByVal typUserWarehouse As LANTAVIA.Entities.cls_UserWarehouse, ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sReturn As String = ""

        Try
            With typUserWarehouse
                sReturn = " UPDATE [UserWarehouse] "
                sReturn &= " SET "
                ' UserID is rewritten as well, so an update can move the same row to another user
                ' as well as to another warehouse.
                sReturn &= " [UserID] = " & .UserID
                sReturn &= ", [WarehouseID] = " & .WarehouseID
                sReturn &= " WHERE "
                sReturn &= " [ID] = " & .ID
            End With
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
#End Region
#Region "Delete"
    Public Shared Function GetSQL_Delete_UserWarehouse(ByVal typUserWarehouse As LANTAVIA.Entities.cls_UserWarehouse, ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sReturn As String
        Try
            sReturn = " DELETE [UserWarehouse] "
            sReturn &= " WHERE "
            ' Only ID selects the row; UserID and WarehouseID are not checked.
            sReturn &= " [ID] = " & typUserWarehouse.ID
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
#End Region
#Region "Get"

    ''' <summary>
    ''' typConnection is used only to report errors. sCondition is appended verbatim after FROM and
    ''' must include its own WHERE keyword.
    ''' </summary>
    Public Shared Function GetSQL_UserWarehouse(ByVal typConnection As DBStructure.clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sReturn As String
        Try
            sReturn = " SELECT "
            sReturn &= "  [ID] "
            sReturn &= ", [UserID] "
            sReturn &= ", [WarehouseID] "
            sReturn &= " FROM [UserWarehouse] "
            sReturn &= sCondition
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
#End Region
#End Region
    ''' <summary>
    ''' Returns the WarehouseID of each matching row in result order, not the link IDs. On an
    ''' exception, the list holds only the IDs added before the failure.
    ''' </summary>
    Public Shared Function GetUserWarehouseList(sSearchClause As String, ByVal typConnection As DBStructure.clsConnectionVars) As List(Of Long)
        Dim typReturn As New List(Of Long)
        Try
            Dim sSQL As String
            Dim dtsDataset As DataSet

            sSQL = GetSQL_UserWarehouse(typConnection, sSearchClause)

            ' The query, the emptiness check and its error report all use typConnection.
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only the error state skips the loop. Any other result, empty or not, is read row by
            ' row from the first table.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.ErrorException Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                For i As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                    typReturn.Add(CLng(dtsDataset.Tables(0).Rows(i).Item("WarehouseID")))
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
End Class
