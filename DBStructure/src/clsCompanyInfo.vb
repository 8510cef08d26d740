' Reads the company's details from [CompanyInfo] into a cls_CompanyInfo. GetCompanyInfo builds the
' query with GetSQL_CompanyInfo, takes the first row by ID and passes it to Populate_CompanyInfo.
' Populate_CompanyInfo copies each column through NzLong and NzString, so a missing column or a
' null gives 0 or an empty string, and then loads the postal and operation addresses by their IDs.
' Errors go to the connection's handler instead of being thrown, and the caller still gets an
' object back.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The company's own details ([CompanyInfo], one row) printed on every document, with its postal
''' and operation addresses.
''' </summary>
Public Class clsCompanyInfo

    ''' <summary>
    ''' sCondition is inserted as given, between the FROM and the ORDER BY, so it must be a complete
    ''' clause that is valid there. Ordering by [ID] makes the first row the one with the lowest ID.
    ''' </summary>
    Public Shared Function GetSQL_CompanyInfo(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = " SELECT * FROM [CompanyInfo] "
        If sCondition <> "" Then sSQL &= " " & sCondition
        Return sSQL & " ORDER BY [ID] "
    End Function

    Private Shared Function NzLong(ByVal drwRow As DataRow, ByVal sColumn As String) As Long
        If Not drwRow.Table.Columns.Contains(sColumn) OrElse IsDBNull(drwRow(sColumn)) Then Return 0
        ' Val reads only the leading number of the text. For example, "12abc" gives 12, and text
        ' with no leading number gives 0.
        Return CLng(Val(drwRow(sColumn).ToString))
    End Function

    Private Shared Function NzString(ByVal drwRow As DataRow, ByVal sColumn As String) As String
        ' There is no DBNull check here, but DBNull.ToString returns an empty string, so a null
        ' also gives "".
        If Not drwRow.Table.Columns.Contains(sColumn) Then Return ""
        Return drwRow(sColumn).ToString
    End Function

    Public Shared Function Populate_CompanyInfo(ByVal drwRow As DataRow, ByVal typConnection As IConnectionVars) As cls_CompanyInfo
        Dim typCompanyInfo As New cls_CompanyInfo
        Try
            With typCompanyInfo
                .ID = NzLong(drwRow, "ID")
                .Name = NzString(drwRow, "Name")
                .TradingName = NzString(drwRow, "TradingName")
                .PostalAddressID = NzLong(drwRow, "PostalAddressID")
                .PostalContact = NzString(drwRow, "PostalContact")
                .OperationAddressID = NzLong(drwRow, "OperationAddressID")
                .OperationContact = NzString(drwRow, "OperationContact")
                .TelephoneNo = NzString(drwRow, "TelephoneNo")
                .FaxNo = NzString(drwRow, "FaxNo")
                .EmailAddress = NzString(drwRow, "EmailAddress")
                .ABN = NzString(drwRow, "ABN")
                .WebAddress = NzString(drwRow, "WebAddress")
                ' When the column is missing or null, LastUpdated keeps the default value of the
                ' new object.
                If drwRow.Table.Columns.Contains("LastUpdated") AndAlso Not IsDBNull(drwRow("LastUpdated")) Then .LastUpdated = CDate(drwRow("LastUpdated"))
                .UpdatedByID = NzLong(drwRow, "UpdatedByID")
                .GSTTypeID = NzLong(drwRow, "GSTTypeID")
                .CompBranch = NzString(drwRow, "CompBranch")
                .BankAccountID = NzLong(drwRow, "BankAccountID")
                .OperCurrencyID = NzLong(drwRow, "OperCurrencyID")
                ' An address ID of zero or less skips its lookup, and that address is left as the
                ' new object set it.
                If .PostalAddressID > 0 Then clsAddress.GetAddress(typConnection, .PostalAddressID, .PostalAddress)
                If .OperationAddressID > 0 Then clsAddress.GetAddress(typConnection, .OperationAddressID, .OperationAddress)
            End With
        Catch ex As Exception
            ' The object is still returned, and any fields set before the failure keep their
            ' values.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCompanyInfo
    End Function

    ''' <summary>The company's details; an empty cls_CompanyInfo when none are saved.</summary>
    Public Shared Function GetCompanyInfo(ByVal typConnection As IConnectionVars) As cls_CompanyInfo
        Try
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_CompanyInfo(typConnection))
            ' Only _Error is reported. A result with no rows falls through to the empty object at
            ' the end.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    ' Any rows after the first are ignored.
                    Return Populate_CompanyInfo(dtsData.Tables(0).Rows(0), typConnection)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New cls_CompanyInfo
    End Function

End Class
