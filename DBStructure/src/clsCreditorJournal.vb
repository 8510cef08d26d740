' Maps rows of the FMS_CreditorJournal table to and from the creditor journal entity, and builds
' the SQL text to select, insert, update, delete and change the status of those rows. Reads go
' through GetFMS_CreditorJournal, which builds a SELECT with GetSQL_FMS_CreditorJournal, fills the
' entity from the first row with Populate_FMS_CreditorJournal, then attaches the creditor and its
' two addresses with PopulateCreditor. Inserts and updates run inside a transaction on the
' connector held by typConnection: the journal statement runs first, then the distributions are
' saved, then the transaction is committed. A false result at any step rolls back and is reported.
' Exceptions are reported through the connection's handler and are not rethrown, so callers
' receive a default value: an empty string, False or an unfilled entity.
Option Compare Binary
Option Explicit On 
Option Infer Off
Imports System.Reflection

''' <summary>
''' Holds no state; every member is Shared and takes the connection vars, which carry the connector,
''' the open transaction and the error and message handlers.
''' </summary>
Public Class clsCreditorJournal


    ''' <summary>
    ''' Populates the FMS_CreditorJournal entity from the dataset
    ''' </summary>
    Public Shared Function Populate_FMS_CreditorJournal(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_FMS_CreditorJournal

        ' The entity is created before the Try, so callers get a non-Nothing object even when the
        ' dataset is empty or mapping fails; in those cases its fields keep their defaults.
        Populate_FMS_CreditorJournal = New LANTAVIA.Entities.cls_FMS_CreditorJournal

        Try

            Dim yndEmpty As LANTAVIA.Enums.TrueFalseErrorType
            ' DatasetIsEmpty has three outcomes: Error is reported with the connector's last
            ' exception, and _True (no rows) returns the blank entity without any message.
            yndEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If yndEmpty = LANTAVIA.Enums.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            ElseIf yndEmpty = LANTAVIA.Enums.TrueFalseErrorType._True Then
                Exit Function
            End If

            ' lRow chooses which row of the first table is mapped. A DBNull in any column except
            ' the two dates fails its conversion and jumps to the Catch, so every field after it
            ' stays unset.
            With dtsDataset.Tables(0).Rows(lRow)

                Populate_FMS_CreditorJournal.ID = .Item("ID")
                ' ToString turns a DBNull JournalNo or Reference into an empty string instead of
                ' throwing.
                Populate_FMS_CreditorJournal.JournalNo = .Item("JournalNo").ToString
                Populate_FMS_CreditorJournal.InvoiceID = .Item("InvoiceID")
                Populate_FMS_CreditorJournal.ReasonID = .Item("ReasonID")
                Populate_FMS_CreditorJournal.JournalUpdated = .Item("JournalUpdated")
                Populate_FMS_CreditorJournal.IsDistributed = .Item("IsDistributed")
                Populate_FMS_CreditorJournal.CreditorID = .Item("CreditorID")
                Populate_FMS_CreditorJournal.Amount = .Item("Amount")
                ' Only the two dates are null-checked. A null date leaves the entity's default
                ' value, and the insert and update builders later pass that value to Date2SQL.
                If Not IsDBNull(.Item("JournalDate")) Then Populate_FMS_CreditorJournal.JournalDate = .Item("JournalDate")
                If Not IsDBNull(.Item("DueDate")) Then Populate_FMS_CreditorJournal.DueDate = .Item("DueDate")
                Populate_FMS_CreditorJournal.GLPeriodID = .Item("GLPeriodID")
                Populate_FMS_CreditorJournal.StatusID = .Item("StatusID")
                Populate_FMS_CreditorJournal.CurrencyID = .Item("CurrencyID")
                Populate_FMS_CreditorJournal.ExchangeRate = .Item("ExchangeRate")
                Populate_FMS_CreditorJournal.Reference = .Item("Reference").ToString
            End With


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Populates Creditor entity of Creditor Journal Object
    ''' </summary>
    Friend Shared Sub PopulateCreditor(ByVal typCreditorJournal As LANTAVIA.Entities.cls_FMS_CreditorJournal, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim typCreditor As LANTAVIA.Entities.cls_Creditor = Nothing
            Dim sSQL As String = ""

            ' CreditorID is appended unquoted as a number, giving for example " WHERE ID = 42".
            sSQL = clsCreditor.GetSQL_Creditor(" WHERE ID = " & typCreditorJournal.CreditorID, typConnection)
            ' Only row 0 of the creditor query is mapped.
            typCreditor = clsCreditor.Populate_Creditor(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

            ' The address lookups need PostalAddressID and OperationalAddressID, so they must run
            ' after Populate_Creditor has filled the creditor.
            clsAddress.GetAddress(typConnection, typCreditor.PostalAddressID, typCreditor.PostalAddress)
            clsAddress.GetAddress(typConnection, typCreditor.OperationalAddressID, typCreditor.OperationalAddress)

            ' The creditor is attached only after both addresses are loaded; an exception earlier
            ' leaves the journal's _Creditor as it was.
            typCreditorJournal._Creditor = typCreditor

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


    ''' <summary>
    ''' Update the entity data into FMS_CreditorJournal table.
    ''' </summary>
    Public Shared Function UpdateFMS_CreditorJournal(ByVal typFMS_CreditorJournal As LANTAVIA.Entities.cls_FMS_CreditorJournal, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        ' Starts False so that a failure before ExecTransaction returns False.
        Dim bCompleted As Boolean = False

        Try

            Dim sSQL As String = ""

            ' The transaction opens before the UPDATE so the journal row and its distributions are
            ' committed or rolled back together.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_FMS_CreditorJournal(typFMS_CreditorJournal, typConnection)
            bCompleted = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Each step runs only if the previous one succeeded. SaveJournalDistributions is
            ' called while the transaction is still open on the same connector.
            If bCompleted Then bCompleted = clsCreditorJournalDistribution.SaveJournalDistributions(typFMS_CreditorJournal, typConnection)

            ' A failed commit also leaves bCompleted False and falls into the rollback branch
            ' below.
            If bCompleted Then bCompleted = typConnection.dbcConnector.CommitTransaction()

            If Not bCompleted Then
                typConnection.dbcConnector.RollbackTransaction()
                ' The reported exception is the connector's last stored one, because no .NET
                ' exception exists on this path.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' Thrown exceptions roll back the open transaction the same way a False step does.
            typConnection.dbcConnector.RollbackTransaction()
            bCompleted = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bCompleted

    End Function


    ''' <summary>
    ''' Inserts the Entity data into the FMS_CreditorJournal table with a new ID
    ''' </summary>
    Public Shared Function InsertFMS_CreditorJournal(ByVal typFMS_CreditorJournal As LANTAVIA.Entities.cls_FMS_CreditorJournal, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bCompleted As Boolean = False

        Try

            Dim sSQL As String = ""

            ' The transaction spans four steps: the numbered insert, the identity read, the
            ' distributions and the optional auto update.
            typConnection.dbcConnector.BeginTransaction()

            ' The journal number is produced inside the same SQL batch: @JournalNo is declared and
            ' set from the expression GenerateNumber returns, and the INSERT refers to @JournalNo.
            ' The entity's own JournalNo is therefore ignored on insert and is not refreshed
            ' afterwards.
            sSQL = "DECLARE @JournalNo AS nvarchar(20) "
            ' The generated expression is wrapped in parentheses so it can serve as the value of
            ' the SET; it is keyed by "CREDITOR_JOURNAL".
            sSQL = sSQL & " SET @JournalNo = (" & clsCommonFunctions.GenerateNumber("CREDITOR_JOURNAL", typConnection, "", "", False, "", 0, False) & " ) " & vbCrLf

            ' Both parts go into one ExecTransaction call, because @JournalNo exists only within
            ' the batch that declares it.
            sSQL = sSQL & GetSQL_Insert_FMS_CreditorJournal(typFMS_CreditorJournal, typConnection)
            bCompleted = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The identity is read straight after the insert so that SaveJournalDistributions and
            ' UpdateJournal both see the new ID on the entity.
            If bCompleted Then typFMS_CreditorJournal.ID = typConnection.dbcConnector.Identity

            ' Save distributions into FMS_CreditorJournalDistribution
            If bCompleted Then bCompleted = clsCreditorJournalDistribution.SaveJournalDistributions(typFMS_CreditorJournal, typConnection)

            ' update the Journal if the setting 'Auto Update' is 'YES'
            If bCompleted AndAlso clsClientPreferences.GetClientPrefDefaultID("AUTO_UPDATE", typConnection) = clsYesNoVar.Yes(typConnection) Then
                ' The auto update runs before the commit, so a failed update rolls back the new
                ' journal and its distributions as well.
                bCompleted = New clsCreditorJournalUpdate(typConnection).UpdateJournal(typFMS_CreditorJournal.ID, typConnection, False, True)
            End If

            ' The commit happens only after the insert, the distributions and any auto update have
            ' all succeeded.
            If bCompleted Then bCompleted = typConnection.dbcConnector.CommitTransaction()

            If Not bCompleted Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            bCompleted = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bCompleted

    End Function


    ''' <summary>
    ''' Generates SQL to Insert a new Entity record to the FMS_CreditorJournal table
    ''' </summary>
    Friend Shared Function GetSQL_Insert_FMS_CreditorJournal(ByVal typFMS_CreditorJournal As LANTAVIA.Entities.cls_FMS_CreditorJournal, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        ' Returns an empty string if building the statement throws.
        GetSQL_Insert_FMS_CreditorJournal = ""

        Try

            With typFMS_CreditorJournal

                ' The column list must match the VALUES list below one for one, in the same order.
                ' Adding a column means editing both lists, as well as GetSQL_FMS_CreditorJournal
                ' and Populate_FMS_CreditorJournal.
                GetSQL_Insert_FMS_CreditorJournal = " INSERT INTO [FMS_CreditorJournal] "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & " ( "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & "  [JournalNo] "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", [InvoiceID] "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", [ReasonID] "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", [JournalUpdated] "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", [IsDistributed] "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", [CreditorID] "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", [Amount] "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", [JournalDate] "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", [DueDate] "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", [GLPeriodID] "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", [StatusID] "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", [CurrencyID] "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", [ExchangeRate] "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", [Reference] "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & " ) "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & " VALUES "
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & " ( "
                ' @JournalNo is not declared here. The caller must put the DECLARE and SET in
                ' front, as InsertFMS_CreditorJournal does, so this text cannot run on its own.
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & "  @JournalNo "
                ' Numeric and flag values are appended as their string form without quotes. Only
                ' the dates and Reference go through the connector's Date2SQL and Str2SQL
                ' formatters.
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", " & typFMS_CreditorJournal.InvoiceID
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", " & typFMS_CreditorJournal.ReasonID
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", " & typFMS_CreditorJournal.JournalUpdated
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", " & typFMS_CreditorJournal.IsDistributed
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", " & typFMS_CreditorJournal.CreditorID
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", " & typFMS_CreditorJournal.Amount
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", " & typConnection.dbcConnector.Date2SQL(typFMS_CreditorJournal.JournalDate)
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", " & typConnection.dbcConnector.Date2SQL(typFMS_CreditorJournal.DueDate)
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", " & typFMS_CreditorJournal.GLPeriodID
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", " & typFMS_CreditorJournal.StatusID
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", " & typFMS_CreditorJournal.CurrencyID
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", " & typFMS_CreditorJournal.ExchangeRate
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & ", " & typConnection.dbcConnector.Str2SQL(typFMS_CreditorJournal.Reference)
                GetSQL_Insert_FMS_CreditorJournal = GetSQL_Insert_FMS_CreditorJournal & " ) "

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Generates SQL to Update entity data to the FMS_CreditorJournal table
    ''' </summary>
    Friend Shared Function GetSQL_Update_FMS_CreditorJournal(ByVal typFMS_CreditorJournal As LANTAVIA.Entities.cls_FMS_CreditorJournal, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        ' Returns an empty string if building the statement throws.
        GetSQL_Update_FMS_CreditorJournal = ""

        Try

            With typFMS_CreditorJournal

                GetSQL_Update_FMS_CreditorJournal = " UPDATE [FMS_CreditorJournal] "
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " SET "
                ' Unlike the insert, the update writes JournalNo from the entity, so the number
                ' loaded earlier must still be on the entity when it is saved.
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " [JournalNo] = " & typConnection.dbcConnector.Str2SQL(.JournalNo) & ", "
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " [InvoiceID] = " & .InvoiceID & ", "
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " [ReasonID] = " & .ReasonID & ", "
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " [JournalUpdated] = " & .JournalUpdated & ", "
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " [IsDistributed] = " & .IsDistributed & ", "
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " [CreditorID] = " & .CreditorID & ", "
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " [Amount] = " & .Amount & ", "
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " [JournalDate] = " & typConnection.dbcConnector.Date2SQL(.JournalDate) & ", "
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " [DueDate] = " & typConnection.dbcConnector.Date2SQL(.DueDate) & ", "
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " [StatusID] = " & .StatusID & ", "
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " [GLPeriodID] = " & .GLPeriodID & ", "
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " [CurrencyID] = " & .CurrencyID & ", "
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " [ExchangeRate] = " & .ExchangeRate & ", "
                ' Reference is the last SET item, so it has no trailing comma before the WHERE.
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference) & " "
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " WHERE "
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " [ID] "
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & " = "
                ' Only the row whose ID matches the entity is updated, so the entity must carry
                ' the ID from an earlier load or insert.
                GetSQL_Update_FMS_CreditorJournal = GetSQL_Update_FMS_CreditorJournal & .ID

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Generates SQL to delete the record from the FMS_CreditorJournal table
    ''' </summary>
    Friend Shared Function GetSQL_Delete_FMS_CreditorJournal(ByVal typFMS_CreditorJournal As LANTAVIA.Entities.cls_FMS_CreditorJournal, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        GetSQL_Delete_FMS_CreditorJournal = ""

        Try

            ' Only builds the statement; the caller must run it.
            GetSQL_Delete_FMS_CreditorJournal = " DELETE [FMS_CreditorJournal] "
            GetSQL_Delete_FMS_CreditorJournal = GetSQL_Delete_FMS_CreditorJournal & " WHERE "
            GetSQL_Delete_FMS_CreditorJournal = GetSQL_Delete_FMS_CreditorJournal & " [ID] = " & typFMS_CreditorJournal.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Generates SQL to select data starting with SELECT
    ''' </summary>
    Public Shared Function GetSQL_FMS_CreditorJournal(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        ' sCondition is appended verbatim after FROM, so it must begin with a space and a clause,
        ' for example " WHERE [ID] = 5". The empty default selects every row.
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            ' The column names here are the ones Populate_FMS_CreditorJournal reads by name.
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [JournalNo] "
            sSQL = sSQL & ", [InvoiceID] "
            sSQL = sSQL & ", [ReasonID] "
            sSQL = sSQL & ", [JournalUpdated] "
            sSQL = sSQL & ", [IsDistributed] "
            sSQL = sSQL & ", [CreditorID] "
            sSQL = sSQL & ", [Amount] "
            sSQL = sSQL & ", [JournalDate] "
            sSQL = sSQL & ", [DueDate] "
            sSQL = sSQL & ", [GLPeriodID] "
            sSQL = sSQL & ", [StatusID] "
            sSQL = sSQL & ", [CurrencyID] "
            sSQL = sSQL & ", [ExchangeRate] "
            sSQL = sSQL & ", [Reference] "
            sSQL = sSQL & " FROM [FMS_CreditorJournal] "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Generates sql to update Journal Updated flag and StatusID.
    ''' </summary>
    Public Shared Function GetSQL_UpdateJournalUpdatedFlag(ByVal lJournalID As Long, ByVal ynValue As LANTAVIA.Enums.YesNoType, ByVal lGLPeriodID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
                                                          Optional bIsReverse As Boolean = False) As String

        Dim sSQL As String = ""

        Try

            sSQL = " UPDATE [FMS_CreditorJournal] "
            sSQL = sSQL & " SET "
            ' JournalUpdated always follows ynValue, whatever bIsReverse is.
            sSQL = sSQL & " [JournalUpdated] = " & CType(ynValue, Integer) & ", "
            ' With bIsReverse True the status becomes Open and GLPeriodID becomes 0, whatever
            ' lGLPeriodID holds. With False the status becomes Updated and GLPeriodID becomes
            ' lGLPeriodID. The enum is translated to a table ID by JournalStatusID.
            sSQL = sSQL & " [StatusID] = " & clsJournalStatus.JournalStatusID(If(bIsReverse, eJournalStatus.Open, eJournalStatus.Updated), typConnection) & ", "
            ' 0L keeps both branches of If typed as Long.
            sSQL = sSQL & " [GLPeriodID] = " & If(bIsReverse, 0L, lGLPeriodID)
            sSQL = sSQL & " WHERE "
            ' The trailing line break lets callers join several generated statements into one
            ' batch.
            sSQL = sSQL & " [ID] = " & lJournalID & " " & vbCrLf

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Generates sql to update Journal Distributed flag and StatusID.
    ''' </summary>
    Friend Shared Function GetSQL_UpdateJournalDistributedFlag(ByVal lJournalID As Long, ByVal ynValue As LANTAVIA.Enums.YesNoType, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " UPDATE [FMS_CreditorJournal] "
            sSQL = sSQL & " SET "
            ' Yes gives the Distributed status; any other value gives Updated, and IsDistributed
            ' is set to the same value.
            If ynValue = LANTAVIA.Enums.YesNoType.Yes Then
                sSQL = sSQL & " [StatusID] = " & clsJournalStatus.JournalStatusID(eJournalStatus.Distributed, typConnection) & ", "
            Else
                sSQL = sSQL & " [StatusID] = " & clsJournalStatus.JournalStatusID(eJournalStatus.Updated, typConnection) & ", "
            End If
            sSQL = sSQL & " [IsDistributed] = " & CType(ynValue, Integer) & " "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & lJournalID & " " & vbCrLf

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' places the data into the entity class given the criteria supplied
    ''' </summary>
    Public Shared Function GetFMS_CreditorJournal(ByVal lFMS_CreditorJournalID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_FMS_CreditorJournal

        ' Wraps the ID in a WHERE clause and delegates to the string overload, which also loads
        ' the creditor.
        GetFMS_CreditorJournal = New LANTAVIA.Entities.cls_FMS_CreditorJournal

        Try

            GetFMS_CreditorJournal = GetFMS_CreditorJournal(" WHERE [ID] = " & lFMS_CreditorJournalID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' places the data into the entity class given the criteria supplied
    ''' </summary>
    Public Shared Function GetFMS_CreditorJournal(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_FMS_CreditorJournal

        ' A blank entity is returned if the query or mapping throws before the assignment below.
        GetFMS_CreditorJournal = New LANTAVIA.Entities.cls_FMS_CreditorJournal

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_CreditorJournal(typConnection, sSearchClause)
            ' Only the first row is used, even when sSearchClause matches several.
            GetFMS_CreditorJournal = Populate_FMS_CreditorJournal(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
            ' PopulateCreditor runs even when no journal row matched; it then searches with the
            ' blank entity's CreditorID.
            PopulateCreditor(GetFMS_CreditorJournal, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Changes the status only if the stored StatusID still equals lCurrentJnlStatus. A journal
    ''' whose status changed after the caller read it is refused with a message naming its
    ''' JournalNo.
    ''' </summary>
    Public Shared Function UpdateJournalStatus(ByVal lJournalID As Long, ByVal eJnlStatus As eJournalStatus, ByVal lCurrentJnlStatus As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        UpdateJournalStatus = False

        Try
            ' The journal is reloaded from the table here, so the check uses the stored status,
            ' not the caller's copy.
            Dim typCreditorJournal As LANTAVIA.Entities.cls_FMS_CreditorJournal = GetFMS_CreditorJournal(lJournalID, typConnection)
            ' lCurrentJnlStatus is compared with StatusID, which is a table ID, not an
            ' eJournalStatus value. For example, if the caller read 3 and the table now holds 4,
            ' the message is shown, nothing is written and False is returned.
            If typCreditorJournal.StatusID <> lCurrentJnlStatus Then
                typConnection.chlHandler.MLMsg_Handler("clsCreditorJournal_1", MsgBoxStyle.Exclamation, {typCreditorJournal.JournalNo})
                Return False
            End If

            Dim sSQL As String = ""

            sSQL = " UPDATE [FMS_CreditorJournal] "
            ' The target eJournalStatus is translated to its table ID by JournalStatusID before
            ' being written.
            sSQL = sSQL & " SET [StatusID] = " & clsJournalStatus.JournalStatusID(eJnlStatus, typConnection)
            sSQL = sSQL & " WHERE [ID] = " & lJournalID

            ' CompleteTransaction runs the single UPDATE, and its Boolean outcome becomes the
            ' method's result.
            UpdateJournalStatus = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Returns False when the status check fails or an exception is caught.
        Return UpdateJournalStatus

    End Function


End Class
