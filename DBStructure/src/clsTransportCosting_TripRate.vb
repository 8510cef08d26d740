' Works out a subcontractor's delivery cost for a whole manifest using the internal manifest
' trip-rate pricing code. CalculateTripRate gets the manifest's total weight from
' GetManifestWeight, which runs the SQL built by GetSQLManifestWeight. It then searches pricing
' values keyed by the manifest's subcontractor and route code, and combines the fixed value with
' the per-weight value.
Option Strict On

Imports LANTAVIA
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary

Public Class clsTransportCosting_TripRate
    ''' <summary>
    ''' Stored by the constructor; CalculateTripRate looks up its pricing code through
    ''' _eUsingTripRate instead.
    ''' </summary>
    Private _lTripRatePricingCode As Long
    Private _eUsingTripRate As LANTAVIA.Enums.enumInternalPricingCode
    Private _typConnection As IConnectionVars

    Public Sub New(ByVal lPricingCodeID As Long, ByVal typConnection As IConnectionVars)
        Try
            _typConnection = typConnection
            _lTripRatePricingCode = lPricingCodeID
            _eUsingTripRate = LANTAVIA.Enums.enumInternalPricingCode.ManifestTripRate
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' The cost is returned through the ByRef decimal. A Nothing manifest returns FalseStatus
    ''' without touching it; otherwise it is set to 0 before the search, so a failed search leaves
    ''' it at 0.
    ''' </summary>
    Public Function CalculateTripRate(ByRef typManifest As cls_TMS_Manifest, ByRef decSubcontractorDeliveryCost As Decimal) As LANTAVIA.Enums.TrueFalseErrorType
        Dim typRetVal As LANTAVIA.Enums.TrueFalseErrorType = LANTAVIA.Enums.TrueFalseErrorType.FalseStatus

        Try

            If typManifest Is Nothing Then
                Return LANTAVIA.Enums.TrueFalseErrorType.FalseStatus
            End If

            Dim pvPricingCodeVariables As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(Me._eUsingTripRate, _typConnection.chlHandler, _typConnection.prmParameters)
            Dim typPricingSearch As cls_PricingSearch = pvPricingCodeVariables.AssignValuesToPricingCode(typManifest)
            Dim dtmEffectiveDate As DateTime = typManifest.DateEntered
            typPricingSearch.SearchQuantity = 1
            decSubcontractorDeliveryCost = 0

            ' A weight query that fails or finds no rows gives 0, and the search below then runs
            ' with quantity 0.
            Dim decTotalWeight As Decimal = GetManifestWeight(typManifest.ID)

            'Get the cost of the subcontractor delivery cost per manifest.
            pvPricingCodeVariables.SetPricingTableID(LANTAVIA.Enums.enumPricingTableType.TransportContractor, typManifest.SubcontractorID)
            pvPricingCodeVariables.SetPricingTableID(LANTAVIA.Enums.enumPricingTableType.RouteCode, typManifest.RouteCodeID)
            pvPricingCodeVariables.AssignToPricingSearch(typPricingSearch, dtmEffectiveDate)
            ' The initial quantity of 1 is replaced by the manifest weight, so the pricing band is
            ' chosen by total weight.
            typPricingSearch.SearchQuantity = CDbl(decTotalWeight)
            If pvPricingCodeVariables.SearchPricingValues(typPricingSearch, True) = LANTAVIA.Enums.TrueFalseErrorType.TrueStatus Then
                typRetVal = LANTAVIA.Enums.TrueFalseErrorType.TrueStatus
                ' The cost is the fixed value plus the variable rate times the weight: for
                ' example, fixed 50, rate 0.2 and weight 1,200 give 50 + 240 = 290.
                decSubcontractorDeliveryCost = CDec(typPricingSearch.FixedValue + (typPricingSearch.VariableValue * CDbl(decTotalWeight)))
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            typRetVal = LANTAVIA.Enums.TrueFalseErrorType.ErrorStatus
        End Try

        Return typRetVal
    End Function

    Private Function GetManifestWeight(ByVal lManifestID As Long) As Decimal
        Dim decReturnVal As Decimal = 0
        Try
            Dim strSQL As String = ""
            strSQL = GetSQLManifestWeight(lManifestID)
            Dim datReturnDS As DataSet = _typConnection.dbcConnector.GetDataSet(strSQL)

            ' Anything other than "rows found", whether empty or an error, returns 0 at once.
            If Me._typConnection.dbcConnector.DatasetIsEmpty(datReturnDS) <> LANTAVIA.Enums.TrueFalseErrorType.FalseStatus Then
                Return decReturnVal
            End If
            datReturnDS = Me._typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case Me._typConnection.dbcConnector.DatasetIsEmpty(datReturnDS)
                Case LANTAVIA.Enums.TrueFalseErrorType.ErrorStatus
                    Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                                Me._typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.TrueStatus
                Case LANTAVIA.Enums.TrueFalseErrorType.FalseStatus
                    Dim datRow As DataRow = datReturnDS.Tables(0).Rows(0)
                    ' A NULL sum, as for a manifest with no lines, becomes an empty string, and
                    ' Val turns that into 0.
                    decReturnVal = CDec(Val(datRow("TotalWeight").ToString))

                    datRow = Nothing
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return decReturnVal
    End Function

    Private Function GetSQLManifestWeight(ByVal lManifestID As Long) As String
        Dim strReturn As String = String.Empty
        Try

            strReturn = " SELECT " & vbNewLine
            ' For each manifest line, the item line's weight is used when CNItemLineID is above 0;
            ' otherwise the weights of all the consignment's lines are summed.
            strReturn = strReturn & vbTab & "SUM(CASE WHEN TMS_ManifestLine.CNItemLineID > 0 THEN TMS_CNItemLine.Weight ELSE TMS_ConsignmentLine.Weight END) AS TotalWeight " & vbNewLine
            strReturn = strReturn & " FROM TMS_ManifestLine " & vbNewLine
            ' The CNItemLineID = 0 condition stops consignment lines from joining to item-level
            ' manifest lines, so their weight is not counted twice.
            strReturn = strReturn & " LEFT JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ConsignmentID = TMS_ManifestLine.ConsignmentID AND TMS_ManifestLine.CNItemLineID = 0 " & vbNewLine
            strReturn = strReturn & " LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TMS_ManifestLine.CNItemLineID " & vbNewLine
            strReturn = strReturn & " WHERE TMS_ManifestLine.ManifestID = " & lManifestID & vbNewLine

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
        Return strReturn
    End Function

End Class
