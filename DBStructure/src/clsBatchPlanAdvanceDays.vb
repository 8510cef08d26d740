''' <summary>
''' Holds the planning advance days for each batch stage and the translated labels for each material
''' kind, all read once in the constructor. Day values come from the PRODUCTION_PLANNING
''' default-value group, and labels come from the TRANSLATIONS parameters, falling back to the
''' English text. Callers then ask for a day count and a label in one of two ways: by a product
''' group code string, or by the type flags on a clsMasterBatchPlanning.clsBatchesToPlan record. The
''' record-based lookups also weigh the record's QA test interval against the stage's configured
''' days.
''' </summary>
Public Class clsBatchPlanAdvanceDays
    ''' <summary>
    ''' Shared by every instance: it is created on the first construction with that call's
    ''' connection, and later instances reuse it whatever connection they are given.
    ''' </summary>
    Private Shared _typProdPlanDefaults As clsDefaultValueVar 'Default Values module -- used only here
    Private _iNumPWAdvanceDays As Integer 'Batch Planning Window -- Planning advance days for Pre Weigh
    Private _iNumBLAdvanceDays As Integer 'Batch Planning Window -- Planning advance days for Blend
    Private _iNumWIPAdvanceDays As Integer 'Batch Planning Window -- Planning advance days for Pre Packs
    Private _iNumFPAdvanceDays As Integer 'Batch Planning Window -- Planning advance days for Finished Goods
    Private _sFinishedGoods As String 'Batch Planning Finished Goods translation
    Private _sRawMaterials As String 'Batch Planning Raw Materials translation
    Private _sPackaging As String 'Batch Planning Packaging translation
    Private _sPrePacks As String 'Batch Planning Pre packed item translation
    Private _sBlend As String 'Batch Planning Blend translation
    Private _sPreWeigh As String 'Batch Planning Pre-Weigh translation
    Private _sQATestInterval As String 'Batch Planning Q/A Test Interval translation
    ''' <summary>
    ''' Shared across instances and starts at 0. It stands in for any stage whose configured value
    ''' is 0, and it is the result of the day lookups when nothing matches.
    ''' </summary>
    Private Shared _iDefaultAdvanceDays As Integer = 0

    ''' <summary>
    ''' Fills each stage's days first and each label after. An exception at any step goes to the
    ''' connection's error handler, and the fields not yet reached stay at 0 or unset.
    ''' </summary>
    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) 'Constructor

        Try
            If _typProdPlanDefaults Is Nothing Then
                ' Built only while the shared field is still Nothing, so the defaults group is
                ' read through the first connection only.
                _typProdPlanDefaults = New clsDefaultValueVar(typConnection, "PRODUCTION_PLANNING")
            End If
            ' Val yields 0 for missing or non-numeric text and reads a leading number such as "7
            ' days" as 7. The Double result is narrowed to Integer on assignment.
            PWAdvanceDays = Val(_typProdPlanDefaults.GetValue("PW_ADVANCE_DAYS", LANTAVIA.Enums.EnumReturnValue.eAlwaysReturnDefault))

            ' Only exactly 0 is replaced, so a negative value is kept. The default is copied now,
            ' so a later change to DefaultAdvanceDays does not reach this instance's stage values.
            If PWAdvanceDays = 0 Then
                PWAdvanceDays = _iDefaultAdvanceDays
            End If

            BLAdvanceDays = Val(_typProdPlanDefaults.GetValue("BL_ADVANCE_DAYS", LANTAVIA.Enums.EnumReturnValue.eAlwaysReturnDefault))

            If BLAdvanceDays = 0 Then
                BLAdvanceDays = _iDefaultAdvanceDays
            End If

            FPAdvanceDays = Val(_typProdPlanDefaults.GetValue("FP_ADVANCE_DAYS", LANTAVIA.Enums.EnumReturnValue.eAlwaysReturnDefault))

            If FPAdvanceDays = 0 Then
                FPAdvanceDays = _iDefaultAdvanceDays
            End If

            WIPAdvanceDays = Val(_typProdPlanDefaults.GetValue("WIP_ADVANCE_DAYS", LANTAVIA.Enums.EnumReturnValue.eAlwaysReturnDefault))

            If WIPAdvanceDays = 0 Then
                WIPAdvanceDays = _iDefaultAdvanceDays
            End If

            'Translations
            _sFinishedGoods = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.ePARAM_NAME, "Finished Goods", LANTAVIA.Enums.SearchParam_SortByTypes.ID)
            ' An empty result from the parameter search means no translation was found, so the
            ' English text used as the search key becomes the label. The same pattern repeats for
            ' each label below.
            If _sFinishedGoods = "" Then
                _sFinishedGoods = "Finished Goods"
            End If

            _sRawMaterials = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.ePARAM_NAME, "Raw Materials", LANTAVIA.Enums.SearchParam_SortByTypes.ID)
            If _sRawMaterials = "" Then
                _sRawMaterials = "Raw Materials"
            End If

            _sPackaging = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.ePARAM_NAME, "Packaging materials", LANTAVIA.Enums.SearchParam_SortByTypes.ID)
            If _sPackaging = "" Then
                _sPackaging = "Packaging materials"
            End If

            _sPrePacks = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.ePARAM_NAME, "Pre Packaged items", LANTAVIA.Enums.SearchParam_SortByTypes.ID)
            If _sPrePacks = "" Then
                _sPrePacks = "Pre Packaged items"
            End If

            _sBlend = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.ePARAM_NAME, "Blends", LANTAVIA.Enums.SearchParam_SortByTypes.ID)
            If _sBlend = "" Then
                _sBlend = "Blends"
            End If

            _sPreWeigh = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.ePARAM_NAME, "Pre-Weighs", LANTAVIA.Enums.SearchParam_SortByTypes.ID)
            If _sPreWeigh = "" Then
                _sPreWeigh = "Pre-Weighs"
            End If

            _sQATestInterval = typConnection.prmParameters.GetParamID("TRANSLATIONS", LANTAVIA.Enums.SearchParam_Types.ePARAM_NAME, "Quality Assurance test interval", LANTAVIA.Enums.SearchParam_SortByTypes.ID)
            If _sQATestInterval = "" Then
                _sQATestInterval = "Quality Assurance test interval"
            End If

        Catch ex As Exception
            ' Reports under the name of the current method with critical style, and construction
            ' carries on to return a partly filled object.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Property PWAdvanceDays() As Integer 'Batch Planning Window -- Planning advance days
        Get
            Return _iNumPWAdvanceDays
        End Get
        Private Set(ByVal Value As Integer)
            _iNumPWAdvanceDays = Value
        End Set
    End Property

    Public Property BLAdvanceDays() As Integer 'Batch Planning Window -- Planning advance days
        Get
            Return _iNumBLAdvanceDays
        End Get
        Private Set(ByVal Value As Integer)
            _iNumBLAdvanceDays = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other stage properties, this setter is public, so callers may overwrite the Pre
    ''' Pack days after construction.
    ''' </summary>
    Public Property WIPAdvanceDays() As Integer 'Batch Planning Window -- Planning advance days
        Get
            Return _iNumWIPAdvanceDays
        End Get
        Set(ByVal value As Integer)
            _iNumWIPAdvanceDays = value
        End Set
    End Property

    Public Property FPAdvanceDays() As Integer 'Batch Planning Window -- Planning advance days
        Get
            Return _iNumFPAdvanceDays
        End Get
        Private Set(ByVal Value As Integer)
            _iNumFPAdvanceDays = Value
        End Set
    End Property

    ''' <summary>
    ''' Backed by the shared field, so setting it changes the default for all instances. Stage
    ''' values that have already been loaded are not affected.
    ''' </summary>
    Public Property DefaultAdvanceDays() As Integer 'Batch Planning Window -- Planning advance days default init. value
        Get
            Return _iDefaultAdvanceDays
        End Get
        Set(ByVal value As Integer)
            _iDefaultAdvanceDays = value
        End Set
    End Property


    Public Function GetAdvanceDays(ByVal sProductGroupCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Integer
        ' Assigned before the Try, so an unknown code, or a Nothing code that throws inside the
        ' Try, still returns the default.
        GetAdvanceDays = DefaultAdvanceDays
        Try
            ' Matching ignores case and surrounding spaces, so " fg " returns FPAdvanceDays. Codes
            ' for raw materials and packaging have no case here and fall back to the default.
            Select Case sProductGroupCode.Trim.ToUpper
                Case "PW"
                    GetAdvanceDays = PWAdvanceDays
                Case "BL"
                    GetAdvanceDays = BLAdvanceDays
                Case "FG"
                    GetAdvanceDays = FPAdvanceDays
                Case "WIP"
                    GetAdvanceDays = WIPAdvanceDays
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Function DescribeAdvanceDays(ByVal sProductGroupCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' An unmatched code returns an empty string, and the QA test interval is never appended on
        ' this path.
        DescribeAdvanceDays = ""
        Try
            Select Case sProductGroupCode.Trim.ToUpper
                Case "PW"
                    DescribeAdvanceDays = _sPreWeigh
                Case "BL"
                    DescribeAdvanceDays = _sBlend
                Case "FG"
                    DescribeAdvanceDays = _sFinishedGoods
                Case "WIP"
                    DescribeAdvanceDays = _sPrePacks
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Function GetAdvanceDays(ByRef typBatchPlanAdvDays As clsMasterBatchPlanning.clsBatchesToPlan, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Integer
        ' A record with none of the type flags set gets the default, whatever its QA test interval
        ' is.
        GetAdvanceDays = DefaultAdvanceDays
        Try
            If typBatchPlanAdvDays.bIsFinishedGoods Then
                ' The longer of the stage days and the QA interval wins. For example,
                ' FPAdvanceDays = 3 with iQATestInterval = 5 returns 5, and with an interval of 2
                ' it returns 3.
                GetAdvanceDays = Math.Max(FPAdvanceDays, typBatchPlanAdvDays.iQATestInterval)

            ElseIf typBatchPlanAdvDays.bIsRawMaterial Then
                ' Raw materials and packaging have no configured days, so only the QA interval
                ' counts, floored at 0. An interval of -1 therefore gives 0.
                GetAdvanceDays = Math.Max(0, typBatchPlanAdvDays.iQATestInterval)

            ElseIf typBatchPlanAdvDays.bIsPackaging Then
                GetAdvanceDays = Math.Max(0, typBatchPlanAdvDays.iQATestInterval)

            ElseIf typBatchPlanAdvDays.bIsPrePack Then
                GetAdvanceDays = Math.Max(WIPAdvanceDays, typBatchPlanAdvDays.iQATestInterval)
            End If

            ' Checked after the first chain and not in it, so the Blend or Pre-Weigh flag
            ' overrides any earlier match. A record flagged both Pre Pack and Blend gets the Blend
            ' result.
            If typBatchPlanAdvDays.bIsBlend Then
                GetAdvanceDays = Math.Max(BLAdvanceDays, typBatchPlanAdvDays.iQATestInterval)
            ElseIf typBatchPlanAdvDays.bIsPreWeigh Then
                GetAdvanceDays = Math.Max(PWAdvanceDays, typBatchPlanAdvDays.iQATestInterval)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Function DescribeAdvanceDays(ByRef typBatchPlanAdvDays As clsMasterBatchPlanning.clsBatchesToPlan, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' The label is chosen with the same flag priority as the record-based GetAdvanceDays, so
        ' the label and the day count refer to the same stage.
        DescribeAdvanceDays = ""
        Try
            If typBatchPlanAdvDays.bIsFinishedGoods Then
                DescribeAdvanceDays = _sFinishedGoods

            ElseIf typBatchPlanAdvDays.bIsRawMaterial Then
                DescribeAdvanceDays = _sRawMaterials

            ElseIf typBatchPlanAdvDays.bIsPackaging Then
                DescribeAdvanceDays = _sPackaging

            ElseIf typBatchPlanAdvDays.bIsPrePack Then
                DescribeAdvanceDays = _sPrePacks
            End If

            If typBatchPlanAdvDays.bIsBlend Then
                DescribeAdvanceDays = _sBlend
            ElseIf typBatchPlanAdvDays.bIsPreWeigh Then
                DescribeAdvanceDays = _sPreWeigh
            End If

            ' Recomputes the day count and names the QA interval when the interval equals the
            ' result, and a tie counts too. For example, Finished Goods with FP = 3 and an
            ' interval of 3 gives "Finished Goods Quality Assurance test interval".
            If typBatchPlanAdvDays.iQATestInterval = GetAdvanceDays(typBatchPlanAdvDays, typConnection) Then
                DescribeAdvanceDays += " " + _sQATestInterval
            ElseIf typBatchPlanAdvDays.bIsFinishedGoods Then
                ' Reached only when the stage days exceeded the QA interval. For example, FP = 3
                ' with an interval of 1 gives "Finished Goods Despatch preparation". Other stages
                ' in that case get no suffix.
                DescribeAdvanceDays += " Despatch preparation"
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
