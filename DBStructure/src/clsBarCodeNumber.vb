' Issues barcode numbers and computes their check digits. GenerateBarcodeNumber reads a parameter
' flag and opens a transaction. It then selects the next value from an expression built by
' clsCommonFunctions.GenerateNumber, optionally appends the digit from GetSSCCCheckDigit, records
' the result in BarcodeNumber and commits. Every failure path rolls back and returns an empty
' string, so callers must treat "" as no number issued.
Imports ManageParameters.clsParam

Public Class clsBarCodeNumber

    ''' <summary>
    ''' generate a unique number to be added as a barcode number
    ''' </summary>
    Public Shared Function GenerateBarcodeNumber(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sbBarCodeNumber As String = ""
        Try
            Dim sbSQL As String = ""
            Dim ds As DataSet
            Dim Result As Boolean
            ' The check digit is appended only when the AUTO_NUMBER/BARCODE_NUMBER parameter row
            ' has FlagField1 equal to 1; the same flag is also passed to GenerateNumber.
            Dim bCheckSum As Boolean = GetParam(" WHERE Param = " & typConnection.dbcConnector.Str2SQL("AUTO_NUMBER") & " AND Code = " & typConnection.dbcConnector.Str2SQL("BARCODE_NUMBER"), typConnection.chlHandler).FlagField1 = 1

            ' If the transaction cannot be started nothing has been written, so the method gives
            ' up with an empty string.
            If Not typConnection.dbcConnector.BeginTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
                Return ""
            End If

            ' The generated expression is wrapped in a SELECT so the database evaluates it and
            ' returns a single column named AutoNum.
            sbSQL = "SELECT (" & clsCommonFunctions.GenerateNumber(typConnection, "BARCODE_NUMBER", "", "", True, "", 0, bCheckSum) & ") AS AutoNum "
            ds = typConnection.dbcConnector.GetDataSet(sbSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case LANTAVIA.Enums.TrueFalseErrorType.TRUE
                    'No data available 
                Case LANTAVIA.Enums.TrueFalseErrorType.FALSE
                    sbBarCodeNumber = ds.Tables(0).Rows(0).Item("AutoNum").ToString

                    If bCheckSum Then
                        sbBarCodeNumber = sbBarCodeNumber & GetSSCCCheckDigit(sbBarCodeNumber, typConnection)
                    End If

                    ' The insert runs inside the open transaction, so the number is kept only if
                    ' the commit below succeeds.
                    sbSQL = "INSERT INTO BarcodeNumber(Barcode, WhenGenerated) VALUES(" & typConnection.dbcConnector.Str2SQL(sbBarCodeNumber) & ", GetDate())"

                    Result = typConnection.dbcConnector.ExecTransaction(sbSQL)
                Case LANTAVIA.Enums.TrueFalseErrorType.ERROR_OCCURED
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select

            ' Result is still False when the dataset was empty or errored, so those cases skip the
            ' commit and fall into the rollback below.
            If Result Then
                Result = typConnection.dbcConnector.CommitTransaction()
            End If


            If Result = False Then
                typConnection.dbcConnector.RollbackTransaction()
                sbBarCodeNumber = ""
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                End If

            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            sbBarCodeNumber = ""
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sbBarCodeNumber
    End Function
    ''' <summary>
    ''' Find the check digit value of a BarCode Number
    ''' </summary>
    Public Shared Function GetSSCCCheckDigit(ByVal sBarCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Integer
        GetSSCCCheckDigit = 0
        Try
            Dim i As Integer
            ' Digits are weighted alternately 3 and 1 starting from the rightmost; j = 4 - j
            ' toggles between them, and characters Val cannot read as a number count as 0.
            Dim j As Integer = 3
            Dim lTotCode As Long = 0
            Dim sPrintChar As String = ""

            For i = Len(sBarCode) To 1 Step -1
                sPrintChar = Mid(sBarCode, i, 1)
                lTotCode = lTotCode + Val(sPrintChar) * j
                j = 4 - j
            Next i

            Dim uCheck As Integer
            uCheck = CInt(lTotCode Mod 10)

            ' Example: for "12", 2*3 + 1*1 = 7 and 7 Mod 10 = 7, so the check digit is 3; a total
            ' ending in 0, including an empty input, gives 0.
            If uCheck <> 0 Then
                GetSSCCCheckDigit = CInt(10 - uCheck)
            Else
                GetSSCCCheckDigit = 0
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function
End Class
