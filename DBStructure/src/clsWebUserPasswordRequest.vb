Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

''' <summary>
''' Data access for WebUserPasswordRequest rows. Each write runs in its own transaction on the
''' shared connector, and every error is reported through chlHandler with the calling method's name.
''' </summary>
Public Class clsWebUserPasswordRequest
    ''' <summary>
    ''' Recupera all'interno del database tramite specifico dbaset ricevuto in ingresso tutti
    ''' i beni rispettanti una determinata condizione di ricerca che viene riempito l'objects
    ''' List(Of cls_WebUserPasswordRequest) che verrà ritornata
    ''' </summary>
    ''' <param name="dtsDataset">DataSet: Oggetto contentente i dati ricercati</param>
    ''' <param name="typConnection">IConnectionVars: Oggetto contenente tutte le informazioni sulla connessione</param>
    ''' <returns>List(Of cls_WebUserPasswordRequest): Lista contenente tutti oggetti cls_WebUserPasswordRequest ricercati</returns>
    ''' <remarks>Public Shared Function Populate_WebUserPasswordRequestList(dtsDataset As DataSet, typConnection As IConnectionVars) As List(Of cls_WebUserPasswordRequest)</remarks>
    Public Shared Function Populate_WebUserPasswordRequestList(dtsDataset As DataSet, typConnection As IConnectionVars) As List(Of cls_WebUserPasswordRequest)
        Dim lstWebUserPasswordRequest As New List(Of cls_WebUserPasswordRequest) 'Oggetto ritornato dalla funzione

        Try
            ' DatasetIsEmpty gives three outcomes. False means rows are present. True means no
            ' rows and falls through to return an empty list. Error is reported using the
            ' connector's stored exception.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.False

                    ' Only the first table of the DataSet is read.
                    For Each rowWebUserPasswordRequest As DataRow In dtsDataset.Tables(0).Rows
                        Dim typWebUserPasswordRequest As New cls_WebUserPasswordRequest

                        ' ID, WebUserID and RequestID are read without a DBNull check, so a null
                        ' in any of them raises an exception. That exception is reported by the
                        ' Catch, and the list built so far is returned.
                        typWebUserPasswordRequest.ID = rowWebUserPasswordRequest("ID")
                        typWebUserPasswordRequest.WebUserID = rowWebUserPasswordRequest("WebUserID")
                        typWebUserPasswordRequest.RequestID = rowWebUserPasswordRequest("RequestID")
                        ' A null RequestDateTime leaves the property at whatever value the new
                        ' object already holds.
                        If Not IsDBNull(rowWebUserPasswordRequest("RequestDateTime")) Then typWebUserPasswordRequest.RequestDateTime = rowWebUserPasswordRequest("RequestDateTime")


                        lstWebUserPasswordRequest.Add(typWebUserPasswordRequest)
                        rowWebUserPasswordRequest = Nothing
                    Next
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    'Si è verificato un errore nel controllo del datareader
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        ' On any error the list can be empty or partly filled. Callers cannot tell this apart from
        ' a search with fewer matches.
        Return lstWebUserPasswordRequest
    End Function
    ''' <summary>
    ''' Aggiorna un determinato cls_WebUserPasswordRequest all'interno del database
    ''' </summary>
    ''' <param name="typWebUserPasswordRequest">cls_WebUserPasswordRequest: Oggetto da modificare</param>
    ''' <param name="typConnection">IConnectionVars: Oggetto contenente tutte le informazioni sulla connessione</param>
    ''' <returns>Restituisce TRUE se l'aggiornamento è andato a buon fine, FALSE altrimenti</returns>
    ''' <remarks>Public Shared Function UpdateWebUserPasswordRequest(typWebUserPasswordRequest As cls_WebUserPasswordRequest, typConnection As IConnectionVars) As Boolean</remarks>
    Public Shared Function UpdateWebUserPasswordRequest(typWebUserPasswordRequest As cls_WebUserPasswordRequest, typConnection As IConnectionVars) As Boolean
        Dim blnOK As Boolean = False

        Try
            ' The transaction must begin before ExecTransaction so that a failed statement can be
            ' rolled back.
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Update_WebUserPasswordRequest(typWebUserPasswordRequest, typConnection)
            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnOK Then
                ' A commit is tried only if the statement succeeded. A failed commit also sets
                ' blnOK to False, which leads to the rollback below.
                blnOK = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnOK Then
                ' The rollback happens before the error is reported, so the handler runs after the
                ' transaction has been undone.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception thrown at any step, including BeginTransaction, also leads to a
            ' rollback before reporting.
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' True only when both the statement and the commit succeeded.
        Return blnOK
    End Function
    ''' <summary>
    ''' Inserisce un determinato oggetto cls_WebUserPasswordRequest all'interno del database
    ''' </summary>
    ''' <param name="typWebUserPasswordRequest">cls_WebUserPasswordRequest: Oggetto da inserire</param>
    ''' <param name="typConnection">IConnectionVars: Oggetto contenente tutte le informazioni sulla connessione</param>
    ''' <returns>Restituisce TRUE se l'inserimento è andato a buon fine, FALSE altrimenti</returns>
    ''' <remarks>Public Shared Function InsertWebUserPasswordRequest(typWebUserPasswordRequest As cls_WebUserPasswordRequest, typConnection As IConnectionVars) As Boolean</remarks>
    Public Shared Function InsertWebUserPasswordRequest(typWebUserPasswordRequest As cls_WebUserPasswordRequest, typConnection As IConnectionVars) As Boolean
        Dim blnOK As Boolean = False

        Try
            typConnection.dbcConnector.BeginTransaction()
            ' The insert statement does not write the ID column, and the object's ID is not
            ' changed afterwards, so a saved new request keeps the ID it had before.
            Dim sSQL As String = GetSQL_Insert_WebUserPasswordRequest(typWebUserPasswordRequest, typConnection)
            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnOK Then
                blnOK = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Of the write methods, only the insert clears the connector's stored error after
                ' reporting it.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnOK
    End Function
    ''' <summary>
    ''' Determina se l'oggetto cls_WebUserPasswordRequest deve essere inserito o modificato all'interno del database
    ''' </summary>
    ''' <param name="typWebUserPasswordRequest">cls_WebUserPasswordRequest: Oggetto da inserire/modificare</param>
    ''' <param name="typConnection">IConnectionVars: Oggetto contenente tutte le informazioni sulla connessione</param>
    ''' <returns>Restituisce TRUE se l'operazione (INSERT/UPDATE) è andata a buon fine, FALSE altrimenti</returns>
    ''' <remarks>Public Shared Function SaveWebUserPasswordRequest(typWebUserPasswordRequest As cls_WebUserPasswordRequest, typConnection As IConnectionVars) As Boolean</remarks>
    Public Shared Function SaveWebUserPasswordRequest(typWebUserPasswordRequest As cls_WebUserPasswordRequest, typConnection As IConnectionVars) As Boolean
        ' Save returns whatever the chosen insert or update returns.
        Dim blnOK As Boolean = False

        ' An ID of 0 from the lookup is taken to mean that no row with this ID exists, so the
        ' object is inserted. Any other ID leads to an update of the row with that ID.
        If GetWebUserPasswordRequest(typWebUserPasswordRequest.ID, typConnection).ID = 0 Then
            blnOK = InsertWebUserPasswordRequest(typWebUserPasswordRequest, typConnection)
        Else
            blnOK = UpdateWebUserPasswordRequest(typWebUserPasswordRequest, typConnection)
        End If

        Return blnOK
    End Function
    ''' <summary>
    ''' Elimina all'interno del database i cls_WebUserPasswordRequest associati ad un utente
    ''' </summary>
    ''' <param name="typWebUser">cls_WebUser: Oggetto Utente</param>
    ''' <param name="typConnection">IConnectionVars: Oggetto contenente tutte le informazioni sulla connessione</param>
    ''' <returns>Restituisce TRUE se l'eliminazione è andata a buon fine, FALSE altrimenti</returns>
    ''' <remarks>Public Shared Function DeleteWebUserPasswordRequests(typWebUser As cls_WebUser, typConnection As IConnectionVars) As Boolean</remarks>
    Public Shared Function DeleteWebUserPasswordRequests(typWebUser As cls_WebUser, typConnection As IConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Dim strSQL As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()

            ' The overload that takes a cls_WebUser is used here, so the statement removes every
            ' request of that user, not a single row.
            strSQL = GetSQL_Delete_WebUserPasswordRequest(typWebUser, typConnection)
            blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)

            If blnOK Then
                blnOK = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' True only when both the delete and the commit succeeded. A user with no requests still
        ' goes through the same commit path.
        Return blnOK
    End Function
    ''' <summary>
    ''' Genera la stringa di codice SQL per l'inserimento del record corrispondente al cls_WebUserPasswordRequest all'interno del database
    ''' </summary>
    ''' <param name="typWebUserPasswordRequest">cls_WebUserPasswordRequest: Oggetto da inserire</param>
    ''' <param name="typConnection">IConnectionVars: Oggetto contenente tutte le informazioni sulla connessione</param>
    ''' <returns>Restituisce una stringa formattata SQL corretta per l'istruzione di inserimento</returns>
    ''' <remarks>Public Shared Function GetSQL_Insert_WebUserPasswordRequest(typWebUserPasswordRequest As cls_WebUserPasswordRequest, typConnection As IConnectionVars) As String</remarks>
    Public Shared Function GetSQL_Insert_WebUserPasswordRequest(typWebUserPasswordRequest As cls_WebUserPasswordRequest, typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typWebUserPasswordRequest

                strSQL = " INSERT INTO [WebUserPasswordRequest] "
                strSQL &= " ( "
                strSQL &= "  [WebUserID] "
                strSQL &= ", [RequestID] "
                strSQL &= ", [RequestDateTime] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .WebUserID
                ' RequestID is written as quoted text from its ToString form. The same form is
                ' used in the update.
                strSQL &= ", '" & .RequestID.ToString() & "'"
                ' The date is formatted by the connector's Date2SQL, so the literal matches what
                ' that connector expects.
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.RequestDateTime)
                strSQL &= " ) "


            End With
        Catch ex As Exception
            ' On failure the error is reported and raised again, so the caller does not run
            ' another statement in place of the insert.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Throw
        End Try

        Return strSQL
    End Function
    ''' <summary>
    ''' Genera la stringa di codice SQL per l'aggiornamento del record corrispondente al cls_WebUserPasswordRequest all'interno del database
    ''' </summary>
    ''' <param name="typWebUserPasswordRequest">cls_WebUserPasswordRequest: Oggetto da aggiornare</param>
    ''' <param name="typConnection">IConnectionVars: Oggetto contenente tutte le informazioni sulla connessione</param>
    ''' <returns>Restituisce una stringa formattata SQL corretta per l'istruzione di modifica</returns>
    ''' <remarks>Public Shared Function GetSQL_Update_WebUserPasswordRequest(typWebUserPasswordRequest As cls_WebUserPasswordRequest, typConnection As IConnectionVars) As String</remarks>
    Public Shared Function GetSQL_Update_WebUserPasswordRequest(typWebUserPasswordRequest As cls_WebUserPasswordRequest, typConnection As IConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typWebUserPasswordRequest
                strSQL = " UPDATE [WebUserPasswordRequest] "
                strSQL &= " SET "
                ' Every column except ID is rewritten. ID is used only to pick the row.
                strSQL &= " [WebUserID] = " & .WebUserID
                strSQL &= ", [RequestID] = '" & .RequestID.ToString() & "'"
                strSQL &= ", [RequestDateTime] = " & typConnection.dbcConnector.Date2SQL(.RequestDateTime)
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID

            End With
        Catch ex As Exception
            ' As with the insert, a failure is reported and raised again, so the caller does
            ' not run another statement in place of the update.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Throw
        End Try

        Return strSQL
    End Function
    ''' <summary>
    ''' Genera la stringa di codice SQL per l'eliminazione del record corrispondente al cls_WebUserPasswordRequest all'interno del database
    ''' </summary>
    ''' <param name="typWebUserPasswordRequest">cls_WebUserPasswordRequest: Oggetto da eliminare</param>
    ''' <param name="typConnection">IConnectionVars: Oggetto contenente tutte le informazioni sulla connessione</param>
    ''' <returns>Restituisce una stringa formattata SQL corretta per l'istruzione di eliminazione</returns>
    ''' <remarks>Public Shared Function GetSQL_Delete_WebUserPasswordRequest(typWebUserPasswordRequest As cls_WebUserPasswordRequest, typConnection As IConnectionVars) As String</remarks>
    Public Shared Function GetSQL_Delete_WebUserPasswordRequest(typWebUserPasswordRequest As cls_WebUserPasswordRequest, typConnection As IConnectionVars) As String
        Dim strSQL As String

        Try
            strSQL = " DELETE [WebUserPasswordRequest] "
            strSQL &= " WHERE "
            ' This overload deletes at most the single row whose ID matches the object's ID.
            strSQL &= " [ID] = " & typWebUserPasswordRequest.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function
    ''' <summary>
    ''' Genera la stringa di codice SQL per l'eliminazione dei cls_WebUserPasswordRequest associati ad un utente
    ''' </summary>
    ''' <param name="typWebUser">cls_WebUser: Oggetto Utente</param>
    ''' <param name="typConnection">IConnectionVars: Oggetto contenente tutte le informazioni sulla connessione</param>
    ''' <returns>Restituisce una stringa formattata SQL corretta per l'istruzione di eliminazione</returns>
    ''' <remarks>Public Shared Function GetSQL_Delete_WebUserPasswordRequest(typWebUser As cls_WebUser, typConnection As IConnectionVars) As String</remarks>
    Public Shared Function GetSQL_Delete_WebUserPasswordRequest(typWebUser As cls_WebUser, typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [WebUserPasswordRequest] "
            strSQL &= " WHERE "
            ' This overload deletes every row for the user's ID. The two delete overloads are
            ' chosen by parameter type alone.
            strSQL &= " [WebUserID] = " & typWebUser.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function
    ''' <summary>
    ''' Genera la stringa di codice SQL per la ricerca dei record nel database
    ''' </summary>
    ''' <param name="typConnection">IConnectionVars: Oggetto contenente tutte le informazioni sulla connessione</param>
    ''' <param name="sCondition">String: Condizione di ricerca</param>
    ''' <returns>Restituisce una stringa formattata SQL corretta per l'istruzione di ricerca</returns>
    ''' <remarks>Public Shared Function GetSQL_WebUserPasswordRequest(typConnection As IConnectionVars, Optional sCondition As String = "") As String</remarks>
    Public Shared Function GetSQL_WebUserPasswordRequest(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        Dim strSQL As String

        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [WebUserID] "
            strSQL &= ", [RequestID] "
            strSQL &= ", [RequestDateTime] "
            strSQL &= " FROM [WebUserPasswordRequest] "
            ' The condition is appended right after the table name with no separator or keyword.
            ' It must start with a space and carry its own WHERE, for example " WHERE [ID] = 5".
            ' The default empty string selects every row.
            strSQL &= sCondition
        Catch ex As Exception
            ' A failure returns a LogCriticalError call in place of the SELECT, which the caller
            ' then runs as its query.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Ritorna il cls_WebUserPasswordRequest con l'identificativo indicato
    ''' </summary>
    ''' <param name="lWebUserPasswordRequestID">Long: Identificativo dell'oggetto cercato</param>
    ''' <param name="typConnection">IConnectionVars: Oggetto contenente tutte le informazioni sulla connessione</param>
    ''' <returns>Un oggetto cls_WebUserPasswordRequest che rappresenta l'ricercato</returns>
    ''' <remarks>Public Shared Function GetWebUserPasswordRequest(lWebUserPasswordRequestID As Long, typConnection As IConnectionVars) As cls_WebUserPasswordRequest</remarks>
    Public Shared Function GetWebUserPasswordRequest(lWebUserPasswordRequestID As Long, typConnection As IConnectionVars) As cls_WebUserPasswordRequest
        Dim typWebUserPasswordRequest As New cls_WebUserPasswordRequest

        Try
            ' The numeric ID becomes the text condition " WHERE [ID] = 42" for the overload that
            ' takes a search clause.
            typWebUserPasswordRequest = GetWebUserPasswordRequest(" WHERE [ID] = " & lWebUserPasswordRequestID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWebUserPasswordRequest
    End Function

    ''' <summary>
    ''' Ritorna il primo cls_WebUserPasswordRequest ricercato attraverso la Clausola WHERE
    ''' </summary>
    ''' <param name="sSearchClause">String: Condizione di ricerca</param>
    ''' <param name="typConnection">IConnectionVars: Oggetto contenente tutte le informazioni sulla connessione</param>
    ''' <returns>Un oggetto cls_WebUserPasswordRequest che rappresenta l'ricercato</returns>
    ''' <remarks>Public Shared Function GetWebUserPasswordRequest(sSearchClause As String, typConnection As IConnectionVars) As cls_WebUserPasswordRequest</remarks>
    Public Shared Function GetWebUserPasswordRequest(sSearchClause As String, typConnection As IConnectionVars) As cls_WebUserPasswordRequest
        Try
            Dim strSQL As String = GetSQL_WebUserPasswordRequest(typConnection, sSearchClause)
            Dim lstWebUserPasswordRequest As List(Of cls_WebUserPasswordRequest) = Populate_WebUserPasswordRequestList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

            If lstWebUserPasswordRequest.Count > 0 Then
                ' Only the first row is returned. The query has no ORDER BY, so with several
                ' matching rows the database decides which one comes first.
                Return lstWebUserPasswordRequest(0)
            Else
                ' When nothing matches, a new, unsaved object is returned instead of Nothing. Save
                ' relies on this, reading its ID of 0 as "not found".
                Return New cls_WebUserPasswordRequest
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return New cls_WebUserPasswordRequest
        End Try
    End Function

End Class
