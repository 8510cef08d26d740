''' <summary>
''' Resolves the record IDs of the five commodity charge methods once, at construction, from the
''' "COMMODITY_CHARGE_METHOD" parameter list supplied through the connection. The constructor loads
''' that list into a DataView, then calls GetCommodityChargeMethod for each method. That function
''' filters the view on NumField1 matching the method's enum value and reads the single matching
''' row. The resulting IDs are cached in the public fields, so callers can compare against them
''' without further lookups. Failures go to the connection's error handler and are not rethrown.
''' </summary>
Public Class clsCommodityChargeMethodVariables
    ''' <summary>
    ''' After construction this keeps whatever RowFilter the last lookup set. It stays Nothing if
    ''' loading failed, and then each lookup throws inside its own Try and yields an empty string.
    ''' </summary>
    Private dtvCommodityType As DataView = Nothing
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
    ''' <summary>
    ''' Each ID field keeps 0 when its row is missing, is matched more than once, or the lookup
    ''' failed, because Val of an empty string is 0.
    ''' </summary>
    Public lChargeMethodID_Unit As Long = 0
    Public lChargeMethodID_Cubic As Long = 0
    Public lChargeMethodID_Weight As Long = 0
    Public lChargeMethodID_Length As Long = 0
    Public lChargeMethodID_Spaces As Long = 0

    Public Sub New(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _typConnection = typConnection
            ' This must run before the lookups below, because GetCommodityChargeMethod reads the
            ' view without loading it.
            LoadData()

            ' Val turns the returned text into a number: "17" gives 17, while "" gives 0.
            lChargeMethodID_Unit = Val(GetCommodityChargeMethod(eCommodityChargeMethodType.Units, LANTAVIA.Enums.ReturnTypes.ID))
            lChargeMethodID_Cubic = Val(GetCommodityChargeMethod(eCommodityChargeMethodType.Cubic, LANTAVIA.Enums.ReturnTypes.ID))
            lChargeMethodID_Weight = Val(GetCommodityChargeMethod(eCommodityChargeMethodType.Weight, LANTAVIA.Enums.ReturnTypes.ID))
            lChargeMethodID_Length = Val(GetCommodityChargeMethod(eCommodityChargeMethodType.Length, LANTAVIA.Enums.ReturnTypes.ID))
            lChargeMethodID_Spaces = Val(GetCommodityChargeMethod(eCommodityChargeMethodType.Spaces, LANTAVIA.Enums.ReturnTypes.ID))

        Catch err As Exception
            ' The error is reported here rather than raised, so fields not yet assigned when it
            ' occurred stay 0.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub LoadData()
        Try
            dtvCommodityType = _typConnection.prmParameters.GetParamDataView("COMMODITY_CHARGE_METHOD", True, False)
        Catch err As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the requested column of the one row whose NumField1 equals the charge method's
    ''' value, as text. It returns an empty string when no single row matches, when the requested
    ''' field type has no case below, or when an error is handled.
    ''' </summary>
    Private Function GetCommodityChargeMethod(eChargeMethod As eCommodityChargeMethodType, eReturnField As LANTAVIA.Enums.ReturnTypes) As String
        Dim strReturn As String = ""

        Try

            With dtvCommodityType
                Select Case eChargeMethod
                    Case eCommodityChargeMethodType.Units : .RowFilter = " [Numfield1] = " & eCommodityChargeMethodType.Units
                    Case eCommodityChargeMethodType.Cubic : .RowFilter = " [Numfield1] = " & eCommodityChargeMethodType.Cubic
                    Case eCommodityChargeMethodType.Weight : .RowFilter = " [Numfield1] = " & eCommodityChargeMethodType.Weight
                    Case eCommodityChargeMethodType.Length : .RowFilter = " [Numfield1] = " & eCommodityChargeMethodType.Length
                    Case eCommodityChargeMethodType.Spaces : .RowFilter = " [Numfield1] = " & eCommodityChargeMethodType.Spaces
                    ' Any other enum value is looked up as Units.
                    Case Else : .RowFilter = " [Numfield1] = " & eCommodityChargeMethodType.Units
                End Select

                ' Zero rows and duplicate rows both skip this block, leaving strReturn empty
                ' rather than picking one row.
                If .Count = 1 Then
                    Select Case eReturnField
                        Case LANTAVIA.Enums.ReturnTypes.Description : strReturn = .Item(0)("Description").ToString
                        Case LANTAVIA.Enums.ReturnTypes.ID : strReturn = .Item(0)("ID").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField1 : strReturn = .Item(0)("NumField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField2 : strReturn = .Item(0)("NumField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField3 : strReturn = .Item(0)("NumField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField4 : strReturn = .Item(0)("NumField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.NumField5 : strReturn = .Item(0)("NumField5").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField1 : strReturn = .Item(0)("FlagField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField2 : strReturn = .Item(0)("FlagField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField3 : strReturn = .Item(0)("FlagField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField4 : strReturn = .Item(0)("FlagField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.FlagField5 : strReturn = .Item(0)("FlagField5").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField1 : strReturn = .Item(0)("TextField1").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField2 : strReturn = .Item(0)("TextField2").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField3 : strReturn = .Item(0)("TextField3").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField4 : strReturn = .Item(0)("TextField4").ToString
                        Case LANTAVIA.Enums.ReturnTypes.TextField5 : strReturn = .Item(0)("TextField5").ToString
                    End Select

                End If

            End With

        Catch err As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return strReturn
    End Function

End Class
