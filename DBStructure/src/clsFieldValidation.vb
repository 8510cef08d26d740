Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports System.Text

''' <summary>
''' Rules come from FIELD_VALIDATION params keyed by form name (Description) and control name
''' (TextField1). NumField2 is the rule type, NumField3 the limit and TextField2 the message.
''' </summary>
Public Class clsFieldValidation

	''' <summary>
	''' Sets all the form controls
	''' </summary>
	''' <param name="frm">Input: Form </param>
	''' <param name="typConnection">Input: Connection variables</param>
	''' <returns>True: if function is successfull False: there was an error</returns>
	''' <remarks></remarks>
	Public Shared Function SetFormControls(ByVal frm As Form, ByVal typConnection As IConnectionVars, Optional ByVal bIsSave As Boolean = False) As Boolean
		Dim bReturn As Boolean = True
		Try
			For Each ctlControl In frm.Controls
				' Only the direct base type is checked. A control built on Form is walked as its
				' own form, so its rules are looked up under its own name.
				If ctlControl.GetType.BaseType.Name.ToUpper = "FORM" Then
					bReturn = SetFormControls(ctlControl, typConnection, bIsSave)
				Else
					bReturn = SetFormControlObject(frm.Name, ctlControl, typConnection, bIsSave)
				End If
				' Stops at the first failure. In save mode that failure has already shown its
				' message, so one save shows at most one message.
				If bReturn = 0 Then Exit For
			Next

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			bReturn = False

		End Try
		Return bReturn
	End Function
	''' <summary>
	''' Set a form control object
	''' </summary>
	''' <param name="sFrmName">Input: Name of the Form </param>
	''' <param name="ctlControl">Input: Control to be set </param>
	''' <param name="typConnection">Input: Connection variables</param>
	''' <returns>True: if function is successfull False: there was an error</returns>
	''' <remarks></remarks>
	Public Shared Function SetFormControlObject(ByVal sFrmName As String, ByVal ctlControl As Control, ByVal typConnection As IConnectionVars, Optional ByVal bIsSave As Boolean = False) As Boolean
		Dim bReturn As Boolean = True
		Try
			Dim sControlType As String = ""

			sControlType = ctlControl.GetType.Name.ToUpper
			Select Case sControlType
				' Matches exact type names only. Other text box types get no rules, but their
				' children are still walked below.
				Case "STDTEXTBOX", "ADVANCEDTEXTBOX"
					Dim txtTextBox As BaseTextBox = ctlControl
					If bIsSave Then
						bReturn = ValidateTextBox(typConnection, ctlControl, sFrmName)
					Else
						SetTextBoxProperties(typConnection, ctlControl, sFrmName)
					End If
			End Select
			If bReturn = 0 Then Return False
			' Children such as panels keep the outer form's name for the rule lookup.
			For Each ctlProposedControl In ctlControl.Controls
				If bReturn Then
					If ctlProposedControl.GetType.BaseType.Name.ToUpper = "FORM" Then
						bReturn = SetFormControls(ctlProposedControl, typConnection, bIsSave)
					Else
						bReturn = SetFormControlObject(sFrmName, ctlProposedControl, typConnection, bIsSave)
					End If
				End If
				If bReturn = 0 Then Return False
			Next
		Catch ex As Exception
			'Log Critical Error
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			bReturn = False
		End Try
		Return bReturn
	End Function

	''' <summary>
	''' Sets the textbox properties
	''' </summary>
	''' <param name="typConnection">Input: Connection Variables</param>
	''' <param name="txtTextbox">Input: textbox</param>
	''' <param name="sFrmName">Input: Forname</param>
	''' <remarks></remarks>
	Public Shared Sub SetTextBoxProperties(ByVal typConnection As IConnectionVars, ByVal txtTextbox As TextBox, ByVal sFrmName As String)
		Try
			'While Generating Controls from DB we can't add ist 2 parameters to description
			'This is a limitation of the project(SO THIS CODE IS INVOKED)
			Dim sbCondition As New System.Text.StringBuilder
			' Quotes are doubled so names stay inside the literal, e.g. Cust'Form becomes
			' Cust''Form.
			sbCondition.Append(String.Format(" Description = '{0}' ", Replace(sFrmName, "'", "''")))
			sbCondition.Append(String.Format(" AND TextField1 = '{0}' ", Replace(txtTextbox.Name, "'", "''")))
			Dim lstParamValue As New List(Of LANTAVIA.Entities.cls_Param)
			lstParamValue = clsParamVar.GetParamList_Condition(typConnection, "FIELD_VALIDATION", sbCondition.ToString)
			' With no rules, the control keeps its designer settings.
			If lstParamValue.Count < 1 Then Exit Sub
			For Each typParam As LANTAVIA.Entities.cls_Param In lstParamValue
				Dim iVal As Integer = typParam.NumField3
				Select Case txtTextbox.GetType.Name.ToUpper
					Case "STDTEXTBOX", "ADVANCEDTEXTBOX"
						Dim txtBaseTextBox As BaseTextBox = txtTextbox
						' NumField2 is mapped through FIELD_VALIDATION_TYPE. NON_EMPTY sets
						' nothing here and is checked only on save.
						Dim enumReturn = clsParamVar.GetEnum(typConnection, "FIELD_VALIDATION_TYPE", typParam.NumField2, ReturnTypes.NumField1, False)
						Select Case enumReturn
							Case eFieldValidationType.MaxLength
								' If several rows of one type exist, the last one read wins.
								txtBaseTextBox.MaxLength = iVal
							Case eFieldValidationType.MinLength
								txtBaseTextBox.MinLength = iVal
							Case eFieldValidationType.Required
						End Select
				End Select
			Next

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Validates the  save of the form
	''' </summary>
	''' <param name="frm">Input: frm</param>
	''' <param name="typConnection">Input: Connection Variables</param>
	''' <returns>True: everything ok</returns>
	''' <remarks></remarks>
	Public Shared Function ValidateSave(ByVal frm As Form, ByVal typConnection As IConnectionVars) As Boolean
		Dim bReturn As Boolean = False
		Try
			bReturn = SetFormControls(frm, typConnection, True)
			If bReturn = 0 Then Return False
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			bReturn = False
		End Try
		Return bReturn
	End Function

	''' <summary>
	''' Validate the Text box
	''' </summary>
	''' <param name="typConnection">Input: Connection Variables</param>
	''' <param name="txtTextbox">Input: textbox</param>
	''' <param name="sFrmName">Input: Forname</param>
	''' <returns>True: everything ok</returns>
	''' <remarks></remarks>
	Public Shared Function ValidateTextBox(ByVal typConnection As IConnectionVars, ByVal txtTextbox As TextBox, ByVal sFrmName As String) As Boolean
		Dim bReturn As Boolean = False
		Try
			'While Generating Controls from DB we can't add ist 2 parameters to description
			'This is a limitation of the project(SO THIS CODE IS INVOKED)

			Dim sbCondition As New System.Text.StringBuilder
			sbCondition.Append(String.Format(" Description = '{0}' ", Replace(sFrmName, "'", "''")))
			sbCondition.Append(String.Format(" AND TextField1 = '{0}' ", Replace(txtTextbox.Name, "'", "''")))
			Dim lstParamValue As New List(Of LANTAVIA.Entities.cls_Param)
			lstParamValue = clsParamVar.GetParamList_Condition(typConnection, "FIELD_VALIDATION", sbCondition.ToString)
			' A text box with no rules always passes.
			If lstParamValue.Count < 1 Then Return True
			For Each typParam As LANTAVIA.Entities.cls_Param In lstParamValue
				Dim iVal As Integer = typParam.NumField3
				Dim sErrorMessage As String = typParam.TextField2
				Select Case txtTextbox.GetType.Name.ToUpper
					Case "STDTEXTBOX", "ADVANCEDTEXTBOX"
						Dim txtBaseTextBox As BaseTextBox = txtTextbox
						Dim enumReturn = clsParamVar.GetEnum(typConnection, "FIELD_VALIDATION_TYPE", typParam.NumField2, ReturnTypes.NumField1, False)
						Select Case enumReturn
							Case eFieldValidationType.MaxLength
								' With a limit of 10, a 10-character text passes and 11 characters
								' fail.
								bReturn = txtTextbox.TextLength <= iVal
							Case eFieldValidationType.MinLength
								bReturn = txtTextbox.TextLength >= iVal
							Case eFieldValidationType.Required
								' Whitespace-only text fails here, although MINLENGTH counts it,
								' e.g. "   " has length 3.
								bReturn = Not String.IsNullOrWhiteSpace(txtTextbox.Text)
						End Select
				End Select
				' The first failed rule shows its own message and ends the checks for this box.
				If bReturn = 0 Then
					MsgBox(sErrorMessage, MsgBoxStyle.Exclamation, "Error")
					Exit For
				End If
			Next
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			bReturn = False
		End Try
		Return bReturn
	End Function

End Class
