' Resolves the default tax. GetBASTaxCode chooses a tax code by whether module ICSTH is installed,
' and GetDefaultTaxID maps that code through the BAS_DEFAULT_TAX parameters to a tax ID.
' GetDefaultTaxClass then caches that ID's TAX parameter row in shared state. GetDefaultTaxCode
' and GetDefaultTaxRate reload the cache whenever the current language ID differs from the one
' recorded at the last load, which includes the first call because the recorded ID starts at -1.
' BackCalculateTaxfromTotal separately extracts the tax from a tax-inclusive amount.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsTax
    Private Const _sDefaultTaxCode As String = "BAS_GST"
    Private Const _sThaiTaxCode As String = "VAT"
    ''' <summary>
    ''' Cached TAX parameter row, Nothing until GetDefaultTaxClass first runs.
    ''' </summary>
    Private Shared _typParam As cls_Param
    ''' <summary>
    ''' Starts at -1 so the first code or rate request always triggers a load.
    ''' </summary>
    Private Shared _lLastLanguageID As Long = -1

    'Returns the default code for the country in which you work
    ' Added country check
    Public Shared Function GetBASTaxCode(typConnection As IConnectionVars) As String
        ' The default code also stands if the module check throws.
        GetBASTaxCode = _sDefaultTaxCode
        Try
            If clsModulesInstalled.IsModuleInst(enumLANTAVIAModules.ICSTH, typConnection, False) Then GetBASTaxCode = _sThaiTaxCode
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    'Returns the ID for the tax with code = BAS_GST (or the equivalent tax code for the country you are working in)
    Public Shared Function GetDefaultTaxID(typConnection As IConnectionVars) As Long
        ' Returns 0 unless the BAS_DEFAULT_TAX row for the code has FlagField1 = Yes, in which
        ' case its NumField1 holds the tax ID.
        GetDefaultTaxID = 0
        Try
            Dim lTaxID As Long
            Dim typParam As cls_Param

            Dim sTaxCode As String = GetBASTaxCode(typConnection)

            lTaxID = CLng(typConnection.prmParameters.GetParamID("BAS_DEFAULT_TAX", SearchParam_Types.Code, sTaxCode, SearchParam_SortByTypes.ID))

            typParam = typConnection.prmParameters.GetParamClass("BAS_DEFAULT_TAX", lTaxID)

            If typParam.FlagField1 = YesNoType.Value_Yes Then
                GetDefaultTaxID = CLng(typParam.NumField1)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Refreshes the cache; when no TAX row is found (ID 0) a message naming the tax code is shown,
    ''' but the language is still recorded, so no reload happens until the language changes.
    ''' </summary>
    Public Shared Sub GetDefaultTaxClass(typConnection As IConnectionVars)
        Try
            Dim lTaxID As Long

            Dim sTaxCode As String = GetBASTaxCode(typConnection)
            lTaxID = GetDefaultTaxID(typConnection)

            _typParam = typConnection.prmParameters.GetParamClass("TAX", lTaxID)
            If _typParam.ID = 0 Then typConnection.chlHandler.MLMsg_Handler("clsTax_1", MsgBoxStyle.Exclamation, {sTaxCode})

            _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    Public Shared Function GetDefaultTaxCode(typConnection As IConnectionVars) As String
        GetDefaultTaxCode = ""
        Dim sCode As String

        Try

            If _lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                Call GetDefaultTaxClass(typConnection)
            End If
            ' If the cache was never loaded this throws, and the handler returns an empty string.
            sCode = _typParam.Code
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Exit Function
        End Try

        GetDefaultTaxCode = sCode
    End Function
    Public Shared Function GetDefaultTaxRate(typConnection As IConnectionVars) As Decimal
        GetDefaultTaxRate = 0
        'Should not be here if empty
        Dim decValue As Decimal = 0

        Try

            If _lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                Call GetDefaultTaxClass(typConnection)
            End If
            ' NumField1 of the TAX row holds the percentage rate; on exception the result stays 0.
            decValue = CDec(_typParam.NumField1)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Exit Function
        End Try

        GetDefaultTaxRate = decValue
    End Function
    ''' <summary>
    ''' Example: 9.99 inclusive at rate 10 with 2 digits gives 9.99 / 1.1 = 9.0818, rounded to 9.08,
    ''' so the tax is 0.91.
    ''' </summary>
    Public Shared Function BackCalculateTaxfromTotal(decUnitPriceIncGST As Decimal, decTaxRate As Decimal, typConnection As IConnectionVars, Optional iNumDigits As Integer = -1) As Decimal
        BackCalculateTaxfromTotal = 0

        Try
            ' Calculates the tax amount from a rate
            ' The decTaxRate parmameter must be expressed as a percentage (eg 10 for 10%, not 0.1
            ' If decTaxRate = 10, this gets translated to a Tax Rate of 0.10 (10%)
            ' The formula is NOT  TotalAmountIncGST / (1+TaxRate) as this does not take into account rounding

            If decTaxRate = -100 Then
                ' A rate of -100 would make the divisor zero, so 0 is returned instead.
                BackCalculateTaxfromTotal = 0
            Else
                ' Rounding the ex-tax amount and subtracting keeps the ex-tax amount plus the tax
                ' equal to the inclusive amount exactly.
                BackCalculateTaxfromTotal = decUnitPriceIncGST - Mod_GlobalVariables.gcmlFunction.RoundNumber(CDbl(decUnitPriceIncGST / (1 + (CDbl(decTaxRate) * 0.01))), iNumDigits)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
