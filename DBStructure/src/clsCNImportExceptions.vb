''' <summary>
''' The exceptions raised while importing a consignment (TMS_CNImportExceptions).
''' </summary>
Public Class clsCNImportExceptions

    ''' <summary>
    ''' Saves the consignment's import exceptions under its ID: new ones are added and take their
    ''' ID, stored ones get their cleared flag updated. Runs in the caller's open transaction.
    ''' </summary>
    Public Shared Function SaveConsignmentExceptions(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' A consignment with no exception list has nothing to save, and that counts as
            ' success.
            If typConsignment.ConsignmentExceptions Is Nothing Then Return True
            For Each typException As cls_TMS_CNImportExceptions In typConsignment.ConsignmentExceptions
                ' Each exception is stamped with the consignment's current ID before it is
                ' written, so exceptions collected before the consignment was stored still end up
                ' attached to it.
                typException.ConsignmentID = typConsignment.ID
                ' An ID above zero marks a row that is already stored; only its consignment and
                ' cleared flag are rewritten, and its logged details stay as first saved.
                If typException.ID > 0 Then
                    If Not typConnection.dbcConnector.ExecTransaction("UPDATE [TMS_CNImportExceptions] SET [ConsignmentID] = @ConsignmentID, [IsExceptionCleared] = @IsExceptionCleared WHERE [ID] = @ID",
                                                                      New Hashtable From {{"@ConsignmentID", typException.ConsignmentID}, {"@IsExceptionCleared", CInt(typException.IsExceptionCleared)}, {"@ID", typException.ID}}) Then Return False
                Else
                    ' An unset Date is 1 January of year 1, so a LogWhen that was never filled in
                    ' is logged as the current time instead; missing strings are saved as empty
                    ' text.
                    Dim htParameters As New Hashtable From {{"@ConsignmentID", typException.ConsignmentID}, {"@LogWhen", If(typException.LogWhen.Year > 1, typException.LogWhen, Date.Now)},
                                                           {"@RawDataLine", If(typException.RawDataLine, "")}, {"@ErrorMessage", If(typException.ErrorMessage, "")},
                                                           {"@TypeID", typException.ConsignmentImportExceptionTypeID}, {"@IsExceptionCleared", CInt(typException.IsExceptionCleared)},
                                                           {"@FileName", If(typException.FileName, "")}}
                    If Not typConnection.dbcConnector.ExecTransaction("INSERT INTO [TMS_CNImportExceptions] ([ConsignmentID], [LogWhen], [RawDataLine], [ErrorMessage], [ConsignmentImportExceptionTypeID], [IsExceptionCleared], [FileName]) " &
                                                                      "VALUES (@ConsignmentID, @LogWhen, @RawDataLine, @ErrorMessage, @TypeID, @IsExceptionCleared, @FileName)", htParameters) Then Return False
                    ' The identity is read straight after the insert, so no other insert may run
                    ' on the connection in between.
                    typException.ID = typConnection.dbcConnector.Identity()
                End If
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Statements already run in this loop are not undone here; whether they are rolled back is
        ' up to the caller's transaction.
        Return False
    End Function

End Class
