' Works out which commodity should actually be charged by following each commodity's FlagField2
' link, and checks whether a debtor may use a commodity. The Long overload of
' GetChargeableCommodity wraps the detail overload, which walks the link chain through a
' clsCommodityVariables lookup that callers can pass in and reuse. ValidateCommodityDebtorCombo
' builds its query with GetSQL_CommodityList and treats any returned row as permission.
Imports CentralHandlerLibrary.clsHandlerBase
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsCommodityFunction

    ''' <summary>
    ''' Walks the FlagField2 links from lCommodityID to the last commodity in the chain.
    ''' typCommodityVar is created when missing and passed back ByRef so callers can reuse the
    ''' lookup. sCommodityCode is filled in only when the chain does not move and the caller passed
    ''' it empty.
    ''' </summary>
    Public Shared Function GetChargeableCommodity(ByVal lCommodityID As Long, ByRef sCommodityCode As String, ByVal typConnection As IConnectionVars, Optional ByRef typCommodityVar As clsCommodityVariables = Nothing) As cls_ConsignmentLineCommodityChargeDetail
        Dim typChargeableCommodityDetail As New cls_ConsignmentLineCommodityChargeDetail
        Try
            ' when [ChargableCommCode is not assigned check FlagField2 of DebtorCommodity. If COA offered then LatestcommodityID = Flagfield2
            Dim bLooping As Boolean = True
            Dim lLatestCommodityID As Long = lCommodityID
            ' Every ID reached is recorded here, so a loop in the links ends the walk instead of
            ' repeating forever.
            Dim lVisitedIDs As New System.Collections.Generic.List(Of Long)
            lVisitedIDs.Add(lCommodityID)
            If typCommodityVar Is Nothing Then
                typCommodityVar = New clsCommodityVariables(typConnection)
            End If

            Do While bLooping


                'call function to return commodity details
                Dim lFlagField2 As Long = CLng(Val(typCommodityVar.GetCommodity(lLatestCommodityID, ReturnTypes.FlagField2).ToString))
                If lFlagField2 > 0 Then
                    bLooping = True
                    ' The link is still followed after a repeat is found, so the walk ends on the
                    ' repeated ID. Example: 10→20→30→20 gives 20; 10→20→10 ends on 10, the
                    ' starting ID; 10→20→30 with 30 holding 0 gives 30.
                    If lLatestCommodityID = lFlagField2 OrElse lVisitedIDs.Contains(lFlagField2) Then bLooping = False
                    lVisitedIDs.Add(lFlagField2)
                    lLatestCommodityID = lFlagField2
                Else
                    bLooping = False
                End If
            Loop
            ' A chain that ends on the starting ID, including one that cycles back to it, takes
            ' the else branch and keeps the caller's code.
            If lCommodityID <> lLatestCommodityID Then
                typChargeableCommodityDetail.ChargeableCommodityID = lLatestCommodityID
                typChargeableCommodityDetail.ChargeableCommodityCode = typCommodityVar.GetCommodity(lLatestCommodityID, ReturnTypes.Code)
            Else
                typChargeableCommodityDetail.ChargeableCommodityID = lCommodityID
                ' The code is looked up only when the caller passed none, and the ByRef parameter
                ' carries it back.
                If sCommodityCode = "" Then sCommodityCode = typCommodityVar.GetCommodity(lLatestCommodityID, ReturnTypes.Code)
                typChargeableCommodityDetail.ChargeableCommodityCode = sCommodityCode
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typChargeableCommodityDetail

    End Function

    ''' <summary>
    ''' Returns only the chargeable ID. A result of 0 falls back to the input ID, and so does a
    ''' caught error, because the variable starts out as the input ID.
    ''' </summary>
    Public Shared Function GetChargeableCommodity(ByVal lCommodityID As Long, ByVal typConnection As IConnectionVars, Optional ByRef typCommodityVar As clsCommodityVariables = Nothing) As Long
        Dim lChargeableCommodityID As Long = lCommodityID
        Try
            Dim sCommCode As String = ""
            Dim typGetVariances As New cls_ConsignmentLineCommodityChargeDetail
            lChargeableCommodityID = GetChargeableCommodity(lCommodityID, sCommCode, typConnection, typCommodityVar).ChargeableCommodityID
            If lChargeableCommodityID = 0 Then lChargeableCommodityID = lCommodityID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lChargeableCommodityID
    End Function

#Region "Commodity Debtor Combo Val"
    ''' <summary>
    ''' Returns True only when the query finds at least one row. No rows, or a connector error,
    ''' returns False, and an error is also reported.
    ''' </summary>
    Public Shared Function ValidateCommodityDebtorCombo(ByVal lDebtorID As Long, ByVal lCommodityID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQLQuery As String = GetSQL_CommodityList(lDebtorID, lCommodityID, typConnection)

            Dim dsTemp As DataSet = typConnection.dbcConnector.GetDataSet(sSQLQuery)
            ' DatasetIsEmpty answers True when there are no rows, so the cases read inverted: True
            ' means the combination is not allowed.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsTemp)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Builds SQL that returns the commodity only if it is an active COMMODITY param, is open to
    ''' all debtors (NumField2 = 0) or belongs to this debtor, and passes the TMS_CommodityDebtor
    ''' rules for this debtor. If building fails, the partly built or empty string is returned.
    ''' </summary>
    Private Shared Function GetSQL_CommodityList(ByVal lDebtorID As Long, ByVal lCommodityID As Long, ByVal typConnection As IConnectionVars) As String
        Dim sSQLQuery As String = ""
        Try
            sSQLQuery = "  DECLARE @DebtorID BIGINT = " & lDebtorID & vbNewLine
            sSQLQuery &= " DECLARE @CommodityID BIGINT = " & lCommodityID & vbNewLine
            sSQLQuery &= " SELECT " & vbNewLine
            sSQLQuery &= "       pCommodity.[ID] " & vbNewLine
            sSQLQuery &= "     , pCommodity.Code " & vbNewLine
            sSQLQuery &= "     , pCommodity.Description " & vbNewLine
            sSQLQuery &= "     , pCommodity.Numfield2 as DebtorID " & vbNewLine
            sSQLQuery &= "     , ISNULL(CD.ID, 0) AS CommodityDebtorID " & vbNewLine
            sSQLQuery &= "     , pCommodity.Active " & vbNewLine
            sSQLQuery &= "     , pCommodity.FlagField4 " & vbNewLine
            sSQLQuery &= "     , pCommodity.FlagField5 " & vbNewLine

            sSQLQuery &= " FROM " & vbNewLine
            sSQLQuery &= "     Param AS pCommodity " & vbNewLine

            ' The LEFT JOIN gives one row per CommodityDebtor entry, and a single passing row is
            ' enough for ValidateCommodityDebtorCombo.
            sSQLQuery &= " LEFT JOIN TMS_CommodityDebtor AS CD ON CD.CommodityID = pCommodity.ID " & vbNewLine
            sSQLQuery &= " WHERE             " & vbNewLine

            sSQLQuery &= "     pCommodity.Param = 'COMMODITY' " & vbNewLine
            sSQLQuery &= " AND pCommodity.Active = 1 " & vbNewLine
            sSQLQuery &= " AND (NumField2 = 0 OR NumField2 = @DebtorID) " & vbNewLine
            sSQLQuery &= " AND pCommodity.ID = @CommodityID " & vbNewLine
            ' A commodity with no entry passes. Otherwise an entry passes if it blocks some other
            ' debtor or allows this one. Example: the only entry is for debtor 5, with BlockUse =
            ' 1 and AllowUse = 0; debtor 7 passes but debtor 5 does not.
            sSQLQuery &= " AND (CD.DebtorID IS NULL OR ( " & vbNewLine
            sSQLQuery &= "            (CD.BlockUse = 1 AND CD.DebtorID <> @DebtorID) " & vbNewLine
            sSQLQuery &= "         OR (CD.AllowUse = 1 AND CD.DebtorID = @DebtorID) " & vbNewLine
            sSQLQuery &= "         ) " & vbNewLine
            sSQLQuery &= "     ) " & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLQuery
    End Function

#End Region

End Class
