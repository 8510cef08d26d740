' Loads the subcontractor working-type parameter table once and finds the record IDs of the
' delivery and pickup working types, which it exposes as public fields. The constructor must call
' LoadData before GetWorkingType, because GetWorkingType filters the dataview that LoadData fills.
' Each method sends its exceptions to the connection's error handler instead of rethrowing them,
' so a failure leaves the IDs at zero.
Imports LANTAVIA.Interfaces
Imports eSubcontractorWorkingType = LANTAVIA.Enums.eSubcontractorWorkingType
Imports ReturnType = LANTAVIA.Enums.ReturnTypes

Public Class clsSubcontractorVar
#Region " Variables Declaration "
    ''' <summary>
    ''' Shared by LoadData and GetWorkingType. It stays Nothing if loading fails, and then
    ''' GetWorkingType throws inside its Try and returns an empty string.
    ''' </summary>
    Private dtvDataview As DataView = Nothing

    Private _typConnection As IConnectionVars
    ''' <summary>
    ''' Zero when the working type is missing or duplicated, because Val of an empty string gives 0.
    ''' </summary>
    Public lWorkingTypeID_Delivery As Long = 0
    Public lWorkingTypeID_Pickup As Long = 0

#End Region

#Region " Methods Declaration "
    ''' <summary>
    ''' Constructor Parametric
    ''' </summary>
    Public Sub New(ByVal typConnection As IConnectionVars)
        Try
            _typConnection = typConnection
            LoadData(_typConnection)
            ' Val turns the returned string into a number, so an empty result (no single matching
            ' row) becomes 0.
            lWorkingTypeID_Delivery = Val(GetWorkingType(eSubcontractorWorkingType.Delivery, ReturnType.ID))
            lWorkingTypeID_Pickup = Val(GetWorkingType(eSubcontractorWorkingType.Pickups, ReturnType.ID))
        Catch Ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Load subcontractor Working Types
    ''' </summary>
    Private Sub LoadData(ByVal typConnection As IConnectionVars)
        Try
            dtvDataview = typConnection.prmParameters.GetParamDataView("SUBCONTRACTOR_WORKING_TYPE", True, False)
        Catch Ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Return the requested field of the selected working type
    ''' </summary>
    ''' <param name="eWorkingType">Selected working Type</param>
    Private Function GetWorkingType(ByVal eWorkingType As eSubcontractorWorkingType, eReturnField As ReturnType) As String
        Dim strReturn = ""

        Try
            With dtvDataview
                ' The filter stays on the view after the call returns. The enum's numeric value is
                ' matched against Numfield1, so a value of 2 gives the filter "[Numfield1] = 2".
                .RowFilter = " [Numfield1] = " & Val(eWorkingType)

                ' Only a unique match is used. Zero or several matching rows leave the result
                ' empty.
                If .Count = 1 Then
                    ' A ReturnType value with no case here also returns an empty string.
                    Select Case eReturnField
                        Case ReturnType.Description : strReturn = .Item(0)("Description").ToString
                        Case ReturnType.ID : strReturn = .Item(0)("ID").ToString
                        Case ReturnType.NumField1 : strReturn = .Item(0)("NumField1").ToString
                        Case ReturnType.NumField2 : strReturn = .Item(0)("NumField2").ToString
                        Case ReturnType.NumField3 : strReturn = .Item(0)("NumField3").ToString
                        Case ReturnType.NumField4 : strReturn = .Item(0)("NumField4").ToString
                        Case ReturnType.NumField5 : strReturn = .Item(0)("NumField5").ToString
                        Case ReturnType.FlagField1 : strReturn = .Item(0)("FlagField1").ToString
                        Case ReturnType.FlagField2 : strReturn = .Item(0)("FlagField2").ToString
                        Case ReturnType.FlagField3 : strReturn = .Item(0)("FlagField3").ToString
                        Case ReturnType.FlagField4 : strReturn = .Item(0)("FlagField4").ToString
                        Case ReturnType.FlagField5 : strReturn = .Item(0)("FlagField5").ToString
                        Case ReturnType.TextField1 : strReturn = .Item(0)("TextField1").ToString
                        Case ReturnType.TextField2 : strReturn = .Item(0)("TextField2").ToString
                        Case ReturnType.TextField3 : strReturn = .Item(0)("TextField3").ToString
                        Case ReturnType.TextField4 : strReturn = .Item(0)("TextField4").ToString
                        Case ReturnType.TextField5 : strReturn = .Item(0)("TextField5").ToString
                    End Select

                End If
            End With

        Catch Ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        ' An empty string means either no unique row or a handled error, and callers cannot tell
        ' these apart.
        Return strReturn
    End Function

#End Region

End Class
