' Holds the settings of one pricing code together with the state of a pricing search: a parameter
' record read from the PRICING_CODE param table, the list of pricing tables the code uses, a
' per-table value map, parent-table info and matching effective-date results. Each constructor
' first builds or receives the connection variables, then resets the search state with
' InitAllPricingTables, and then either loads a pricing code (found from an internal pricing enum,
' or by ID) or only records a main pricing type. The connection has to be set first, because every
' error path reports through its handler. The read-only properties interpret the text and flag
' fields of the loaded parameter, and fall back to defaults when no parameter is present.
Option Strict On
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Partial Public Class clsNewPricingCodeVariables
    Implements INewPricingCodeVariables

#Region "Public Properites"
    Public Property eInternalPricingEnum As enumInternalPricingCode Implements INewPricingCodeVariables.eInternalPricingEnum
        Get
            Return _eInternalPricingEnum
        End Get
        Set(value As enumInternalPricingCode)
            _eInternalPricingEnum = value
        End Set
    End Property

    ''' <summary>
    ''' The loaded PRICING_CODE record; the data-type and Is... properties below read all their
    ''' values from it.
    ''' </summary>
    Public Property prmPricingCode As cls_Param Implements INewPricingCodeVariables.prmPricingCode
        Get
            Return _prmPricingCode
        End Get
        Set(value As cls_Param)
            _prmPricingCode = value
        End Set
    End Property

    ''' <summary>
    ''' Decides which table types Contains, AllowBlanks and ParentTables treat as part of this
    ''' pricing code.
    ''' </summary>
    Public Property CodeTablesList As List(Of cls_PricingTable) Implements INewPricingCodeVariables.CodeTablesList
        Get
            Return _lstCodeTables
        End Get
        Set(value As List(Of cls_PricingTable))
            _lstCodeTables = value
        End Set
    End Property

    Public Property LastPricingSearch As cls_PricingSearch Implements INewPricingCodeVariables.LastPricingSearch
        Get
            Return _lastPricingSearch
        End Get
        Set(value As cls_PricingSearch)
            _lastPricingSearch = value
        End Set
    End Property

    ''' <summary>
    ''' Declared with an upper bound of 12, so it holds 13 entries, indexed 0 to 12.
    ''' </summary>
    Public TableSearchSettings(12) As EnumSearchSettings
    Public SenderDelZoneCode As String
    Public ReceiverDelZoneCode As String
    Public SenderDelZoneDesc As String
    Public ReceiverDelZoneDesc As String
#End Region

#Region "Private Variables"
    ''' <summary>
    ''' Assigning Nothing gives the enum's zero value; only the constructor that takes an
    ''' enumPricingType sets it to anything else.
    ''' </summary>
    Private _eMainPricingType As enumPricingType = Nothing
    ''' <summary>
    ''' InitAllPricingTables fills it with one entry per enumPricingTableType, each starting at 0,
    ''' so a lookup by any table type finds a key.
    ''' </summary>
    Private _dicAllTableValues As New SortedDictionary(Of enumPricingTableType, Long)
    Private _dicAllParentTableValues As New SortedDictionary(Of enumPricingTableType, cls_TableParentInfo)
    Private _bInRecursiveSearch As Boolean = False
    Private _dtsMatchingEffDates As DataSet = Nothing
    Private _sFullSQLQuery As String = String.Empty
    Private _typConnection As IConnectionVars
    Private _eInternalPricingEnum As enumInternalPricingCode
    ''' <summary>
    ''' Starts as an empty cls_Param, so the property is not Nothing even before a pricing code is
    ''' loaded.
    ''' </summary>
    Private _prmPricingCode As New cls_Param
    Private _lstCodeTables As New List(Of cls_PricingTable)
    Private _lastPricingSearch As cls_PricingSearch
    Private _typSearchDefs As clsDefaultValueVar = Nothing
    Private _bInvProductCodeDefault As Boolean = False
    Private SenderAreaID As Long
    Private ReceiverAreaID As Long
    Private DebtorID As Long
#End Region

    Public ReciprocalDetailsSet As Boolean = False
    Public ReciprocalChargeZoneID As Long
    Public ReciprocalChargeZoneCode As String = String.Empty
    Public ReciprocalChargeZoneDesc As String = String.Empty
    Public OriginalChargeZoneID As Long
    Public UsingReciprocalChargeZone As Boolean
    Private OriginalFromDelZoneID As Long
    Private OriginalToDelZoneID As Long
    Public UsingReciprocalDeliveryZones As Boolean
    Private OriginalFromAreaID As Long
    Private OriginalToAreaID As Long
    Public ToAreaCode As String = String.Empty
    Public ToAreaDesc As String = String.Empty
    Public FromAreaCode As String = String.Empty
    Public FromAreaDesc As String = String.Empty
    Public UsingReciprocalAreas As Boolean
    Private OriginalFromDepotID As Long
    Private OriginalToDepotID As Long
    Public FromDepotCode As String = String.Empty
    Public FromDepotDesc As String = String.Empty
    Public ToDepotCode As String = String.Empty
    Public ToDepotDesc As String = String.Empty
    Public UsingReciprocalDepots As Boolean

    ''' <summary>
    ''' Resets the per-search state and leaves CodeTablesList and prmPricingCode untouched. The
    ''' Clear must come before the loop, because SortedDictionary.Add throws on a duplicate key;
    ''' without it a second call would fail on the first enum value and end in the catch.
    ''' </summary>
    Public Sub InitAllPricingTables() Implements INewPricingCodeVariables.InitAllPricingTables
        Try
            _dicAllTableValues.Clear()
            For Each eValue As enumPricingTableType In System.Enum.GetValues(GetType(enumPricingTableType))
                _dicAllTableValues.Add(eValue, 0)
            Next

            _dicAllParentTableValues.Clear()
            _dtsMatchingEffDates = Nothing
        Catch ex As Exception
            ' Only reached after a constructor has assigned _typConnection, because every
            ' constructor sets it before calling this method.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public ReadOnly Property FixedValueDataType As String Implements INewPricingCodeVariables.FixedValueDataType
        Get
            ' A VB string compared with "" also matches Nothing, so a missing TextField1 also
            ' gives the "$" default.
            If prmPricingCode Is Nothing OrElse prmPricingCode.TextField1 = "" Then Return "$"
            Return prmPricingCode.TextField1
        End Get
    End Property

    Public ReadOnly Property UnitValueDataType As String Implements INewPricingCodeVariables.UnitValueDataType
        Get
            ' Same rule as FixedValueDataType but for TextField2, with "%" as the default.
            If prmPricingCode Is Nothing OrElse prmPricingCode.TextField2 = "" Then Return "%"
            Return prmPricingCode.TextField2
        End Get
    End Property

    ''' <summary>
    ''' The flag fields do not map in order: FlagField1 is quantity break, 2 is hide minimum value,
    ''' 5 is hide maximum quantity, 3 is use end date and 4 is allow gaps. Only a value of 1 counts
    ''' as set.
    ''' </summary>
    Public ReadOnly Property IsQuantityBreak As Boolean Implements INewPricingCodeVariables.IsQuantityBreak
        Get
            If prmPricingCode Is Nothing Then Return False
            Return prmPricingCode.FlagField1 = 1
        End Get
    End Property

    Public ReadOnly Property IsHideMinimumValue As Boolean Implements INewPricingCodeVariables.IsHideMinimumValue
        Get
            If prmPricingCode Is Nothing Then Return False
            Return prmPricingCode.FlagField2 = 1
        End Get
    End Property

    Public ReadOnly Property IsHideMaximumQty As Boolean Implements INewPricingCodeVariables.IsHideMaximumQty
        Get
            If prmPricingCode Is Nothing Then Return False
            Return prmPricingCode.FlagField5 = 1
        End Get
    End Property

    Public ReadOnly Property IsUseEndDate As Boolean Implements INewPricingCodeVariables.IsUseEndDate
        Get
            If prmPricingCode Is Nothing Then Return False
            Return prmPricingCode.FlagField3 = 1
        End Get
    End Property

    Public ReadOnly Property IsAllowGapsInDateRange As Boolean Implements INewPricingCodeVariables.IsAllowGapsInDateRange
        Get
            If prmPricingCode Is Nothing Then Return False
            Return prmPricingCode.FlagField4 = 1
        End Get
    End Property

    ''' <summary>
    ''' Returns a new dictionary holding only the parent entries whose table type appears in
    ''' CodeTablesList. For example, if parent info is stored for two types but the list holds only
    ''' the first, the result has one entry. Adding to or removing from the result does not change
    ''' the stored dictionary.
    ''' </summary>
    Public ReadOnly Property ParentTables As SortedDictionary(Of enumPricingTableType, cls_TableParentInfo) Implements INewPricingCodeVariables.ParentTables
        Get
            If _dicAllParentTableValues Is Nothing Then Return Nothing
            Return New SortedDictionary(Of enumPricingTableType, cls_TableParentInfo)(_dicAllParentTableValues.Where(Function(x) CodeTablesList.Select(Function(y) y.TableTypeEnum).ToList.Contains(x.Key)).ToDictionary(Function(x) x.Key, Function(x) x.Value))
        End Get
    End Property

    Public ReadOnly Property MainPricingType As enumPricingType Implements INewPricingCodeVariables.MainPricingType
        Get
            Return _eMainPricingType
        End Get
    End Property

    ''' <summary>
    ''' True when at least one table in the list has the given type; a Nothing list gives False.
    ''' </summary>
    Public Function Contains(ByVal ePricingTable As enumPricingTableType) As Boolean Implements INewPricingCodeVariables.Contains
        If CodeTablesList Is Nothing Then Return False
        Return CodeTablesList.Where(Function(y) y.TableTypeEnum = ePricingTable).ToList.Count > 0
    End Function

    ''' <summary>
    ''' Set to Nothing by InitAllPricingTables, so it reads Nothing after construction or a reset
    ''' until a search fills it.
    ''' </summary>
    Public ReadOnly Property FullMatchingEffDates() As DataSet Implements INewPricingCodeVariables.FullMatchingEffDates
        Get
            Return _dtsMatchingEffDates
        End Get
    End Property

    ''' <summary>
    ''' When several tables share the type, the first one's AllowBlanks setting wins; types that are
    ''' not part of the code always give False.
    ''' </summary>
    Public Function AllowBlanks(ByVal ePricingTable As enumPricingTableType) As Boolean Implements INewPricingCodeVariables.AllowBlanks
        If Not Contains(ePricingTable) Then Return False
        Return CodeTablesList.Where(Function(x) x.TableTypeEnum = ePricingTable).Select(Function(x) x.AllowBlanks).FirstOrDefault
    End Function

    ''' <summary>
    ''' Finds the PRICING_CODE record linked to the internal enum and then loads by its ID. When no
    ''' record is found, GetParamClass returns an unpopulated cls_Param, and its default ID is
    ''' passed to LoadPricingCode unchanged.
    ''' </summary>
    Public Sub New(ByVal eMatchingInternalPricingCode As enumInternalPricingCode, ByVal chlHandler As CentralHandlerLibrary.IHandler, ByVal prmParameter As ManageParameters.IManageParameters)
        Try
            _typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, DirectCast(chlHandler.DatabaseObject, IDatabaseInterface), DirectCast(chlHandler.MultiLingualObject, Multilingual.IProcessor), prmParameter)
            InitAllPricingTables()
            prmPricingCode = GetParamClass("PRICING_CODE", eMatchingInternalPricingCode)
            LoadPricingCode(prmPricingCode.ID)
        Catch ex As Exception
            ' Reports through the chlHandler argument rather than _typConnection, since the
            ' exception may come from InitialiseConnectionVar before _typConnection is assigned.
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub New(ByVal lPricingCodeID As Long, ByVal chlHandler As CentralHandlerLibrary.IHandler, ByVal prmParameter As ManageParameters.IManageParameters)
        Try
            _typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, DirectCast(chlHandler.DatabaseObject, IDatabaseInterface), DirectCast(chlHandler.MultiLingualObject, Multilingual.IProcessor), prmParameter)
            InitAllPricingTables()
            LoadPricingCode(lPricingCodeID)
        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the caller's connection variables instead of building new ones from a handler.
    ''' </summary>
    Public Sub New(ByVal lPricingCodeID As Long, ByVal typConnection As IConnectionVars)
        Try
            _typConnection = typConnection
            InitAllPricingTables()
            LoadPricingCode(lPricingCodeID)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads no pricing code: prmPricingCode stays the empty instance from the field initialiser
    ''' and CodeTablesList stays empty, so Contains returns False for every table type.
    ''' </summary>
    Public Sub New(ByVal eMainPricingType As enumPricingType, ByVal chlHandler As CentralHandlerLibrary.IHandler, ByVal prmParameter As ManageParameters.IManageParameters)
        Try
            _typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, DirectCast(chlHandler.DatabaseObject, IDatabaseInterface), DirectCast(chlHandler.MultiLingualObject, Multilingual.IProcessor), prmParameter)
            InitAllPricingTables()
            _eMainPricingType = eMainPricingType
        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Two-step lookup. It first gets the ID of the INTERNAL_PRICING_CODE entry that matches the
    ''' enum's integer value, then reads the PRICING_CODE rows whose NumField10 holds that ID. The
    ''' sParam argument is not read; the table name is fixed in the code.
    ''' </summary>
    Private Function GetParamClass(ByVal sParam As String, ByVal eMatchingInternalPricingCode As enumInternalPricingCode) As cls_Param
        Dim prmParam As New cls_Param
        Try
            Dim dtsDataSet As DataSet = Nothing
            Dim lInternalPricingCodeID As Long
            lInternalPricingCodeID = clsParamVar.GetID(_typConnection, "INTERNAL_PRICING_CODE", CType(eMatchingInternalPricingCode, Integer), ReturnTypes.NumField1, False)
            ' A non-positive ID means no internal entry matched; the method logs a warning and
            ' returns the empty parameter.
            If lInternalPricingCodeID > 0 Then
                ' The filter is built by concatenating a Long, so only digits enter the filter
                ' text.
                dtsDataSet = clsParamVar.GetDataset(_typConnection, "PRICING_CODE", True, True, "NumField10 = " & lInternalPricingCodeID & "", False)
                Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                    ' An empty result or a read error returns the unpopulated parameter without
                    ' logging anything.
                    Case TrueFalseErrorType.Error_Has_Occured, TrueFalseErrorType.True
                        Return prmParam
                    Case TrueFalseErrorType.False
                        ' With several matches, row 0 is used and a warning lists every code. For
                        ' example, rows with codes A and B give the list "A, B" and name A as the
                        ' one used.
                        If dtsDataSet.Tables(0).Rows.Count > 1 Then
                            Dim sWarning As String = String.Empty
                            Dim lstMatchingPricingCodes As New List(Of String)
                            prmParam = PopulateParam(dtsDataSet)
                            For Each drvMatchingPricingCodes As DataRowView In dtsDataSet.Tables(0).DefaultView
                                lstMatchingPricingCodes.Add(CStr(drvMatchingPricingCodes.Item("Code")))
                            Next
                            Dim sMatchingPricingCodes As String = String.Join(", ", lstMatchingPricingCodes.ToArray)
                            sWarning = "Warning: Internal Pricing Mechanism enum " & eMatchingInternalPricingCode.ToString & " matches with more than one Pricing Code (" & sMatchingPricingCodes & "), but only first matching Pricing Code will be used: " & lstMatchingPricingCodes.First()
                            ' Logged through LogErrorOnce, keyed by class and method name.
                            clsTransportPricingCommon.LogErrorOnce("clsNewPricingCodeVariables." & Reflection.MethodBase.GetCurrentMethod().Name, sWarning, _typConnection)
                        Else
                            prmParam = PopulateParam(dtsDataSet)
                        End If
                End Select
            Else
                Dim sWarning As String = String.Empty
                sWarning = "Warning: Internal Pricing Mechanism enum " & eMatchingInternalPricingCode.ToString & " doesn't match any entries in internal pricing code param"
                clsTransportPricingCommon.LogErrorOnce("clsNewPricingCodeVariables." & Reflection.MethodBase.GetCurrentMethod().Name, sWarning, _typConnection)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Also reached after the catch, so callers get whatever parameter was built up to the
        ' point of failure.
        Return prmParam
    End Function

    ''' <summary>
    ''' Given a row in a data set, we'll extract the param info and return it.
    ''' </summary>
    ''' <param name="dtsDataset">This is the dataset that will be used to extract the values.</param>
    ''' <param name="iRow">This is the row within the data set we're going to take the info from.</param>
    ''' <returns>Returns the built Param Class.</returns>
    Public Function PopulateParam(ByVal dtsDataset As DataSet, Optional ByVal iRow As Integer = 0) As cls_Param
        ' Copies every column of the chosen row into a new cls_Param. An empty dataset returns the
        ' object unfilled, and a dataset error is reported with the connector's stored exception.
        ' An out-of-range iRow throws before any field is set, and the catch reports it.
        Dim typParam As New cls_Param
        Try
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error_Has_Occured
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim drwRow As DataRow = dtsDataset.Tables(0).Rows(iRow)

                    typParam.ID = CLng(drwRow("ID"))
                    typParam.Code = drwRow("Code").ToString
                    typParam.Description = drwRow("Description").ToString
                    typParam.TextField1 = drwRow("TextField1").ToString
                    typParam.TextField2 = drwRow("TextField2").ToString
                    typParam.TextField3 = drwRow("TextField3").ToString
                    typParam.TextField4 = drwRow("TextField4").ToString
                    typParam.TextField5 = drwRow("TextField5").ToString
                    ' The flag columns pass through CInt before being cast to YesNoType, as Option
                    ' Strict requires.
                    typParam.FlagField1 = CType(CInt(drwRow("FlagField1")), YesNoType)
                    typParam.FlagField2 = CType(CInt(drwRow("FlagField2")), YesNoType)
                    typParam.FlagField3 = CType(CInt(drwRow("FlagField3")), YesNoType)
                    typParam.FlagField4 = CType(CInt(drwRow("FlagField4")), YesNoType)
                    typParam.FlagField5 = CType(CInt(drwRow("FlagField5")), YesNoType)
                    typParam.NumField1 = CDbl(drwRow("NumField1"))
                    typParam.NumField2 = CDbl(drwRow("NumField2"))
                    typParam.NumField3 = CDbl(drwRow("NumField3"))
                    typParam.NumField4 = CDbl(drwRow("NumField4"))
                    typParam.NumField5 = CDbl(drwRow("NumField5"))
                    typParam.NumField6 = CDbl(drwRow("NumField6"))
                    typParam.NumField7 = CDbl(drwRow("NumField7"))
                    typParam.NumField8 = CDbl(drwRow("NumField8"))
                    typParam.NumField9 = CDbl(drwRow("NumField9"))
                    typParam.NumField10 = CDbl(drwRow("NumField10"))
                    typParam.NumField11 = CDbl(drwRow("NumField11"))
                    typParam.NumField12 = CDbl(drwRow("NumField12"))
                    typParam.NumField13 = CDbl(drwRow("NumField13"))
                    ' LastUpdated is the only column checked for DBNull. A null in any other
                    ' converted column throws, the catch reports it, and the fields already copied
                    ' stay set.
                    If Not IsDBNull(drwRow("LastUpdated")) Then typParam.LastUpdated = CDate(drwRow("LastUpdated"))
                    typParam.UserID = CLng(drwRow("UserID"))
                    typParam.IsModified = CInt(drwRow("IsModified"))
                    typParam.RowBackColour = drwRow("RowBackColour").ToString

                    drwRow = Nothing
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typParam
    End Function

End Class
