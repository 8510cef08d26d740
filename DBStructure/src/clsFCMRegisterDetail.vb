''' <summary>
''' Maps rows of the FCMRegisterDetail table onto cls_FCMRegisterDetail entities and builds the SQL
''' text to read, insert, update and delete them. Reads go through GetFCMRegisterDetail. The ID
''' overload wraps the ID in a WHERE clause. The clause overload builds a SELECT with
''' GetSQL_FCMRegisterDetail, runs it through the connection's dbcConnector and passes the dataset
''' to Populate_FCMRegisterDetail. Insert and update build their statement with the matching GetSQL_
''' function and run it with ExecSQL. Each method reports failures to the connection's chlHandler
''' with vbCritical and returns a fallback value instead of rethrowing.
''' </summary>
Public Class clsFCMRegisterDetail

    ''' <summary>
    ''' DatasetIsEmpty returns one of three states. On Error the connector's last exception is
    ''' logged. On True (empty) a fresh, unfilled entity is returned without logging. Only on False
    ''' are the columns copied from row lRow of the first table, which is the first row by default.
    ''' A row index past the end throws, and the exception is caught and logged.
    ''' </summary>
    Public Shared Function Populate_FCMRegisterDetail(dtsDataset As DataSet, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional lRow As Long = 0) As LANTAVIA.Entities.cls_FCMRegisterDetail
        Dim typFCMRegisterDetail As New LANTAVIA.Entities.cls_FCMRegisterDetail

        Try
            Dim tv As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If tv <> LANTAVIA.Enums.TrueFalseErrorType.Error Then
                If tv = LANTAVIA.Enums.TrueFalseErrorType.False Then
                    ' CInt narrows the Long index, so a value outside Integer range raises an
                    ' overflow that the Catch below handles.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))

                        ' Columns are read by name, so any query fed in here must return ID,
                        ' FCMRegisterHeaderID and InvoiceID, as GetSQL_FCMRegisterDetail does.
                        typFCMRegisterDetail.ID = .Item("ID")
                        typFCMRegisterDetail.FCMRegisterHeaderID = .Item("FCMRegisterHeaderID")
                        typFCMRegisterDetail.InvoiceID = .Item("InvoiceID")

                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typFCMRegisterDetail
    End Function

    Public Shared Function UpdateFCMRegisterDetail(typFCMRegisterDetail As LANTAVIA.Entities.cls_FCMRegisterDetail, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' The result starts as False, so an exception thrown before ExecSQL completes still
        ' reports failure.
        UpdateFCMRegisterDetail = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FCMRegisterDetail(typFCMRegisterDetail, typConnection)
            UpdateFCMRegisterDetail = typConnection.dbcConnector.ExecSQL(sSQL)
            ' A False from ExecSQL is logged using the connector's stored exception, because no
            ' .NET exception reaches the Catch in that case.
            If Not UpdateFCMRegisterDetail Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    Public Shared Function InsertFCMRegisterDetail(typFCMRegisterDetail As LANTAVIA.Entities.cls_FCMRegisterDetail, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Same pattern as the update, with only FCMRegisterHeaderID and InvoiceID written and ID
        ' left out of the statement.
        InsertFCMRegisterDetail = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FCMRegisterDetail(typFCMRegisterDetail, typConnection)
            InsertFCMRegisterDetail = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not InsertFCMRegisterDetail Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    Public Shared Function GetSQL_Insert_FCMRegisterDetail(typFCMRegisterDetail As LANTAVIA.Entities.cls_FCMRegisterDetail, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Insert_FCMRegisterDetail = ""
        Try
            With typFCMRegisterDetail
                GetSQL_Insert_FCMRegisterDetail = " INSERT INTO [FCMRegisterDetail] "
                GetSQL_Insert_FCMRegisterDetail += " ( "
                GetSQL_Insert_FCMRegisterDetail += "  [FCMRegisterHeaderID] "
                GetSQL_Insert_FCMRegisterDetail += ", [InvoiceID] "
                GetSQL_Insert_FCMRegisterDetail += " ) "
                GetSQL_Insert_FCMRegisterDetail += " VALUES "
                GetSQL_Insert_FCMRegisterDetail += " ( "
                ' Values are appended unquoted as numbers. For example, header 5 and invoice 12
                ' give VALUES (  5, 12 ).
                GetSQL_Insert_FCMRegisterDetail &= "  " & .FCMRegisterHeaderID
                GetSQL_Insert_FCMRegisterDetail &= ", " & .InvoiceID
                GetSQL_Insert_FCMRegisterDetail += " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets an EXEC LogCriticalError call naming this method, so
            ' running the string invokes that procedure instead of a half-built statement.
            GetSQL_Insert_FCMRegisterDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    Public Shared Function GetSQL_Update_FCMRegisterDetail(typFCMRegisterDetail As LANTAVIA.Entities.cls_FCMRegisterDetail, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Update_FCMRegisterDetail = ""
        Try
            With typFCMRegisterDetail
                GetSQL_Update_FCMRegisterDetail = " UPDATE [FCMRegisterDetail] "
                GetSQL_Update_FCMRegisterDetail += " SET "
                ' For ID 3, header 5 and invoice 12 this produces UPDATE [FCMRegisterDetail] SET
                ' [FCMRegisterHeaderID] = 5, [InvoiceID] = 12 WHERE [ID] = 3.
                GetSQL_Update_FCMRegisterDetail &= "  [FCMRegisterHeaderID] = " & .FCMRegisterHeaderID
                GetSQL_Update_FCMRegisterDetail &= ", [InvoiceID] = " & .InvoiceID
                GetSQL_Update_FCMRegisterDetail += " WHERE "
                GetSQL_Update_FCMRegisterDetail += " [ID] "
                GetSQL_Update_FCMRegisterDetail += " = "
                GetSQL_Update_FCMRegisterDetail &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_FCMRegisterDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    Public Shared Function GetSQL_Delete_FCMRegisterDetail(typFCMRegisterDetail As LANTAVIA.Entities.cls_FCMRegisterDetail, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Delete_FCMRegisterDetail = ""
        Try
            ' Only the entity's ID is used; the other fields do not affect which row is targeted.
            GetSQL_Delete_FCMRegisterDetail = " DELETE [FCMRegisterDetail] "
            GetSQL_Delete_FCMRegisterDetail += " WHERE "
            GetSQL_Delete_FCMRegisterDetail &= " [ID] = " & typFCMRegisterDetail.ID
        Catch ex As Exception
            GetSQL_Delete_FCMRegisterDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim with no separator, so it must start with a space and carry
    ''' its own keyword, as the ID overload's " WHERE [ID] = 7" does. An empty condition selects
    ''' every row, of which Populate keeps only the first.
    ''' </summary>
    Public Shared Function GetSQL_FCMRegisterDetail(sCondition As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_FCMRegisterDetail = ""
        Try
            GetSQL_FCMRegisterDetail = " SELECT "
            GetSQL_FCMRegisterDetail += "  [ID] "
            GetSQL_FCMRegisterDetail += ", [FCMRegisterHeaderID] "
            GetSQL_FCMRegisterDetail += ", [InvoiceID] "
            GetSQL_FCMRegisterDetail += " FROM [FCMRegisterDetail] "
            GetSQL_FCMRegisterDetail += sCondition
        Catch ex As Exception
            GetSQL_FCMRegisterDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    Public Shared Function GetFCMRegisterDetail(lFCMRegisterDetailID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_FCMRegisterDetail
        GetFCMRegisterDetail = New LANTAVIA.Entities.cls_FCMRegisterDetail
        Try
            ' The argument is a String, so this call binds to the clause overload rather than
            ' calling itself.
            GetFCMRegisterDetail = GetFCMRegisterDetail(" WHERE [ID] = " & lFCMRegisterDetailID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    Public Shared Function GetFCMRegisterDetail(sSearchClause As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_FCMRegisterDetail
        GetFCMRegisterDetail = New LANTAVIA.Entities.cls_FCMRegisterDetail
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FCMRegisterDetail(sSearchClause, typConnection)
            ' Populate is called with its default row 0, so only the first matching row is
            ' returned. When nothing matches, a blank entity comes back.
            GetFCMRegisterDetail = Populate_FCMRegisterDetail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function


End Class
