' Builds the SQL text for inserting, updating and deleting [FMS_JournalHeader] rows, and reads one
' header back into a cls_FMS_JournalHeader together with its lines. The insert and the select
' share _sColumns, so the column names come from one array. [ID] is not in that array: on insert
' the database assigns it, and the select names it separately. The GetSQL_ functions only return
' text, and the caller runs it in a batch or transaction of its own.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' GL journal headers ([FMS_JournalHeader]); their lines are clsJournalDetail's.
''' </summary>
Public Class clsJournalHeader

    ''' <summary>
    ''' These 24 names set the column order of the INSERT, and the VALUES list in
    ''' GetSQL_Insert_FMS_JournalHeader is written in exactly that order. Adding, removing or moving
    ''' a name here needs the same change there, or values land in the wrong columns.
    ''' </summary>
    Private Shared ReadOnly _sColumns() As String = {"JournalNo", "JournalTypeID", "JournalDate", "JournalDescription", "JournalReference", "BatchNo", "FolioNo", "GL_PeriodID", "Amount", "TaxAmount", "TaxOverrideFlag", "SalePurchaseFlag", "IsBankRec", "ReviewProcessStatusID", "ReverseJournalReferenceID", "Active", "CreatedByID", "CreatedDate", "ApprovedByID", "ApprovedDate", "PostedByID", "PostedDate", "LastUpdateByID", "LastUpdateDate"}

#Region "SQL Functions"

    ''' <summary>
    ''' The insert of one header. With bNewJournal the created and last-update dates are the
    ''' server's time, else those of the object. Read the new ID with dbcConnector.Identity.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_JournalHeader(ByVal typJournal As cls_FMS_JournalHeader, ByVal bNewJournal As Boolean, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typJournal
                ' GETDATE() is placed in the text unquoted, so the database evaluates it at run
                ' time. A copied journal (bNewJournal False) keeps its stored CreatedDate and
                ' LastUpdateDate instead.
                Dim sCreated As String = If(bNewJournal, "GETDATE()", typConnection.dbcConnector.Date2SQL(.CreatedDate))
                Dim sUpdated As String = If(bNewJournal, "GETDATE()", typConnection.dbcConnector.Date2SQL(.LastUpdateDate))
                sSQL = " INSERT INTO [FMS_JournalHeader] ([" & String.Join("], [", _sColumns) & "]) VALUES ( "
                sSQL &= typConnection.dbcConnector.Str2SQL(.JournalNo)
                sSQL &= ", " & .JournalTypeID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.JournalDate)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.JournalDescription)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.JournalReference)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BatchNo)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FolioNo)
                sSQL &= ", " & .GL_PeriodID
                ' Invariant culture always writes a dot as the decimal separator. For example,
                ' 1234.5 stays "1234.5" rather than becoming "1234,5" under a comma culture, which
                ' SQL would read as two values.
                sSQL &= ", " & .Amount.ToString(Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .TaxAmount.ToString(Globalization.CultureInfo.InvariantCulture)
                ' CInt writes the flag's numeric value rather than its enum name, so the column
                ' receives a number.
                sSQL &= ", " & CInt(.TaxOverrideFlag)
                sSQL &= ", " & CInt(.SalePurchaseFlag)
                sSQL &= ", " & CInt(.IsBankRec)
                sSQL &= ", " & .ReviewProcessStatusID
                sSQL &= ", " & .ReverseJournalReferenceID
                sSQL &= ", " & CInt(.Active)
                sSQL &= ", " & .CreatedByID
                sSQL &= ", " & sCreated
                sSQL &= ", " & .ApprovedByID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ApprovedDate)
                sSQL &= ", " & .PostedByID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.PostedDate)
                ' A new journal records its creator as the last updater, so CreatedByID fills both
                ' user columns.
                sSQL &= ", " & If(bNewJournal, .CreatedByID, .LastUpdateByID)
                sSQL &= ", " & sUpdated
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' After an exception, the caller gets an EXEC of LogCriticalError with this method's
            ' name instead of the insert. The error itself is reported through the handler.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


    ''' <summary>
    ''' Sets a generated journal's total, date and period once its lines are written.
    ''' </summary>
    Public Shared Function GetSQL_UpdateAmountAndDate(ByVal decAmount As Decimal, ByVal lJournalID As Long, ByVal dtJournalDate As Date, ByVal lGLPeriodID As Long, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE [FMS_JournalHeader] "
            sSQL &= " SET [Amount] = " & decAmount.ToString(Globalization.CultureInfo.InvariantCulture)
            sSQL &= ", [JournalDate] = " & typConnection.dbcConnector.Date2SQL(dtJournalDate)
            sSQL &= ", [GL_PeriodID] = " & lGLPeriodID
            ' The trailing line break lets this statement be appended to others in one batch, like
            ' GetSQL_UpdateJournalStatus.
            sSQL &= " WHERE [ID] = " & lJournalID & " " & vbNewLine
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Sets a journal's review status, stamped with lUserID (the handler's user when 0); ends with
    ''' a line break so that several go in one batch.
    ''' </summary>
    Public Shared Function GetSQL_UpdateJournalStatus(ByVal lJournalID As Long, ByVal lStatusID As Long, ByVal typConnection As IConnectionVars, Optional ByVal lUserID As Long = 0) As String
        Dim sSQL As String = ""
        Try
            If lUserID = 0 Then lUserID = typConnection.chlHandler.UserID
            sSQL = " UPDATE [FMS_JournalHeader] "
            sSQL &= " SET [ReviewProcessStatusID] = " & lStatusID
            ' The last-update time is the server's clock, not the client's.
            sSQL &= ", [LastUpdateDate] = GETDATE() "
            sSQL &= ", [LastUpdateByID] = " & lUserID
            sSQL &= " WHERE [ID] = " & lJournalID & " " & vbNewLine
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only the header row is removed. Its lines in clsJournalDetail's table are not touched by
    ''' this statement. The text ends with a line break so it can be batched.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_JournalHeader(ByVal typJournal As cls_FMS_JournalHeader, ByVal typConnection As IConnectionVars) As String
        Return " DELETE FROM [FMS_JournalHeader] WHERE [ID] = " & typJournal.ID & " " & vbNewLine
    End Function

#End Region

#Region "Get Routines"

    ''' <summary>
    ''' The journal with its lines, or an empty one when not found.
    ''' </summary>
    Public Shared Function GetFMS_JournalHeader(ByVal lJournalID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_JournalHeader
        Dim typJournal As New cls_FMS_JournalHeader
        Try
            ' The ID is passed as a parameter, and the filter is on [ID], so at most the first row
            ' is read.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [ID], [" & String.Join("], [", _sColumns) & "] FROM [FMS_JournalHeader] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lJournalID}})
            ' Only the False case (rows present) loads data. Error is reported, and an empty
            ' result falls through, so either way the caller gets the object exactly as
            ' constructed.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(0)
                        typJournal.ID = CLng(.Item("ID"))
                        typJournal.JournalNo = .Item("JournalNo").ToString
                        ' Val reads NULL (which ToString turns into "") as 0, so missing numeric
                        ' columns become 0 rather than raising an error.
                        typJournal.JournalTypeID = Val(.Item("JournalTypeID").ToString)
                        ' A NULL date is skipped, so the property keeps the value it had on the
                        ' new object.
                        If Not IsDBNull(.Item("JournalDate")) Then typJournal.JournalDate = CDate(.Item("JournalDate"))
                        typJournal.JournalDescription = .Item("JournalDescription").ToString
                        typJournal.JournalReference = .Item("JournalReference").ToString
                        typJournal.BatchNo = .Item("BatchNo").ToString
                        typJournal.FolioNo = .Item("FolioNo").ToString
                        typJournal.GL_PeriodID = Val(.Item("GL_PeriodID").ToString)
                        typJournal.Amount = CDec(Val(.Item("Amount").ToString))
                        typJournal.TaxAmount = Val(.Item("TaxAmount").ToString)
                        typJournal.TaxOverrideFlag = CType(Val(.Item("TaxOverrideFlag").ToString), YesNoType)
                        typJournal.SalePurchaseFlag = CType(Val(.Item("SalePurchaseFlag").ToString), YesNoType)
                        typJournal.IsBankRec = CType(Val(.Item("IsBankRec").ToString), YesNoType)
                        typJournal.ReviewProcessStatusID = Val(.Item("ReviewProcessStatusID").ToString)
                        typJournal.ReverseJournalReferenceID = Val(.Item("ReverseJournalReferenceID").ToString)
                        typJournal.Active = CType(Val(.Item("Active").ToString), YesNoType)
                        typJournal.CreatedByID = Val(.Item("CreatedByID").ToString)
                        If Not IsDBNull(.Item("CreatedDate")) Then typJournal.CreatedDate = CDate(.Item("CreatedDate"))
                        typJournal.ApprovedByID = Val(.Item("ApprovedByID").ToString)
                        If Not IsDBNull(.Item("ApprovedDate")) Then typJournal.ApprovedDate = CDate(.Item("ApprovedDate"))
                        typJournal.PostedByID = Val(.Item("PostedByID").ToString)
                        If Not IsDBNull(.Item("PostedDate")) Then typJournal.PostedDate = CDate(.Item("PostedDate"))
                        typJournal.LastUpdateByID = Val(.Item("LastUpdateByID").ToString)
                        If Not IsDBNull(.Item("LastUpdateDate")) Then typJournal.LastUpdateDate = CDate(.Item("LastUpdateDate"))
                    End With
                    ' The lines are loaded with the ID just read, so this runs only when a header
                    ' was found.
                    typJournal.JournalDetail = clsJournalDetail.GetJournalDetail(typJournal.ID, typConnection)
            End Select
        Catch ex As Exception
            ' An exception part-way through returns whatever fields were already set.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typJournal
    End Function

#End Region

End Class
