' Works out and checks the earliest date a manufacturing job may be released, and computes or
' refreshes job budget hours and amounts. GetMinReleasedStartDate reads a PARAM row that holds the
' date, the day bounds and the mail recipients. When the date breaks those bounds, it lists the
' affected jobs, logs them and can email them. CalculateBudgets builds a routing's budgets in
' memory, one operation at a time. UpdateBudgetAmountsForWorkCentre recomputes the same amounts in
' SQL for the open jobs that use one work centre.
Imports DBStructure.Mod_GlobalConst
Imports System.Text
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports DBConnector
Imports System.Net.Mail
Imports CommonLibrary
Imports DBStructure.LanguageFunctions
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports CentralHandlerLibrary
Imports DBStructure.Mod_Debtors


Partial Public Class clsMFGJob
   Implements AdvancedTextBox.iGetDetails

   ''' <summary>Function will return the first date on which a sales job can start considering the global setting and all the sales job on the system</summary>
   Public Function GetMinReleasedStartDate(ByVal bAndValidate As Boolean, Optional ByVal lWarehouseID As Long = 0) As Date
      ' Returns DateField1 of the FORECASTING_MFG / MIN_JOB_RELEASE_DATE row. With no such row it
      ' returns the default Date, and with both bounds at zero no check is done. With bAndValidate
      ' set, NumField1 and NumField2 are the least and most operating days allowed between today
      ' and that date, and a zero turns that bound off.
      Try
         Dim sSql As String = ""
         Dim dst As DataSet
         Dim iLow As Integer = 0
         Dim iUp As Integer = 0
         Dim iDays As Integer = 0
         Dim sMsg As String = ""
         Dim lEmailAdd As Long = 0
         Dim typParamDef As New cls_Param
         Dim sSubject As String = ""
         Dim sEmailAdd As String = ""
         Dim sContent As String = ""
         Dim sNBR As String = <![CDATA[<BR>]]>.Value
         Dim sEmailGroup As String = ""

         sSql = "SELECT * FROM PARAM "
         sSql &= " WHERE PARAM.PARAM = 'FORECASTING_MFG' AND PARAM.CODE = 'MIN_JOB_RELEASE_DATE' "
         dst = _dbcConnector.GetDataSet(sSql)

         If _dbcConnector.DatasetIsEmpty(dst) = TrueFalseErrorType.False Then
            lEmailAdd = dst.Tables(0).Rows(0).Item("ID")
            ' Assigning the function name sets the return value, so every Exit Function below
            ' still returns this date.
            GetMinReleasedStartDate = dst.Tables(0).Rows(0).Item("DateField1")
            iLow = dst.Tables(0).Rows(0).Item("NumField1")
            iUp = dst.Tables(0).Rows(0).Item("NumField2")
            sEmailGroup = dst.Tables(0).Rows(0).Item("TextField1").trim
         End If
         If Not bAndValidate Then
            'No need to check the data, just return the date
            Exit Function
         End If

         'Ignore everything if nothing is set up
         If iLow = 0 And iUp = 0 Then
            Exit Function
         End If
         ' Example: iLow 5, iUp 20. A count of 3 days builds message clsMFGJob_12, 25 days builds
         ' clsMFGJob_13, and 10 days builds no message.
         iDays = fncCountOperatingDays(lWarehouseID, 0, Date.Today, GetMinReleasedStartDate, 0)
         sMsg = ""
         If iLow > 0 And iDays < iLow Then
            sMsg = _chlHandler.GetMLMessage("clsMFGJob_12", Format(GetMinReleasedStartDate, "dd/MM/yyyy"), iLow.ToString)
         ElseIf iUp > 0 And iDays > iUp Then
            sMsg = _chlHandler.GetMLMessage("clsMFGJob_13", Format(GetMinReleasedStartDate, "dd/MM/yyyy"), iUp.ToString)
         End If
         If sMsg <> "" Then
            'OK first we will figure out which jobs are too close!
            sSql = CalcIsRunReleasedDateSQL(False, lWarehouseID)
            ' Lists the jobs whose scheduled finish falls on or before the minimum release date,
            ' so the message shows which jobs conflict with it.
            sSql &= " WHERE ScheduledFinishDate <= '" & Format(GetMinReleasedStartDate, "yyyy/MM/dd") & "'"
            dst = _dbcConnector.GetDataSet(sSql)
            sContent = sMsg
            If _dbcConnector.DatasetIsEmpty(dst) = TrueFalseErrorType.False AndAlso dst.Tables(0).Rows.Count > 0 Then
               ' The body is HTML-style: a header of column names and then one <BR>-separated line
               ' of comma-joined values per job.
               sContent &= sNBR
               For Each xclm As DataColumn In dst.Tables(0).Columns
                  sContent &= xclm.ColumnName & ", "
               Next

               For Each xrow As DataRow In dst.Tables(0).Rows
                  sContent &= sNBR
                  For icol = 0 To dst.Tables(0).Columns.Count - 1
                     sContent &= xrow(icol) & ","
                  Next
               Next
            End If

            'Line ending for storing in the log
            Dim sLogEnding As String = sContent.Replace(sNBR, vbNewLine)
            ' The same text goes to the error log with the <BR> breaks turned into newlines.
            _chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, sLogEnding, MsgBoxStyle.Critical)
         End If

         ' Mail goes out only when the date broke a bound and the PARAM row names a recipient
         ' group in TextField1.
         If sMsg <> "" And sEmailGroup <> "" Then
            ' Finds the EMAIL_SETUP entry through the ID of the Outsource emailing type. That
            ' entry gives the subject (Description) and the address passed to clsMail
            ' (TextField1). If either one is blank, no mail is sent.
            lEmailAdd = Val(_typConnection.prmParameters.GetParamID("EMAILING_TYPE", SearchParam_Types.Code_EqualTo, eEmailingType.Outsource, SearchParam_SortByTypes.Code))

            Dim typP As cls_Param = _typConnection.prmParameters.GetParamClass("EMAIL_SETUP", SearchParam_SortByTypes.ID, lEmailAdd)
            sSubject = typP.Description
            sEmailAdd = typP.TextField1
            If sEmailAdd <> "" And sSubject <> "" Then
               Dim typMail As New clsMail(sEmailAdd)
               Try
                  typMail.SendMail(sMsg, sContent, sSubject, sEmailGroup, "", "", True, Nothing)
               Finally
                  ' Disposes the mail object even when sending throws; the outer Catch then logs
                  ' the exception.
                  typMail.Dispose()
               End Try
            End If
         End If

      Catch ex As Exception
         _chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function

#Region "JOB COST"

   ''' <summary>
   ''' Sets typRouting.BudgetHours and BudgetAmount by summing every operation line and returns the
   ''' same object. With no operation lines, both are zero. If an exception occurs, the object is
   ''' returned with whatever was set before it.
   ''' </summary>
   Private Function CalculateBudgets(ByVal typRouting As cls_MFG_RoutingDetail, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_MFG_RoutingDetail
      Try
         Dim decBudgetHours As Decimal = 0
         Dim decBudgetAmount As Decimal
         Dim totalCalcHours As Decimal
         Dim bBatchMin As Boolean
         Dim decQty As Decimal
         Dim decSetupHours As Decimal
         Dim decFabHours As Decimal
         Dim decDirHour As Decimal
         Dim decOvhhd As Decimal

         decQty = typRouting.BatchSize
         For Each XR As cls_MFG_RoutingOperation In typRouting.OperationLines
            decSetupHours = XR.SetupHours
            decFabHours = XR.FabricationHours
            decDirHour = XR._WorkCentreDirectHour
            decOvhhd = XR._WorkCentreOverHead

            Dim typParamVar As New clsDefaultValueVar(typConnection, "ROUTING_DETAILS")
            ' True when the default ROUTING_TIME choice is the entry whose NumField1 is 1. In that
            ' case setup and fabrication times are used as they stand; otherwise they are divided
            ' by 60.
            bBatchMin = (Val(typParamVar.GetValue("ROUTING_TIME", EnumReturnValue.ID)) = clsParamVar.GetValue(typConnection, "ROUTING_TIME", "NumField1 = " & 1, ReturnTypes.ID))

            'If PARAM.Code is minute (BatchMinHoursOption=true) then do not devide by 60 (hours wanted) If PARAM.Code is hour (BatchMinHoursOption=false) then devide minutes by 60 and get hours wanted
            If Not bBatchMin Then
               decSetupHours /= 60
               decFabHours /= 60
            End If
            ' Setup is counted once per batch, and fabrication once per unit of BatchSize. Example
            ' with division by 60: setup 30, fabrication 6, batch 10 gives 0.5 + 0.1 × 10 = 1.5
            ' hours, rounded to 4 places.
            totalCalcHours = decSetupHours + (decFabHours * decQty)
            If bBatchMin Then totalCalcHours = gcmlFunction.RoundNumber(totalCalcHours, 2)
            If Not bBatchMin Then totalCalcHours = gcmlFunction.RoundNumber(totalCalcHours, 4)
            Dim OperationBudgetHour As Decimal
            Dim OperationBudgetAmount As Decimal
            ' Hours are costed at the work centre's direct hourly rate and then raised by its
            ' overhead percentage. Example: 1.5 h × 40 = 60, and with 25% overhead that becomes 75
            ' before rounding.
            OperationBudgetAmount = totalCalcHours * decDirHour
            OperationBudgetAmount += OperationBudgetAmount * (decOvhhd / 100)
            OperationBudgetAmount = gcmlFunction.RoundNumber(OperationBudgetAmount, -1)
            decBudgetAmount += OperationBudgetAmount
            OperationBudgetHour = totalCalcHours
            decBudgetHours += OperationBudgetHour
         Next
         typRouting.BudgetHours = decBudgetHours
         typRouting.BudgetAmount = decBudgetAmount
      Catch ex As Exception
         _chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
      Return typRouting
   End Function

   ''' <summary>
   ''' Returns True when at least one MFG_Job has a status whose NumField1 is 1 to 4: entered,
   ''' scheduled, in progress or on hold. An empty result or a query error returns False, and the
   ''' error is logged. After a caught exception the function also falls through to False.
   ''' </summary>
   Public Shared Function OutstandingJobsExist(ByVal typConnection As clsConnectionVars) As Boolean
      Try
         Dim sSql As String = ""
         sSql = "  Select Top 1 ID From MFG_Job Where MFG_Job.StatusID in (Select ID from Param where Param = 'MFG_JOB_STATUS' and NumField1 in (1, 2, 3, 4)) "
         Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSql)

         Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)

            Case TrueFalseErrorType.Error
               typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
               Return False
            Case TrueFalseErrorType.True
               Return False
            Case TrueFalseErrorType.False
               If dst.Tables(0).Rows.Count > 0 Then
                  Return True
               Else
                  Return False

               End If
         End Select
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function

#End Region 'JOB COST


   ''' <summary>
   ''' Rewrites MFG_Job.BudgetAmount in one UPDATE statement and returns the ExecSQL result, logging
   ''' the error when that result is False. The formula is the one in CalculateBudgets, with the job
   ''' Quantity as the multiplier and both times always divided by 60.
   ''' </summary>
   Public Shared Function UpdateBudgetAmountsForWorkCentre(ByVal _typMFG_WorkCentre As LANTAVIA.Entities.cls_MFG_WorkCentre, ByVal typConnection As clsConnectionVars) As Boolean
      Try
         Dim sSQLcommand As String = ""


         Dim typSB As New StringBuilder
         typSB.Append(" Declare @RoundingDigits as Integer ")
         typSB.Append(" Set @RoundingDigits = ") 'Calculate passing rest of the query
         ' The rounding precision for hours is 4 places when the ROUTING_TIME preference has
         ' NumField1 = 2, and 2 places otherwise.
         typSB.Append(" 	Case When (Select IsNull(NumField1, 1) as RoutingTime from ClientPreferences RT_Pref ")
         typSB.Append(" 				Inner Join Param RT_Param on RT_Param.ID = RT_Pref.DefaultID ")
         typSB.Append(" 				Where RT_Pref.FieldName = 'ROUTING_TIME') = 2 ")
         typSB.Append(" 	Then  4  Else  2  End ")
         typSB.Append("  ")
         typSB.Append("  Declare @Entered as BigInt = (Select ID from Param where Param = 'MFG_JOB_STATUS' and NumField1 = 1) ")
         typSB.Append("  Declare @Scheduled as BigInt = (Select ID from Param where Param = 'MFG_JOB_STATUS' and NumField1 = 2) ")
         typSB.Append("  Declare @InProgress as BigInt = (Select ID from Param where Param = 'MFG_JOB_STATUS' and NumField1 = 3) ")
         typSB.Append("  Declare @OnHold as BigInt = (Select ID from Param where Param = 'MFG_JOB_STATUS' and NumField1 = 4) ")
         typSB.Append(" Update MFG_Job ")
         typSB.Append(" Set BudgetAmount = RecalcBudgets.ReCalcBudgetAmount ")
         typSB.Append(" From MFG_Job ")
         typSB.Append(" Inner Join ( Select ")
         typSB.Append(" 				JO.JobID, ")
         typSB.Append(" 				Sum( ")
         ' Each operation's amount is rounded to 2 places and then summed per job. A work centre
         ' with no DirectHour adds nothing.
         typSB.Append(" 					Round(Round(Round(JO.SetupHours, 2) / 60 + (Round(JO.FabricationHours, 6) / 60 * RB_Job.Quantity), @RoundingDigits) ")
         typSB.Append(" 					* IsNull(WC.DirectHour, 0) * (1 + WC.OverheadPerc / 100), 2) ")
         typSB.Append(" 					) as ReCalcBudgetAmount ")
         typSB.Append(" 			From MFG_Job as RB_Job ")
         typSB.Append(" 			Inner Join MFG_JobOperation JO on JO.JobID = RB_Job.ID ")
         typSB.Append(" 			Inner Join MFG_WorkCentre WC on WC.ID = JO.WorkCentreID ")
         ' The Cross Apply keeps only the jobs that are still open and have at least one operation
         ' at the given work centre. Every operation of such a job is recosted, including those at
         ' other work centres, so the job total stays complete.
         typSB.Append(" 			Cross Apply (Select Distinct XJO.JobID, XJob.Quantity from MFG_JobOperation XJO ")
         typSB.Append(" 						Inner Join MFG_Job XJob on XJob.ID = XJO.JobID ")
         typSB.Append(String.Format(" 					where XJob.StatusID in (@Entered, @Scheduled, @InProgress, @OnHold) and XJO.WorkCentreID = {0}) as AffectedJobs ", _typMFG_WorkCentre.ID))
         typSB.Append(" 			Where AffectedJobs.JobID = RB_Job.ID ")
         typSB.Append(" 			Group By JO.JobID ")
         typSB.Append(" 			) as RecalcBudgets on RecalcBudgets.JobID = MFG_Job.ID ")

         sSQLcommand = typSB.ToString

         ' Jobs that are outside the affected set, or that have no operations, are not matched by
         ' the inner join, so their BudgetAmount stays unchanged.
         UpdateBudgetAmountsForWorkCentre = typConnection.dbcConnector.ExecSQL(sSQLcommand)

         If Not UpdateBudgetAmountsForWorkCentre Then
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Exit Function
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function
End Class
