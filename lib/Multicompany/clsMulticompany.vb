Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Work across the databases of one company group.
''' </summary>
Public Class clsMulticompany

    ''' <summary>
    ''' Brings the journals of the company group sCompanyCode into line across its databases
    ''' (sDBCode "" for all of them). The server calls it on its journal timer when the settings
    ''' file lists more than one database.
    ''' The parent is the database whose code in the settings file is sCompanyCode; its
    ''' [CompanyChild] rows name the child companies, each a database of the settings file under
    ''' its CompanyCode (sDBCode limits the run to that one). Every active journal of a child not
    ''' yet brought across ([FMS_JournalHeader].[Synced] = 0: no existing flag marks this, so the
    ''' plainest, a column of its own, was taken) is written into the parent through
    ''' clsJournalFunction.SaveJournal with its accounts mapped through [ChildAccountMapping]
    ''' (the child's FMS_Account behind each line's GL account, to the parent's) and its
    ''' GL_LocationID, the only cost centre a journal line holds, through [ChildCostCentreMapping];
    ''' its period is the parent's period of the journal date (0 when it has none). The child's flag is set in a
    ''' transaction that commits only once the parent has the journal. A journal with a line whose
    ''' account or cost centre is not mapped yet is reported and left for a later run.
    ''' </summary>
    Public Shared Sub SyncJournal(ByVal sCompanyCode As String, ByVal sDBCode As String)
        Dim typParent As IConnectionVars = OpenConnection(sCompanyCode)
        If typParent Is Nothing Then Exit Sub
        Try
            Dim dtsChildren As DataSet = typParent.dbcConnector.GetDataSet("SELECT [ID], [CompanyCode] FROM [CompanyChild] ORDER BY [ID]")
            Select Case typParent.dbcConnector.DatasetIsEmpty(dtsChildren)
                Case TrueFalseErrorType.Error
                    typParent.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typParent.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim dtlAccountMappings As DataTable = typParent.dbcConnector.GetDataTable("SELECT [CompanyChildID], [ChildAccountID], [AccountID] FROM [ChildAccountMapping] WHERE [AccountID] > 0")
                    Dim dtlCostCentreMappings As DataTable = typParent.dbcConnector.GetDataTable("SELECT [CompanyChildID], [ChildCostCentreID], [CostCentreID] FROM [ChildCostCentreMapping] WHERE [CostCentreID] > 0")
                    Dim dicParentGLAccounts As Dictionary(Of Long, Long) = GetGLAccounts(typParent, True)
                    For Each drowChild As DataRow In dtsChildren.Tables(0).Rows
                        Dim sChildCode As String = drowChild("CompanyCode").ToString.Trim
                        If sDBCode <> "" AndAlso sChildCode.ToUpper <> sDBCode.ToUpper Then Continue For
                        Dim lCompanyChildID As Long = CLng(drowChild("ID"))
                        Dim dicAccounts As New Dictionary(Of Long, Long)
                        For Each drowMapping As DataRow In dtlAccountMappings.Select("CompanyChildID = " & lCompanyChildID)
                            dicAccounts(CLng(drowMapping("ChildAccountID"))) = CLng(drowMapping("AccountID"))
                        Next
                        Dim dicCostCentres As New Dictionary(Of Long, Long)
                        For Each drowMapping As DataRow In dtlCostCentreMappings.Select("CompanyChildID = " & lCompanyChildID)
                            dicCostCentres(CLng(drowMapping("ChildCostCentreID"))) = CLng(drowMapping("CostCentreID"))
                        Next
                        SyncChildJournals(sChildCode, dicAccounts, dicCostCentres, dicParentGLAccounts, typParent)
                    Next
            End Select
        Catch ex As Exception
            typParent.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            CloseConnection(typParent)
        End Try
    End Sub

    ''' <summary>
    ''' Brings the unsynced journals of the child database sChildCode into the parent, one at a time.
    ''' </summary>
    Private Shared Sub SyncChildJournals(ByVal sChildCode As String, ByVal dicAccounts As Dictionary(Of Long, Long), ByVal dicCostCentres As Dictionary(Of Long, Long),
                                         ByVal dicParentGLAccounts As Dictionary(Of Long, Long), ByVal typParent As IConnectionVars)
        Dim typChild As IConnectionVars = OpenConnection(sChildCode)
        If typChild Is Nothing Then Exit Sub
        Try
            Dim dicChildGLAccounts As Dictionary(Of Long, Long) = GetGLAccounts(typChild, False)
            Dim dtlJournals As DataTable = typChild.dbcConnector.GetDataTable("SELECT [ID] FROM [FMS_JournalHeader] WHERE [Synced] = 0 AND [Active] = 1 ORDER BY [ID]")
            If dtlJournals Is Nothing Then
                typChild.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typChild.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Sub
            End If
            For Each drowJournal As DataRow In dtlJournals.Rows
                Dim typJournal As cls_FMS_JournalHeader = DBStructure.clsJournalHeader.GetFMS_JournalHeader(CLng(drowJournal("ID")), typChild)
                If typJournal.ID < 1 Then Continue For
                Dim lChildJournalID As Long = typJournal.ID
                Dim sUnmapped As String = MapJournal(typJournal, dicChildGLAccounts, dicAccounts, dicCostCentres, dicParentGLAccounts)
                If sUnmapped <> "" Then
                    typParent.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "Journal " & typJournal.JournalNo & " of company " & sChildCode & " is not brought across: " & sUnmapped & " is not mapped.", MsgBoxStyle.Exclamation)
                    Continue For
                End If
                Dim typCalendar As New cls_FMS_GL_Calendar
                DBStructure.clsGL_CalendarFunction.GetGLPeriodID(typJournal.JournalDate, typCalendar, False, typParent)
                typJournal.GL_PeriodID = typCalendar.ID

                ' The child's flag waits in its own transaction, committed only once the parent
                ' has committed the journal, so a failure on either side leaves it to the next run.
                Dim bResult As Boolean = typChild.dbcConnector.BeginTransaction()
                If bResult Then bResult = typChild.dbcConnector.ExecTransaction("UPDATE [FMS_JournalHeader] SET [Synced] = 1 WHERE [ID] = @ID", New Hashtable From {{"@ID", lChildJournalID}})
                If bResult Then bResult = DBStructure.clsJournalFunction.SaveJournal(typJournal, Nothing, False, enumFormOpeningMode.ADD, typJournal.JournalDate, typJournal.JournalTypeID, typParent)
                If bResult Then bResult = typChild.dbcConnector.CommitTransaction()
                If Not bResult Then
                    typChild.dbcConnector.RollbackTransaction()
                    If typChild.dbcConnector.GetErrorException IsNot Nothing Then typChild.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typChild.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            Next
        Catch ex As Exception
            typChild.dbcConnector.RollbackTransaction()
            typChild.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            CloseConnection(typChild)
        End Try
    End Sub

    ''' <summary>
    ''' Points the child's journal at the parent: a new journal (ID 0) whose lines carry the
    ''' parent's GL accounts and cost centres. Returns what is not mapped, "" when all is.
    ''' </summary>
    Private Shared Function MapJournal(ByVal typJournal As cls_FMS_JournalHeader, ByVal dicChildGLAccounts As Dictionary(Of Long, Long), ByVal dicAccounts As Dictionary(Of Long, Long),
                                       ByVal dicCostCentres As Dictionary(Of Long, Long), ByVal dicParentGLAccounts As Dictionary(Of Long, Long)) As String
        typJournal.ID = 0
        For Each typLine As cls_FMS_JournalDetail In typJournal.JournalDetail
            Dim lChildAccountID As Long = 0
            Dim lAccountID As Long = 0
            Dim lGLAccountID As Long = 0
            If Not dicChildGLAccounts.TryGetValue(typLine.GL_AccountID, lChildAccountID) OrElse Not dicAccounts.TryGetValue(lChildAccountID, lAccountID) _
                OrElse Not dicParentGLAccounts.TryGetValue(lAccountID, lGLAccountID) Then Return "GL account " & typLine.GL_AccountID
            typLine.GL_AccountID = lGLAccountID
            If typLine.GL_LocationID <> 0 Then
                Dim lCostCentreID As Long = 0
                If Not dicCostCentres.TryGetValue(typLine.GL_LocationID, lCostCentreID) Then Return "cost centre " & typLine.GL_LocationID
                typLine.GL_LocationID = lCostCentreID
            End If
            typLine.ID = 0
            typLine.ParentJournalID = 0
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The GL accounts of a database: by their ID the account each stands for, or with bByAccount
    ''' by the account the first GL account that stands for it.
    ''' </summary>
    Private Shared Function GetGLAccounts(ByVal typConnection As IConnectionVars, ByVal bByAccount As Boolean) As Dictionary(Of Long, Long)
        Dim dicGLAccounts As New Dictionary(Of Long, Long)
        Dim dtlGLAccounts As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ID], [AccountID] FROM [FMS_GL_Account] ORDER BY [ID]")
        If dtlGLAccounts Is Nothing Then Throw If(typConnection.dbcConnector.GetErrorException, New Exception("FMS_GL_Account cannot be read."))
        For Each drowGLAccount As DataRow In dtlGLAccounts.Rows
            If bByAccount Then
                If Not dicGLAccounts.ContainsKey(CLng(drowGLAccount("AccountID"))) Then dicGLAccounts.Add(CLng(drowGLAccount("AccountID")), CLng(drowGLAccount("ID")))
            Else
                dicGLAccounts(CLng(drowGLAccount("ID"))) = CLng(drowGLAccount("AccountID"))
            End If
        Next
        Return dicGLAccounts
    End Function

    ''' <summary>
    ''' The connection to the database sDBCode of the settings file, built as the server builds
    ''' those of its tasks, or Nothing when it cannot be opened. The server's processors
    ''' (SystemFunction) open theirs here too.
    ''' </summary>
    Public Shared Function OpenConnection(ByVal sDBCode As String) As IConnectionVars
        Dim chlHandler As New CentralHandlerLibrary.Handler("LANTAVIA Server Tasks", True, 15000, False, "Log.dat", "")
        Try
            Dim dbcConnector As IDatabaseInterface = clsMulticompany_Common.GetDBConnection(sDBCode)
            If dbcConnector.ConnectionStatus <> EConnectStatusType.eConnected Then Return Nothing

            chlHandler.DatabaseObject = dbcConnector
            chlHandler.MultiLingualObject = New Multilingual.Processor(Multilingual.Processor.DataSourceType.DataBase, chlHandler)
            chlHandler.SuppressMessages = True
            Dim prmParameters As New ManageParameters.clsManageParameters With {.CentralHandler = chlHandler}
            Return DBStructure.clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameters)
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    Public Shared Sub CloseConnection(ByVal typConnection As IConnectionVars)
        typConnection.dbcConnector.CloseDatabase()
        typConnection.Dispose()
    End Sub

End Class
