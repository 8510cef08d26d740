' Builds the SQL text that inserts one scrap record for a manufacturing job, and reads all of a
' job's scrap records back into the job's ScrapLines array. The insert method only returns the
' statement; the caller runs it. The loader queries the scrap table with a left join on Product,
' so each line also carries its product's stock UOM and non-inventory flag, both 0 when the
' product has no row. Both methods use the connection given to the constructor: its connector
' formats values and runs the query, and its handler reports failures.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The material a manufacturing job scrapped ([MFG_JobScrap]).
''' </summary>
Public Class clsMFGJobScrap

    Private ReadOnly _typConnection As IConnectionVars

    Public Sub New(ByVal typConnection As IConnectionVars)
        _typConnection = typConnection
    End Sub

    ''' <summary>
    ''' The statement is returned as text, not executed. Values are written into it directly rather
    ''' than as parameters: the dates go through Date2SQL and the reason text through Str2SQL.
    ''' Quantity uses the invariant culture so the decimal separator is always a point, e.g. 2.5 is
    ''' written as 2.5 and never as 2,5.
    ''' </summary>
    Public Function GetSQL_Insert_MFG_JobScrap(ByVal typScrap As cls_MFG_JobScrap) As String
        With typScrap
            ' A DateEntered still at Date.MinValue counts as unset, so the server's GETDATE()
            ' stamps the row instead.
            Return " INSERT INTO [MFG_JobScrap] ([JobID], [ScrapDate], [ProductID], [Quantity], [ReasonID], [ReasonDesc], [UserID], [EmployeeID], [DateEntered]) VALUES (" &
                   .JobID & ", " & _typConnection.dbcConnector.Date2SQL(.ScrapDate) & ", " & .ProductID & ", " & .Quantity.ToString(Globalization.CultureInfo.InvariantCulture) &
                   ", " & .ReasonID & ", " & _typConnection.dbcConnector.Str2SQL(.ReasonDesc) & ", " & .UserID & ", " & .EmployeeID &
                   ", " & If(.DateEntered = Date.MinValue, "GETDATE()", _typConnection.dbcConnector.Date2SQL(.DateEntered)) & ") "
        End With
    End Function

    ''' <summary>
    ''' Fills the job's ScrapLines (empty when it has none), with each product's UOM and
    ''' non-inventory flag.
    ''' </summary>
    Public Sub PopulateJobScrapLines(ByVal typMFGJob As cls_MFG_Job)
        ' The list starts empty and is assigned at the end even after an error, so after this call
        ' ScrapLines is an array rather than Nothing, and it is empty when the query fails.
        Dim lstLines As New List(Of cls_MFG_JobScrap)
        Try
            Dim dtsDataset As DataSet = _typConnection.dbcConnector.GetDataSet(" SELECT [MFG_JobScrap].*, ISNULL([Product].[SOH_UOMID],0) AS [_UOMID], ISNULL([Product].[NonInventoryItem],0) AS [_NonInventoryItem] " &
                                                                               " FROM [MFG_JobScrap] LEFT JOIN [Product] ON [Product].[ID] = [MFG_JobScrap].[ProductID] WHERE [MFG_JobScrap].[JobID] = @JobID ORDER BY [MFG_JobScrap].[ID] ", "Table", New Hashtable From {{"@JobID", typMFGJob.ID}})
            ' DatasetIsEmpty answers Error, True or False; True (no rows) matches neither case and
            ' leaves the list empty.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typScrap As New cls_MFG_JobScrap
                        typScrap.ID = CLng(dtrRow("ID"))
                        ' Val of the text form turns a DBNull (empty text) into 0, so null IDs and
                        ' quantities read as 0 instead of throwing.
                        typScrap.JobID = CLng(Val(dtrRow("JobID").ToString))
                        ' A null date leaves the property at its default.
                        If Not IsDBNull(dtrRow("ScrapDate")) Then typScrap.ScrapDate = CDate(dtrRow("ScrapDate"))
                        typScrap.ProductID = CLng(Val(dtrRow("ProductID").ToString))
                        typScrap.Quantity = Val(dtrRow("Quantity").ToString)
                        typScrap.ReasonID = CLng(Val(dtrRow("ReasonID").ToString))
                        typScrap.ReasonDesc = dtrRow("ReasonDesc").ToString
                        typScrap.UserID = CLng(Val(dtrRow("UserID").ToString))
                        typScrap.EmployeeID = CLng(Val(dtrRow("EmployeeID").ToString))
                        If Not IsDBNull(dtrRow("DateEntered")) Then typScrap.DateEntered = CDate(dtrRow("DateEntered"))
                        ' No null check is needed here because ISNULL in the query already
                        ' supplies 0.
                        typScrap._UOMID = CLng(dtrRow("_UOMID"))
                        typScrap._NonInventoryItem = CInt(dtrRow("_NonInventoryItem"))
                        lstLines.Add(typScrap)
                    Next
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        typMFGJob.ScrapLines = lstLines.ToArray
    End Sub

End Class
