Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Reflection


'Class defining fonctions relatives to pricing
Public Class clsPricingCode
	Public Const IMS_Customer_Price As String = "CP"
	Public Const IMS_Volume_Price As String = "VOLPRI"
	Public Const IMS_CostPlus_Price As String = "CPLUS"
	Public Const IMS_Customer_Product_Price_Volume As String = "CPV"
	Public Const IMS_Customer_Discount_Volume As String = "CDV"
	Public Const IMS_SalesGroup_Price_Volume As String = "SGPV"
	Public Const IMS_SalesGroup_Discount_Volume As String = "SGDV"
	Public Const IMS_Customer_Product_Price_AreaVolume As String = "CPAV"
	Public Const IMS_Customer_Discount_AreaVolume As String = "CDAV"
	Public Const IMS_SalesGroup_Price_AreaVolume As String = "SGPAV"
	Public Const IMS_SalesGroup_Discount_AreaVolume As String = "SGDAV"
	Public Const IMS_Catalogue_Product_Price_Volume As String = "CPPV"
	Public Const IMS_GroupSpecialPrice As String = "GRP_SPEC_PRC"
	Public Const IMS_GroupPercentageDiscount As String = "GRP_PERC_DISC"
	Public Const IMS_MaxDiscount As String = "MAX_DISCOUNT"

	' Code for TMS suoo
	Public Const SupplierProductPricing As String = "SPP"
	Public Const SupplierProductGroupPricing As String = "SPGP"

	' Code for Micro Lab pricing
	Public Const MicroLabTestPricing As String = "LAB_COST"

	'Code for TMS Service Charge
	Public Const ServiceCharge As String = "SERV_CHRGE"

	'Code for TMS system
	Public Const TMS_CubicConversion As String = "CUBIC"
	Public Const TMS_CubicConversion_Onforwarding As String = "OCUB"

	''' <summary>
	''' Get ID of a pricing code from the internal Enum
	''' </summary>
	''' <param name="eType">Pricing code Enum</param>
	''' <param name="typConnection">Current connection object</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetPricingCodeID(ByVal eType As enumPricingType, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long
		Dim msthis As String = MethodInfo.GetCurrentMethod.Name
		Dim lReturn As Long = 0
		Try
			' The PRICINGCODE_TYPE row is found by its SpecialCode matching the enum value.
			Dim typParamG As LANTAVIA.Entities.cls_Param = clsParamVar.GetClass(typConnection, "PRICINGCODE_TYPE", ReturnTypes.NumField1, eType, True)
			If typParamG Is Nothing Then
				' 0 when no row matches the type.
				Return lReturn
			Else
				' NumField2 of that row is the pricing code ID.
				Return typParamG.NumField2
			End If
		Catch ex As Exception
			' After the error is reported the method falls through and returns 0.
			typConnection.chlHandler.Err_Handler(msthis, ex, MsgBoxStyle.Critical)
		End Try
		Return lReturn
	End Function

	''' <summary>
	''' Get ID of a pricing code from the code name
	''' </summary>
	''' <param name="sPricingCode">Pricing Code name</param>
	''' <param name="typConnection">Current connection object</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetPricingCodeID(ByVal sPricingCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long
		Dim msthis As String = MethodInfo.GetCurrentMethod.Name
		Dim lReturn As Long = 0
		Try
			' Matches by code name, sorted by NumField1. Any failure is reported and 0 is
			' returned.
			lReturn = CLng(typConnection.prmParameters.GetParamID("PRICING_CODE", SearchParam_Types.Code, sPricingCode, SearchParam_SortByTypes.NumField1))
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(msthis, ex, MsgBoxStyle.Critical)
		End Try
		Return lReturn
	End Function

	''' <summary>
	''' Get ID of a pricing code from the Inbternal code Enum
	''' </summary>
	''' <param name="eInternalPricingCode">Internal Pricing code Enum</param>
	''' <param name="typConnection">Current connection object</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetPricingCodeID(ByVal eInternalPricingCode As enumInternalPricingCode, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long
		Dim msthis As String = MethodInfo.GetCurrentMethod.Name
		Dim lReturn As Long = 0
		Try
			' Two-step lookup. The enum value is matched against SpecialCode of
			' INTERNAL_PRICING_CODE to get that row's ID.
			Dim internalID As Long = clsParamVar.GetID(typConnection, "INTERNAL_PRICING_CODE", CInt(eInternalPricingCode), ReturnTypes.NumField1, False)
			' Then finds the PRICING_CODE row whose NumField10 holds that internal code ID.
			lReturn = clsParamVar.GetID(typConnection, "PRICING_CODE", CInt(internalID), ReturnTypes.NumField10, False)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(msthis, ex, MsgBoxStyle.Critical)
		End Try
		Return lReturn
	End Function

	''' <summary>
	''' Check if a pricing code is well structured
	''' </summary>
	''' <param name="PricingCodeID">Pricing code to be checked</param>
	''' <param name="PromptToContinueIfNoCriticalErrorFound">Prompt user for stopping if true</param>
	''' <param name="SkipMessageIfNoErrorsFound">Do not display any message if true</param>
	''' <param name="typConnection">Current connection object</param>
	''' <returns>True if pricing code is valid, false otherwise</returns>
	''' <remarks></remarks>
	Public Shared Function CheckPricingCodeIntegrity(ByVal PricingCodeID As Long, ByVal PromptToContinueIfNoCriticalErrorFound As Boolean, ByVal SkipMessageIfNoErrorsFound As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
		Dim msthis As String = MethodInfo.GetCurrentMethod.Name
		Dim bReturn As Boolean = False
		Dim cIntegrityCheck As New clsCheckPricingCode(typConnection)
		Try
			' An ID of 0 returns False without running the check. The Finally block still
			' disposes the checker.
			If PricingCodeID = 0 Then Exit Try

			cIntegrityCheck.PricingCodeID = PricingCodeID
			cIntegrityCheck.SilentMode = False
			cIntegrityCheck.SkipMessageIfNoErrorsFound = SkipMessageIfNoErrorsFound
			bReturn = cIntegrityCheck.CheckIntegrity

			' Asks the user only when the check failed without critical errors. Answering Yes
			' turns the result into True, so a caller cannot tell an accepted warning from a
			' clean pass.
			If Not cIntegrityCheck.CriticalErrorsFound And Not bReturn And PromptToContinueIfNoCriticalErrorFound Then
				If typConnection.chlHandler.MLMsg_Handler("clsCheckPricingCode_6", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo, {cIntegrityCheck.PricingCodeParam.Code}) = MsgBoxResult.Yes Then
					bReturn = True
				End If
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(msthis, ex, MsgBoxStyle.Critical)
		Finally
			' Runs on every path, including the early exit for ID 0 and after a handled
			' exception.
			cIntegrityCheck.Dispose()
		End Try
		Return bReturn
	End Function


	''' <summary>
	''' Returns a clsNewPricingCodeVariables object containing all pricing parameters
	''' </summary>
	''' <param name="lPricingCodeID"></param>
	''' <param name="chlHandler"></param>
	''' <param name="prmParameter"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetPricingCodeVars(ByVal lPricingCodeID As Long, ByVal chlHandler As CentralHandlerLibrary.IHandler, ByVal prmParameter As ManageParameters.IManageParameters, Optional ByVal bClearCacheFirst As Boolean = False) As clsNewPricingCodeVariables
		Dim msThis As String = MethodInfo.GetCurrentMethod.Name
		Dim PriCodeVars As clsNewPricingCodeVariables = Nothing

		Try
			PriCodeVars = New clsNewPricingCodeVariables(lPricingCodeID, chlHandler, prmParameter)
			PriCodeVars.SetPricingTableSearchSetting()
			PriCodeVars.InitAllPricingTables()
			' Cleared after the tables are loaded, so no earlier search result is carried into
			' the new object.
			PriCodeVars.LastPricingSearch = Nothing
			' Only this overload calls InitReciprocal. The overload taking an internal code
			' skips it.
			PriCodeVars.InitReciprocal()


		Catch ex As Exception
			chlHandler.Err_Handler(msThis, ex, MsgBoxStyle.Critical)
		End Try

		' Nothing if the constructor throws. If a later step throws, the object is returned
		' with its setup incomplete.
		Return PriCodeVars
	End Function


	''' <summary>
	''' Returns a clsNewPricingCodeVariables object containing all pricing parameters
	''' </summary>
	''' <param name="eInternalEnum"></param>
	''' <param name="chlHandler"></param>
	''' <param name="prmParameter"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetPricingCodeVars(ByVal eInternalEnum As enumInternalPricingCode, ByVal chlHandler As CentralHandlerLibrary.IHandler, ByVal prmParameter As ManageParameters.IManageParameters, Optional ByVal bClearCacheFirst As Boolean = False) As clsNewPricingCodeVariables
		Dim msThis As String = MethodInfo.GetCurrentMethod.Name
		Dim PriCodeVars As clsNewPricingCodeVariables = Nothing

		Try
			PriCodeVars = New clsNewPricingCodeVariables(eInternalEnum, chlHandler, prmParameter)
			PriCodeVars.SetPricingTableSearchSetting()
			PriCodeVars.InitAllPricingTables()
			PriCodeVars.LastPricingSearch = Nothing

		Catch ex As Exception
			chlHandler.Err_Handler(msThis, ex, MsgBoxStyle.Critical)
		End Try

		' Nothing if the constructor throws. If a later step throws, the object is returned
		' with its setup incomplete.
		Return PriCodeVars
	End Function

	Public Shared Sub ResetPricingCodeVarsCache(ByVal chlHandler As CentralHandlerLibrary.Handler)
	End Sub

	Public Enum enumPricingTableFeature
		Unknown
		AllowBlanks
		HideInactive
	End Enum

	Friend Shared Function GetPricingCodeTableFeatureFlag(ByVal typConnection As IConnectionVars, ByVal lPricingCodeID As Long, ByVal lPricingTableID As Long, ByVal eFeatureFlag As enumPricingTableFeature) As Boolean
		Dim bReturn As Boolean = False
		Try
			' Numfield1 holds the pricing code and Numfield2 the table. For code 12 and table
			' 3 the filter is " Numfield1 = 12 AND Numfield2 = 3".
			Dim strSearch As String = " Numfield1 = " & lPricingCodeID
			strSearch &= " AND Numfield2 = " & lPricingTableID
			Dim sValue As String = ""
			Select Case eFeatureFlag
				Case enumPricingTableFeature.AllowBlanks
					sValue = clsParamVar.GetValue(typConnection, "PRICING_CODE_TABLE_FEATURES", strSearch, ReturnTypes.Numfield3)
				Case enumPricingTableFeature.HideInactive
					sValue = clsParamVar.GetValue(typConnection, "PRICING_CODE_TABLE_FEATURES", strSearch, ReturnTypes.Numfield4)
			End Select
			' Val reads only a leading number, so an empty or non-numeric value gives 0 and
			' the flag is False. Unknown leaves sValue empty, so it is always False.
			bReturn = (Val(sValue.Trim) > 0)

		Catch ex As Exception
			' After the error is reported the flag is returned as False.
			typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bReturn
	End Function


	''' <summary>
	''' Return the ID of the internal pricing code of a given pricing code ID
	''' </summary>
	''' <param name="typConnection">Connection object</param>
	''' <param name="lPricingCodeID">Pricing code ID</param>
	''' <returns>Internal pricing code ID</returns>
	''' <remarks></remarks>
	Public Shared Function GetPricingCodeInternalEnum(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, lPricingCodeID As Long) As enumInternalPricingCode
		Dim eResult As enumInternalPricingCode = 0
		Try
			' IDs below 1 give 0 without any lookup.
			If lPricingCodeID < 1 Then Exit Try

			' Reverse of the lookup by internal code. NumField10 of the pricing code row is the
			' INTERNAL_PRICING_CODE ID.
			Dim lInternalCodeTypeID As Long = Val(clsParamVar.GetValue(typConnection, "PRICING_CODE", ReturnTypes.ID, lPricingCodeID, ReturnTypes.NumField10, False, False))
			' SpecialCode of that internal row holds the enum value.
			eResult = Val(clsParamVar.GetValue(typConnection, "INTERNAL_PRICING_CODE", ReturnTypes.ID, lInternalCodeTypeID, ReturnTypes.Code, False, False))
		Catch ex As Exception
			' After the error is reported the result is 0.
			typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return eResult

	End Function

	Public Enum EnumVolumePricingType
		Volume = 1
		AreaVolume = 2
	End Enum


End Class
