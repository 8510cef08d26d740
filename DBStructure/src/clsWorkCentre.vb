' Builds the SQL that reads work centres with their code and description in the current language.
' It turns the result rows into cls_MFG_WorkCentre objects, and it finds a single centre by ID,
' Code or Description for the lookup box. GetMFG_AllWorkCentres is the main path: it gets the
' SELECT from GetSQL_MFG_WorkCentre, adds the ordering, runs the query and passes the dataset to
' Populate_MFG_WorkCentreList. That routine runs one more query per centre through
' GetMFG_WorkCentreShifts. Failures are sent to the connection's error handler, and the routines
' then return their default or partly filled result instead of throwing.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection
Imports CentralHandlerLibrary
Imports AdvancedTextBox

''' <summary>
''' Manufacturing work centres ([MFG_WorkCentre], names per language in [MFG_WorkCentre_ML]) with
''' their preferred shifts ([MFG_WorkCentreShift]: WorkCentreID, ShiftID, Preference). The members
''' are shared except GetDetails, which serves the AdvancedTextBox lookup (frmUser).
''' </summary>
Public Class clsWorkCentre
    Implements iGetDetails

#Region "SQL Functions"

    ''' <summary>
    ''' The caller's htParameters is written to here, so it must not be Nothing and must be the same
    ''' table later passed to the query. sCondition is appended straight after the join.
    ''' </summary>
    Public Shared Function GetSQL_MFG_WorkCentre(ByVal typConnection As IConnectionVars, ByVal htParameters As Hashtable, Optional ByVal sCondition As String = "") As String
        GetSQL_MFG_WorkCentre = ""
        Try
            GetSQL_MFG_WorkCentre = " SELECT "
            GetSQL_MFG_WorkCentre &= "  [MFG_WorkCentre].[ID] "
            GetSQL_MFG_WorkCentre &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "MFG_WorkCentre", "MFG_WorkCentre_ML", "Code")
            GetSQL_MFG_WorkCentre &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "MFG_WorkCentre", "MFG_WorkCentre_ML", "Description")
            ' ISNULL turns missing warehouse, bin and flag values into 0, which lets
            ' Populate_MFG_WorkCentreList assign them without DBNull checks.
            GetSQL_MFG_WorkCentre &= ", ISNULL([MFG_WorkCentre].[ComponentsWhsID],0) AS [ComponentsWhsID] "
            GetSQL_MFG_WorkCentre &= ", ISNULL([MFG_WorkCentre].[FinGoodsWhsID],0) AS [FinGoodsWhsID] "
            GetSQL_MFG_WorkCentre &= ", ISNULL([MFG_WorkCentre].[FinGoodsBinID],0) AS [FinGoodsBinID] "
            GetSQL_MFG_WorkCentre &= ", ISNULL([MFG_WorkCentre].[GroupJobComplete],0) AS [GroupJobComplete] "
            GetSQL_MFG_WorkCentre &= ", ISNULL([MFG_WorkCentre].[NonSpecificLabour],0) AS [NonSpecificLabour] "
            GetSQL_MFG_WorkCentre &= " FROM [MFG_WorkCentre] "
            ' The language test sits in the LEFT JOIN's ON clause rather than in a WHERE, so a
            ' centre with no name row for the current language is still returned.
            GetSQL_MFG_WorkCentre &= " LEFT JOIN [MFG_WorkCentre_ML] ON ([MFG_WorkCentre_ML].[WorkCentreID] = [MFG_WorkCentre].[ID] "
            GetSQL_MFG_WorkCentre &= " AND [MFG_WorkCentre_ML].[LanguageID] = @LanguageID)"
            ' Setting by key replaces any @LanguageID the caller already put in the table with the
            ' current language.
            htParameters("@LanguageID") = typConnection.chlHandler.Language.CurrentLanguageID
            GetSQL_MFG_WorkCentre &= sCondition
        Catch ex As Exception
            ' On failure the returned text runs the LogCriticalError procedure, with this method's
            ' name, in place of the SELECT.
            GetSQL_MFG_WorkCentre = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Population Routines"

    ''' <summary>
    ''' One cls_MFG_WorkCentre a row, each with its preferred shifts in order of Preference. An
    ''' empty or failed dataset gives an empty list.
    ''' </summary>
    Public Shared Function Populate_MFG_WorkCentreList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_MFG_WorkCentre)
        ' Because the list starts empty, an exception raised partway through the loop returns the
        ' centres added before it.
        Populate_MFG_WorkCentreList = New List(Of cls_MFG_WorkCentre)
        Try
            ' Only False (rows present) reads rows. True falls through the Select and leaves the
            ' list empty.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typWorkCentre As New cls_MFG_WorkCentre
                        typWorkCentre.ID = dtrRow("ID")
                        ' ToString turns a DBNull code or description into an empty string.
                        typWorkCentre.Code = dtrRow("Code").ToString
                        typWorkCentre.Description = dtrRow("Description").ToString
                        typWorkCentre.ComponentsWhsID = dtrRow("ComponentsWhsID")
                        typWorkCentre.FinGoodsWhsID = dtrRow("FinGoodsWhsID")
                        typWorkCentre.FinGoodsBinID = dtrRow("FinGoodsBinID")
                        typWorkCentre.GroupJobComplete = dtrRow("GroupJobComplete")
                        ' CInt converts the stored number before the cast to YesNoType. The value
                        ' is set on the _NonSpecificLabour member, not through a property.
                        typWorkCentre._NonSpecificLabour = CType(CInt(dtrRow("NonSpecificLabour")), YesNoType)
                        ' One shift query runs for each centre, so loading N centres costs N + 1
                        ' queries.
                        typWorkCentre.PreferredShifts = GetMFG_WorkCentreShifts(typWorkCentre.ID, typConnection)
                        Populate_MFG_WorkCentreList.Add(typWorkCentre)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Get Routines"

    ''' <summary>
    ''' The work centre with that ID, or an empty one when none matches.
    ''' </summary>
    Public Shared Function GetMFG_WorkCentre(ByVal lWorkCentreID As Long, ByVal typConnection As IConnectionVars) As cls_MFG_WorkCentre
        Dim lstWorkCentres As List(Of cls_MFG_WorkCentre)
        GetMFG_WorkCentre = New cls_MFG_WorkCentre
        Try
            ' GetMFG_AllWorkCentres adds @LanguageID to this same parameter table.
            lstWorkCentres = GetMFG_AllWorkCentres(" WHERE [MFG_WorkCentre].[ID] = @ID", typConnection, New Hashtable From {{"@ID", lWorkCentreID}})
            ' Only the first returned row is taken.
            If lstWorkCentres.Count > 0 Then GetMFG_WorkCentre = lstWorkCentres(0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The work centres that sCondition (" WHERE ...", appended as is) selects, by Code.
    ''' </summary>
    Public Shared Function GetMFG_AllWorkCentres(ByVal sCondition As String, ByVal typConnection As IConnectionVars, Optional ByVal htParameters As Hashtable = Nothing) As List(Of cls_MFG_WorkCentre)
        GetMFG_AllWorkCentres = New List(Of cls_MFG_WorkCentre)
        Try
            ' A missing table is replaced because GetSQL_MFG_WorkCentre writes @LanguageID into
            ' it.
            If htParameters Is Nothing Then htParameters = New Hashtable
            ' ORDER BY is appended after sCondition, so the condition must not bring its own ORDER
            ' BY.
            Dim sSQL As String = GetSQL_MFG_WorkCentre(typConnection, htParameters, sCondition) & " ORDER BY [MFG_WorkCentre].[Code] "
            GetMFG_AllWorkCentres = Populate_MFG_WorkCentreList(typConnection.dbcConnector.GetDataSet(sSQL, "Table", htParameters), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The shifts of one work centre, highest preference (1) first and unpreferred (0) last.
    ''' </summary>
    Public Shared Function GetMFG_WorkCentreShifts(ByVal lWorkCentreID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_MFG_WorkCentreShift)
        Dim dtsDataset As DataSet
        ' No shift rows and a failed query both give an empty list.
        GetMFG_WorkCentreShifts = New List(Of cls_MFG_WorkCentreShift)
        Try
            ' The CASE key sorts rows with a null or 0 Preference after all others, and the rest
            ' follow by ascending Preference. For example, stored values 2, 0, 1 come back as 1,
            ' 2, 0.
            dtsDataset = typConnection.dbcConnector.GetDataSet(" SELECT [WorkCentreID], [ShiftID], ISNULL([Preference],0) AS [Preference] FROM [MFG_WorkCentreShift] WHERE [WorkCentreID] = @WorkCentreID ORDER BY CASE WHEN ISNULL([Preference],0) = 0 THEN 1 ELSE 0 END, [Preference] ", "Table", New Hashtable From {{"@WorkCentreID", lWorkCentreID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typShift As New cls_MFG_WorkCentreShift
                        typShift.WorkCentreID = dtrRow("WorkCentreID")
                        typShift.ShiftID = dtrRow("ShiftID")
                        ' Preference is never DBNull here, because ISNULL maps null to 0.
                        typShift.Preference = dtrRow("Preference")
                        GetMFG_WorkCentreShifts.Add(typShift)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Looks a work centre up by ID, Code or Description. On exactly one match it fills lID,
    ''' sCode and sDescription and returns True.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim dtsDataSet As DataSet
            ' This reads Code and Description from the base table, not the per-language names used
            ' by the list queries.
            Dim sSQL As String = " SELECT [ID], [Code], [Description] FROM [MFG_WorkCentre] "
            Dim htParameters As New Hashtable

            ' Only the field chosen by eSearch filters the query. A null Code or Description is
            ' searched as an empty string.
            Select Case eSearch
                Case eSearchField.ID
                    sSQL &= " WHERE [ID] = @ID"
                    htParameters.Add("@ID", lID)
                Case eSearchField.Code
                    sSQL &= " WHERE [Code] = @Code"
                    htParameters.Add("@Code", If(sCode, ""))
                Case eSearchField.Description
                    sSQL &= " WHERE [Description] = @Description"
                    htParameters.Add("@Description", If(sDescription, ""))
                ' Any other search kind returns False without querying the database.
                Case Else
                    Return False
            End Select

            dtsDataSet = chlHandler.DatabaseObject.GetDataSet(sSQL, "Table", htParameters)
            ' No match (True) and a reported error both end at the final Return False.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' A code or description found more than once fills nothing in.
                    If dtsDataSet.Tables(0).Rows.Count > 1 Then Return False
                    ' With exactly one match all three ByRef values are overwritten, so a Code
                    ' search also gives the caller the stored ID and Description.
                    lID = dtsDataSet.Tables(0).Rows(0)("ID")
                    sCode = dtsDataSet.Tables(0).Rows(0)("Code").ToString
                    sDescription = dtsDataSet.Tables(0).Rows(0)("Description").ToString
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached after no match, a reported database error or a caught exception.
        Return False
    End Function

End Class
