Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' The work centres a formula can be made in ([VALLATRO_FMWorkCentre]: FormulaID, WorkCentreID,
''' Min/Max/DefaultQuantity in CapacityUOMID, IsDefault, Active), each with its work centre.
''' </summary>
Public Class clsFMWorkCentre

    Public Shared Function GetSQL_VALLATRO_FMWorkCentre(ByVal sCondition As String) As String
        Return " SELECT * FROM [VALLATRO_FMWorkCentre] " & sCondition
    End Function

    ''' <summary>
    ''' Row iRow of a select holding [VALLATRO_FMWorkCentre]'s columns (other columns are ignored;
    ''' the NULLs of an outer join give zeros). The work centre itself is not loaded.
    ''' </summary>
    Public Shared Function Populate_VALLATRO_FMWorkCentre(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Long = 0) As cls_VALLATRO_FMWorkCentre
        Dim typFMWorkCentre As New cls_VALLATRO_FMWorkCentre
        Try
            With dtsDataset.Tables(0).Rows(CInt(iRow))
                typFMWorkCentre.ID = CLng(Val(.Item("ID").ToString))
                typFMWorkCentre.FormulaID = CLng(Val(.Item("FormulaID").ToString))
                typFMWorkCentre.WorkCentreID = CLng(Val(.Item("WorkCentreID").ToString))
                typFMWorkCentre.MinQuantity = Val(.Item("MinQuantity").ToString)
                typFMWorkCentre.MaxQuantity = Val(.Item("MaxQuantity").ToString)
                typFMWorkCentre.DefaultQuantity = Val(.Item("DefaultQuantity").ToString)
                If Not IsDBNull(.Item("Lastupdated")) Then typFMWorkCentre.Lastupdated = CDate(.Item("Lastupdated"))
                typFMWorkCentre.LastUserID = CLng(Val(.Item("LastUserID").ToString))
                typFMWorkCentre.Active = CType(CInt(Val(.Item("Active").ToString)), YesNoType)
                typFMWorkCentre.IsDefault = CType(CInt(Val(.Item("IsDefault").ToString)), YesNoType)
                typFMWorkCentre.CapacityUOMID = CLng(Val(.Item("CapacityUOMID").ToString))
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMWorkCentre
    End Function

    ''' <summary>
    ''' The formula work centres that sCondition selects, the default first; with bLoadWorkCentre
    ''' each with its work centre (and its preferred shifts).
    ''' </summary>
    Public Shared Function GetVALLATRO_FMWorkCentres(ByVal sCondition As String, ByVal typConnection As IConnectionVars, ByVal bLoadWorkCentre As Boolean, Optional ByVal htParameters As Hashtable = Nothing) As List(Of cls_VALLATRO_FMWorkCentre)
        Dim lstResult As New List(Of cls_VALLATRO_FMWorkCentre)
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_VALLATRO_FMWorkCentre(sCondition) & " ORDER BY [IsDefault] DESC, [ID] ", "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For iRow As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        Dim typFMWorkCentre As cls_VALLATRO_FMWorkCentre = Populate_VALLATRO_FMWorkCentre(dtsDataset, typConnection, iRow)
                        If bLoadWorkCentre Then typFMWorkCentre._WorkCentre = clsWorkCentre.GetMFG_WorkCentre(typFMWorkCentre.WorkCentreID, typConnection)
                        lstResult.Add(typFMWorkCentre)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstResult
    End Function

    ''' <summary>
    ''' The formula work centre with that ID, or an empty one.
    ''' </summary>
    Public Shared Function GetVALLATRO_FMWorkCentre(ByVal lFMWorkCentreID As Long, ByVal typConnection As IConnectionVars, ByVal bLoadWorkCentre As Boolean) As cls_VALLATRO_FMWorkCentre
        Dim lstResult As List(Of cls_VALLATRO_FMWorkCentre) = GetVALLATRO_FMWorkCentres(" WHERE [ID] = @ID", typConnection, bLoadWorkCentre, New Hashtable From {{"@ID", lFMWorkCentreID}})
        If lstResult.Count > 0 Then Return lstResult(0)
        Return New cls_VALLATRO_FMWorkCentre
    End Function

    ''' <summary>
    ''' The active formula work centre of that formula in that work centre, or an empty one.
    ''' </summary>
    Public Shared Function GetVALLATRO_FMWorkCentre(ByVal lFormulaID As Long, ByVal lWorkCentreID As Long, ByVal typConnection As IConnectionVars, ByVal bLoadWorkCentre As Boolean) As cls_VALLATRO_FMWorkCentre
        Dim lstResult As List(Of cls_VALLATRO_FMWorkCentre) = GetVALLATRO_FMWorkCentres(" WHERE [FormulaID] = @FormulaID AND [WorkCentreID] = @WorkCentreID AND [Active] = " & CInt(YesNoType.Yes), typConnection, bLoadWorkCentre, New Hashtable From {{"@FormulaID", lFormulaID}, {"@WorkCentreID", lWorkCentreID}})
        If lstResult.Count > 0 Then Return lstResult(0)
        Return New cls_VALLATRO_FMWorkCentre
    End Function

    ''' <summary>
    ''' Every active work centre of a formula, the default first.
    ''' </summary>
    Public Shared Function GetAllFMWorkCentres(ByVal lFormulaID As Long, ByVal typConnection As IConnectionVars, ByVal bLoadWorkCentre As Boolean) As List(Of cls_VALLATRO_FMWorkCentre)
        Return GetVALLATRO_FMWorkCentres(" WHERE [FormulaID] = @FormulaID AND [Active] = " & CInt(YesNoType.Yes), typConnection, bLoadWorkCentre, New Hashtable From {{"@FormulaID", lFormulaID}})
    End Function

    ''' <summary>
    ''' The ID of a formula's default active work centre (else its first active one); 0 when none.
    ''' </summary>
    Public Shared Function GetFMWorkCentreID(ByVal lFormulaID As Long, ByVal typConnection As IConnectionVars) As Long
        Dim lstResult As List(Of cls_VALLATRO_FMWorkCentre) = GetAllFMWorkCentres(lFormulaID, typConnection, False)
        If lstResult.Count > 0 Then Return lstResult(0).ID
        Return 0
    End Function

    ''' <summary>
    ''' The entry of lstFMWorkCentres (a caller's chosen work centres) for that formula, or Nothing.
    ''' </summary>
    Public Shared Function GetFMWCListItem(ByVal lFormulaID As Long, ByVal lstFMWorkCentres As List(Of cls_VALLATRO_FMWorkCentre), ByVal typConnection As IConnectionVars) As cls_VALLATRO_FMWorkCentre
        If lstFMWorkCentres Is Nothing Then Return Nothing
        For Each typFMWorkCentre As cls_VALLATRO_FMWorkCentre In lstFMWorkCentres
            If typFMWorkCentre.FormulaID = lFormulaID Then Return typFMWorkCentre
        Next
        Return Nothing
    End Function

End Class
