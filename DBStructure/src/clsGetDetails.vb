' Looks up a single record by ID, code or description, using a base SQL query read from a pricing
' parameter entry. The constructor resolves that query once for the given pricing name and stores
' it. GetDetails then appends a WHERE clause for the chosen search and runs it through the
' handler's database object. It copies the matching row's ID, Code and Description back through
' its ByRef arguments.
Option Explicit On

Imports CentralHandlerLibrary.Handler
Imports LANTAVIA.Interfaces
Imports System.Data.SqlClient
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports AdvancedTextBox

Public Class clsGetDetails
    Implements IGetDetails

    Private _sPricingName As String
    Private _sSQLGetDetails As String

    ''' <summary>
    ''' The query text comes from TextField5 of the PRICING_TABLE parameter whose description
    ''' matches sPricingName. If the lookup throws, the error is reported and _sSQLGetDetails stays
    ''' Nothing; VB treats Nothing as equal to "", so GetDetails then returns False.
    ''' </summary>
    Public Sub New(ByVal sPricingName As String, ByVal typConnection As IConnectionVars)
        Try
            Dim objParam As cls_Param

            _sPricingName = sPricingName

            objParam = clsParamVar.GetClass(typConnection, "PRICING_TABLE", ReturnTypes.Description, sPricingName, False)

            _sSQLGetDetails = objParam.TextField5
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub

    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements IGetDetails.GetDetails
        Try
            Dim dtsDataSet As DataSet
            Dim strSQL As String

            If _sSQLGetDetails = "" Then Return False

            strSQL = ""
            strSQL = _sSQLGetDetails
            ' The stored query must accept a WHERE clause appended directly to its end. An ID
            ' search filters on [ID] only, e.g. lID 42 gives "... WHERE [ID] = 42", while code and
            ' description searches also require Active = 1.
            Select Case eSearch
                Case eSearchField.BY_ID
                    strSQL &= " WHERE [ID] = " & lID

                Case Else
                    strSQL &= " WHERE "
                    Select Case eSearch
                        Case eSearchField.TEXT
                            strSQL &= " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                        Case eSearchField.DESCRIPTION
                            strSQL &= " [Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                    End Select

                    strSQL &= " AND Active = " & 1
            End Select

            dtsDataSet = chlHandler.DatabaseObject.GetDataSet(strSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.True
                    Return False

                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException)
                    Return False

                Case TrueFalseErrorType.False
                    ' More than one match counts as not found, so True is returned only when
                    ' exactly one row matches.
                    If dtsDataSet.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    ' On success all three ByRef arguments are overwritten from the row, so a code
                    ' search also fills in the description and the ID.
                    sCode = dtsDataSet.Tables(0).Rows(0).Item("Code")
                    sDescription = dtsDataSet.Tables(0).Rows(0).Item("Description").ToString

                    lID = CType(dtsDataSet.Tables(0).Rows(0).Item("ID"), Long)
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return False
    End Function
End Class
