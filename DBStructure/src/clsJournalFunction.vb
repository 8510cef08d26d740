Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' Saving GL journals (header and lines) and setting their review status.
''' </summary>
Public Class clsJournalFunction

    ''' <summary>
    ''' Inserts a journal header with its lines and sets its ID. With bReverseJournal it also saves
    ''' typNewReverseJournal: the journal's reverse (every amount negated) of type lJournalTypeID,
    ''' referring to it. Both are dated dtJournalDate. bWithinTxn runs in the caller's transaction,
    ''' else in its own. eMode is the opening mode of the screen that saves (enumCancel when a
    ''' journal is cancelled).
    ''' </summary>
    Public Shared Function SaveJournal(ByVal typJournal As cls_FMS_JournalHeader, ByRef typNewReverseJournal As cls_FMS_JournalHeader, ByVal bReverseJournal As Boolean, ByVal eMode As enumFormOpeningMode,
                                       ByVal dtJournalDate As Date, ByVal lJournalTypeID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bResult As Boolean = True
        Try
            If Not bWithinTxn Then bResult = typConnection.dbcConnector.BeginTransaction()
            typJournal.JournalDate = dtJournalDate
            If bResult Then bResult = InsertJournal(typJournal, typConnection)
            If bResult AndAlso bReverseJournal Then
                typNewReverseJournal = typJournal.Clone
                With typNewReverseJournal
                    .ID = 0
                    .JournalTypeID = lJournalTypeID
                    .ReverseJournalReferenceID = typJournal.ID
                    .Amount = -.Amount
                    .TaxAmount = -.TaxAmount
                    Dim lstLines As New List(Of cls_FMS_JournalDetail)
                    For Each typLine As cls_FMS_JournalDetail In typJournal.JournalDetail
                        Dim typReverseLine As cls_FMS_JournalDetail = CType(typLine.GetType.GetMethod("MemberwiseClone", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(typLine, Nothing), cls_FMS_JournalDetail)
                        typReverseLine.ID = 0
                        typReverseLine.Amount = Decimal.Negate(typLine.Amount)
                        typReverseLine.EnteredAmount = -typLine.EnteredAmount
                        lstLines.Add(typReverseLine)
                    Next
                    .JournalDetail = lstLines.ToArray
                End With
                bResult = InsertJournal(typNewReverseJournal, typConnection)
            End If
            If Not bWithinTxn Then
                If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
                If Not bResult Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Inserts the header, then its lines (numbered from 1) under the new ID, in the open transaction.
    ''' </summary>
    Private Shared Function InsertJournal(ByVal typJournal As cls_FMS_JournalHeader, ByVal typConnection As IConnectionVars) As Boolean
        If Not typConnection.dbcConnector.ExecTransaction(clsJournalHeader.GetSQL_Insert_FMS_JournalHeader(typJournal, True, typConnection)) Then Return False
        typJournal.ID = typConnection.dbcConnector.Identity
        If typJournal.ID < 1 Then Return False
        For i As Integer = 0 To typJournal.JournalDetail.Length - 1
            typJournal.JournalDetail(i).JournalHeaderID = typJournal.ID
            typJournal.JournalDetail(i).JournalLineNo = i + 1
            If Not typConnection.dbcConnector.ExecTransaction(clsJournalDetail.GetSQL_Insert_FMS_JournalDetail(typJournal.JournalDetail(i), typConnection)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Sets a journal's review status (and, when lReverseJournalID is above 0, the journal it is
    ''' reversed by). bWithinTxn runs in the caller's transaction, else on its own.
    ''' </summary>
    Public Shared Function SetJournalStatus(ByVal lJournalID As Long, ByVal lStatusID As Long, ByVal typConnection As IConnectionVars, Optional ByVal lReverseJournalID As Long = 0, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Try
            Dim sSQL As String = clsJournalHeader.GetSQL_UpdateJournalStatus(lJournalID, lStatusID, typConnection)
            Dim htParameters As New Hashtable From {{"@ReverseJournalID", lReverseJournalID}, {"@JournalID", lJournalID}}
            If lReverseJournalID > 0 Then sSQL &= " UPDATE [FMS_JournalHeader] SET [ReverseJournalReferenceID] = @ReverseJournalID WHERE [ID] = @JournalID " & vbNewLine
            If bWithinTxn Then Return typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            Return clsCommonFunctions.CompleteTransaction(typConnection, sSQL, htParameters)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
