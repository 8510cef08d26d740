Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The contents of a package ([WMS_PackageLine]): product, batch, grade, dates and quantity.
''' </summary>
Public Class clsPackageLine

    ''' <summary>
    ''' The SELECT of package lines with the product's code and description and the package's bin
    ''' (as ProductCode, ProductDesc, BinLocationID); sCondition (its own WHERE) may name the
    ''' line's columns.
    ''' </summary>
    Public Shared Function GetSQL_WMS_PackageLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Return " SELECT * FROM ( SELECT [WMS_PackageLine].*, [Product].[Code] AS [ProductCode], [Product].[LongDescription] AS [ProductDesc], [WMS_Package].[BinLocationID] " &
               " FROM [WMS_PackageLine] LEFT JOIN [Product] ON [Product].[ID] = [WMS_PackageLine].[ProductID] " &
               " LEFT JOIN [WMS_Package] ON [WMS_Package].[ID] = [WMS_PackageLine].[PackageID] ) AS [WMS_PackageLine] " & sCondition
    End Function

    ''' <summary>The line of row iRow of the view (a blank line when there is none).</summary>
    Public Shared Function Populate_WMS_PackageLine(ByVal dtvLines As DataView, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_WMS_PackageLine
        Dim typLine As New cls_WMS_PackageLine
        Try
            If dtvLines IsNot Nothing AndAlso dtvLines.Count > iRow Then
                clsCustomerOrderLine.FillFromRow(typLine, dtvLines(iRow).Row)
                typLine.OrigQuantity = typLine.Quantity
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typLine
    End Function

    ''' <summary>The lines of the package; empty when none or on an error.</summary>
    Public Shared Function GetPackageLines(ByVal lPackageID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_WMS_PackageLine)
        Dim lstLines As New List(Of cls_WMS_PackageLine)
        Try
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_WMS_PackageLine(typConnection, " WHERE [PackageID] = " & lPackageID & " ORDER BY [ID] "))
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsLines)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    Dim dtvLines As New DataView(dtsLines.Tables(0))
                    For iRow As Integer = 0 To dtvLines.Count - 1
                        lstLines.Add(Populate_WMS_PackageLine(dtvLines, typConnection, iRow))
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstLines
    End Function

End Class
