' Maps rows of the FMS_InvoiceDistribution table to cls_FMS_InvoiceDistribution objects and builds
' the SQL text to read, insert, update and delete them. All reads go through
' GetSQL_FMS_InvoiceDistribution, whose result is loaded with Populate_FMS_InvoiceDistribution,
' either for one row or for every row of an invoice header. Writes build a statement with a
' GetSQL_ function and run it through typConnection.dbcConnector.ExecSQL. The GetSQL_ functions
' only return text, so callers can run it themselves or join it with other statements. When
' building fails, they return an EXEC LogCriticalError call naming the method instead of the
' statement.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsInvoiceDistribution

#Region "GENERAL RECORD FUNCTIONS"

    ''' <summary>
    ''' Copies row lRow (the first row by default) of the first table into a new object. On an empty
    ''' or failed dataset, the fresh object is returned with default values rather than Nothing, so
    ''' callers cannot detect a missing row by a null check.
    ''' </summary>
    Public Shared Function Populate_FMS_InvoiceDistribution(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_InvoiceDistribution
        Populate_FMS_InvoiceDistribution = New cls_FMS_InvoiceDistribution
        Try

            ' Cancel means the query itself failed, so the connector's stored exception is
            ' reported.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)

                        ' ID through ForeignAmount must exist as columns. Description uses
                        ' ToString, so a DBNull description loads as "".
                        Populate_FMS_InvoiceDistribution.ID = .Item("ID")
                        Populate_FMS_InvoiceDistribution.InvoiceHeaderID = .Item("InvoiceHeaderID")
                        Populate_FMS_InvoiceDistribution.GL_LocationID = .Item("GL_LocationID")
                        Populate_FMS_InvoiceDistribution.GL_AccountID = .Item("GL_AccountID")
                        Populate_FMS_InvoiceDistribution.Description = .Item("Description").ToString
                        Populate_FMS_InvoiceDistribution.Amount = .Item("Amount")
                        Populate_FMS_InvoiceDistribution.ForeignAmount = .Item("ForeignAmount")
                        ' CurrencyID is optional: it is copied only when the column exists and is
                        ' not null, and is otherwise left at its default.
                        If dtsDataset.Tables(0).Columns.Contains("CurrencyID") AndAlso Not IsDBNull(.Item("CurrencyID")) Then Populate_FMS_InvoiceDistribution.CurrencyID = .Item("CurrencyID")
                        ' _CurrencyID receives the same value under the same condition, so right
                        ' after loading it equals CurrencyID.
                        If dtsDataset.Tables(0).Columns.Contains("CurrencyID") AndAlso Not IsDBNull(.Item("CurrencyID")) Then Populate_FMS_InvoiceDistribution._CurrencyID = .Item("CurrencyID")
                    End With
                Case TrueFalseErrorType.Cancel
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the statement from GetSQL_Update_FMS_InvoiceDistribution and returns True when ExecSQL
    ''' succeeds. A False result from ExecSQL is reported with the connector's exception. If
    ''' building failed, the LogCriticalError call is what gets executed, and its result decides the
    ''' return value.
    ''' </summary>
    Public Shared Function UpdateFMS_InvoiceDistribution(ByVal typFMS_InvoiceDistribution As cls_FMS_InvoiceDistribution, ByVal typConnection As IConnectionVars) As Boolean
        UpdateFMS_InvoiceDistribution = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_FMS_InvoiceDistribution(typFMS_InvoiceDistribution, typConnection)
            If typConnection.dbcConnector.ExecSQL(strSQL) Then
                UpdateFMS_InvoiceDistribution = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Inserts through GetSQL_Insert_FMS_InvoiceDistribution without a header override, so the
    ''' object's own InvoiceHeaderID is used. The new row's ID is not read back into the object.
    ''' </summary>
    Public Shared Function InsertFMS_InvoiceDistribution(ByVal typFMS_InvoiceDistribution As cls_FMS_InvoiceDistribution, ByVal typConnection As IConnectionVars) As Boolean
        InsertFMS_InvoiceDistribution = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Insert_FMS_InvoiceDistribution(typFMS_InvoiceDistribution, typConnection)
            If typConnection.dbcConnector.ExecSQL(strSQL) Then
                InsertFMS_InvoiceDistribution = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "SPECIFIC RECORD FUNCTIONS"

    ''' <summary>
    ''' The ID column is left out of the insert, so its value comes from the database. A non-empty
    ''' sInvHeaderAutoID is written verbatim in place of InvoiceHeaderID. This lets the value be any
    ''' SQL expression, such as a variable set earlier in the same batch, when the header row is
    ''' inserted in that batch.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_InvoiceDistribution(ByVal typFMS_InvoiceDistribution As cls_FMS_InvoiceDistribution, ByVal typConnection As IConnectionVars, Optional ByVal sInvHeaderAutoID As String = "") As String
        GetSQL_Insert_FMS_InvoiceDistribution = ""
        Try
            With typFMS_InvoiceDistribution
                GetSQL_Insert_FMS_InvoiceDistribution = " INSERT INTO [FMS_InvoiceDistribution] "
                GetSQL_Insert_FMS_InvoiceDistribution &= " ( "
                GetSQL_Insert_FMS_InvoiceDistribution &= "  [InvoiceHeaderID] "
                GetSQL_Insert_FMS_InvoiceDistribution &= ", [GL_LocationID] "
                GetSQL_Insert_FMS_InvoiceDistribution &= ", [GL_AccountID] "
                GetSQL_Insert_FMS_InvoiceDistribution &= ", [Description] "
                GetSQL_Insert_FMS_InvoiceDistribution &= ", [Amount] "
                GetSQL_Insert_FMS_InvoiceDistribution &= ", [ForeignAmount] "
                GetSQL_Insert_FMS_InvoiceDistribution &= ", [CurrencyID] "
                GetSQL_Insert_FMS_InvoiceDistribution &= " ) "
                GetSQL_Insert_FMS_InvoiceDistribution &= " VALUES "
                GetSQL_Insert_FMS_InvoiceDistribution &= " ( "
                If sInvHeaderAutoID <> "" Then
                    GetSQL_Insert_FMS_InvoiceDistribution &= "  " & sInvHeaderAutoID
                Else
                    GetSQL_Insert_FMS_InvoiceDistribution &= "  " & .InvoiceHeaderID
                End If
                GetSQL_Insert_FMS_InvoiceDistribution &= ", " & .GL_LocationID
                GetSQL_Insert_FMS_InvoiceDistribution &= ", " & .GL_AccountID
                ' Description is the only value passed through Str2SQL. The numeric IDs are
                ' concatenated as they are.
                GetSQL_Insert_FMS_InvoiceDistribution &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' InvariantCulture keeps the decimal separator a period on every machine. For
                ' example, 12.5 is written as 12.5 and not as 12,5.
                GetSQL_Insert_FMS_InvoiceDistribution &= ", " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_FMS_InvoiceDistribution &= ", " & .ForeignAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_FMS_InvoiceDistribution &= ", " & .CurrencyID
                GetSQL_Insert_FMS_InvoiceDistribution &= " ) "
            End With
        Catch ex As Exception
            ' A failure returns an executable logging call instead of an empty string, so a caller
            ' that runs the text still sends a valid statement.
            GetSQL_Insert_FMS_InvoiceDistribution = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every column except ID with the object's values, for the single row whose ID
    ''' matches the object.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_InvoiceDistribution(ByVal typFMS_InvoiceDistribution As cls_FMS_InvoiceDistribution, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_FMS_InvoiceDistribution = ""
        Try
            With typFMS_InvoiceDistribution
                GetSQL_Update_FMS_InvoiceDistribution = " UPDATE [FMS_InvoiceDistribution] "
                GetSQL_Update_FMS_InvoiceDistribution &= " SET "
                GetSQL_Update_FMS_InvoiceDistribution &= "  [InvoiceHeaderID] = " & .InvoiceHeaderID
                GetSQL_Update_FMS_InvoiceDistribution &= ", [GL_LocationID] = " & .GL_LocationID
                GetSQL_Update_FMS_InvoiceDistribution &= ", [GL_AccountID] = " & .GL_AccountID
                GetSQL_Update_FMS_InvoiceDistribution &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_FMS_InvoiceDistribution &= ", [Amount] = " & .Amount
                GetSQL_Update_FMS_InvoiceDistribution &= ", [ForeignAmount] = " & .ForeignAmount
                GetSQL_Update_FMS_InvoiceDistribution &= ", [CurrencyID] = " & .CurrencyID
                GetSQL_Update_FMS_InvoiceDistribution &= " WHERE "
                GetSQL_Update_FMS_InvoiceDistribution &= " [ID] "
                GetSQL_Update_FMS_InvoiceDistribution &= " = "
                GetSQL_Update_FMS_InvoiceDistribution &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_FMS_InvoiceDistribution = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the same update as GetSQL_Update_FMS_InvoiceDistribution but leaves the Description
    ''' column untouched.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_InvoiceDistribution_NonML(ByVal typFMS_InvoiceDistribution As cls_FMS_InvoiceDistribution, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_FMS_InvoiceDistribution_NonML = ""
        Try
            With typFMS_InvoiceDistribution
                GetSQL_Update_FMS_InvoiceDistribution_NonML = " UPDATE [FMS_InvoiceDistribution] "
                GetSQL_Update_FMS_InvoiceDistribution_NonML &= " SET "
                GetSQL_Update_FMS_InvoiceDistribution_NonML &= " [InvoiceHeaderID] = " & .InvoiceHeaderID
                GetSQL_Update_FMS_InvoiceDistribution_NonML &= ", [GL_LocationID] = " & .GL_LocationID
                GetSQL_Update_FMS_InvoiceDistribution_NonML &= ", [GL_AccountID] = " & .GL_AccountID
                GetSQL_Update_FMS_InvoiceDistribution_NonML &= ", [Amount] = " & .Amount
                GetSQL_Update_FMS_InvoiceDistribution_NonML &= ", [ForeignAmount] = " & .ForeignAmount
                GetSQL_Update_FMS_InvoiceDistribution_NonML &= ", [CurrencyID] = " & .CurrencyID
                GetSQL_Update_FMS_InvoiceDistribution_NonML &= " WHERE "
                GetSQL_Update_FMS_InvoiceDistribution_NonML &= " [ID] "
                GetSQL_Update_FMS_InvoiceDistribution_NonML &= " = "
                GetSQL_Update_FMS_InvoiceDistribution_NonML &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_FMS_InvoiceDistribution_NonML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes only the one row whose ID matches the object.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_InvoiceDistribution(ByVal typFMS_InvoiceDistribution As cls_FMS_InvoiceDistribution, ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_FMS_InvoiceDistribution = ""
        Try
            GetSQL_Delete_FMS_InvoiceDistribution = " DELETE [FMS_InvoiceDistribution] "
            GetSQL_Delete_FMS_InvoiceDistribution &= " WHERE "
            GetSQL_Delete_FMS_InvoiceDistribution &= " [ID] = " & typFMS_InvoiceDistribution.ID
        Catch ex As Exception
            GetSQL_Delete_FMS_InvoiceDistribution = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every distribution of one invoice header. The statement ends with a line break,
    ''' which separates it from any statement appended after it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_InvoiceDistribution(lInvoiceHeaderID As Long, ByVal typConnection As IConnectionVars) As String
        GetSQL_Delete_FMS_InvoiceDistribution = ""
        Try
            GetSQL_Delete_FMS_InvoiceDistribution = " DELETE [FMS_InvoiceDistribution] "
            GetSQL_Delete_FMS_InvoiceDistribution &= " WHERE "
            GetSQL_Delete_FMS_InvoiceDistribution &= " [InvoiceHeaderID] = " & lInvoiceHeaderID & vbNewLine
        Catch ex As Exception
            GetSQL_Delete_FMS_InvoiceDistribution = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The column list is wrapped in a derived table named FMS_InvoiceDistribution. This lets
    ''' sCondition use plain names such as [ID] or [InvoiceHeaderID] without clashing with the
    ''' joined account tables, whose columns are not selected. The LEFT JOINs keep distribution rows
    ''' that have no matching GL account. sCondition is appended verbatim, so it must supply its own
    ''' WHERE or ORDER BY keyword, as the callers here do.
    ''' </summary>
    Public Shared Function GetSQL_FMS_InvoiceDistribution(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_FMS_InvoiceDistribution = ""
        Try
            GetSQL_FMS_InvoiceDistribution = " SELECT * FROM ("
            GetSQL_FMS_InvoiceDistribution &= " SELECT "
            GetSQL_FMS_InvoiceDistribution &= "  [FMS_InvoiceDistribution].[ID] "
            GetSQL_FMS_InvoiceDistribution &= ", [FMS_InvoiceDistribution].[InvoiceHeaderID] "
            GetSQL_FMS_InvoiceDistribution &= ", [FMS_InvoiceDistribution].[GL_LocationID] "
            GetSQL_FMS_InvoiceDistribution &= ", [FMS_InvoiceDistribution].[GL_AccountID] "
            GetSQL_FMS_InvoiceDistribution &= ", [FMS_InvoiceDistribution].[Description] "
            GetSQL_FMS_InvoiceDistribution &= ", [FMS_InvoiceDistribution].[Amount] "
            GetSQL_FMS_InvoiceDistribution &= ", [FMS_InvoiceDistribution].[ForeignAmount] "
            GetSQL_FMS_InvoiceDistribution &= ", [FMS_InvoiceDistribution].[CurrencyID] "
            GetSQL_FMS_InvoiceDistribution &= " FROM [FMS_InvoiceDistribution] "
            GetSQL_FMS_InvoiceDistribution &= " LEFT JOIN FMS_GL_Account ON FMS_GL_Account.ID = [FMS_InvoiceDistribution].GL_AccountID "
            GetSQL_FMS_InvoiceDistribution &= " LEFT JOIN FMS_Account ON FMS_Account.ID = FMS_GL_Account.AccountID "
            GetSQL_FMS_InvoiceDistribution &= ") AS FMS_InvoiceDistribution "
            GetSQL_FMS_InvoiceDistribution &= sCondition
        Catch ex As Exception
            GetSQL_FMS_InvoiceDistribution = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Loads one distribution by ID through the string overload. When no row matches, it returns a
    ''' default object.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceDistribution(ByVal lFMS_InvoiceDistributionID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceDistribution
        GetFMS_InvoiceDistribution = New cls_FMS_InvoiceDistribution
        Try
            GetFMS_InvoiceDistribution = GetFMS_InvoiceDistribution(" WHERE [ID] = " & lFMS_InvoiceDistributionID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns one object per distribution of the header, in the order the rows come back. When
    ''' there are no rows or an error occurs, it returns an empty array, never Nothing.
    ''' </summary>
    Public Shared Function GetInvoiceDistributions(ByVal lInvoiceHeaderID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceDistribution()
        Dim arrDistributions As cls_FMS_InvoiceDistribution() = {}
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_InvoiceDistribution(typConnection, " WHERE [InvoiceHeaderID] = " & lInvoiceHeaderID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    For iIndex As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        ' Passing the current Length as the new upper bound grows the array by
                        ' one. An empty array (Length 0) becomes length 1, so three rows give
                        ' lengths 1, 2 and 3, and each new last slot gets row iIndex.
                        ReDim Preserve arrDistributions(arrDistributions.Length)
                        arrDistributions(arrDistributions.Length - 1) = Populate_FMS_InvoiceDistribution(dtsDataset, typConnection, iIndex)
                    Next
                Case TrueFalseErrorType.Cancel
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return arrDistributions
    End Function

    ''' <summary>
    ''' sSearchClause is passed straight to GetSQL_FMS_InvoiceDistribution. Only the first returned
    ''' row is loaded, so any other matching rows are ignored.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceDistribution(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceDistribution
        GetFMS_InvoiceDistribution = New cls_FMS_InvoiceDistribution
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_InvoiceDistribution(typConnection, sSearchClause)
            GetFMS_InvoiceDistribution = Populate_FMS_InvoiceDistribution(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

End Class
