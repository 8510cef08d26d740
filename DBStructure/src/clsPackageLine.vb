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
                Fill_WMS_PackageLine(typLine, dtvLines(iRow).Row)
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
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_WMS_PackageLine(typConnection, " WHERE [PackageID] = @PackageID ORDER BY [ID] "), "Table", New Hashtable From {{"@PackageID", lPackageID}})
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

    ''' <summary>
    ''' Fills the cls_WMS_PackageLine from the row, column by column: each column the row holds and that is not
    ''' empty fills the member of its name, or the member of its name with a leading underscore
    ''' (a looked-up column); the other members keep their values.
    ''' </summary>
    Private Shared Sub Fill_WMS_PackageLine(ByVal typLine As cls_WMS_PackageLine, ByVal row As DataRow)
        With typLine
            If clsCustomerOrderLine.HasValue(row, "UseByDate") Then .UseByDate = CDate(row("UseByDate"))
            If clsCustomerOrderLine.HasValue(row, "MfgDate") Then .MfgDate = CDate(row("MfgDate"))
            If clsCustomerOrderLine.HasValue(row, "Quantity") Then .Quantity = CDbl(row("Quantity"))
            If clsCustomerOrderLine.HasValue(row, "ProductID") Then .ProductID = CLng(row("ProductID"))
            If clsCustomerOrderLine.HasValue(row, "SerialBatch") Then .SerialBatch = row("SerialBatch").ToString
            If clsCustomerOrderLine.HasValue(row, "GradeID") Then .GradeID = CLng(row("GradeID"))
            If clsCustomerOrderLine.HasValue(row, "PackageID") Then .PackageID = CLng(row("PackageID"))
            If clsCustomerOrderLine.HasValue(row, "ProductCode") Then ._ProductCode = row("ProductCode").ToString
            If clsCustomerOrderLine.HasValue(row, "ProductDesc") Then ._ProductDesc = row("ProductDesc").ToString
            If clsCustomerOrderLine.HasValue(row, "UOMCode") Then ._UOMCode = row("UOMCode").ToString
            If clsCustomerOrderLine.HasValue(row, "OrigQuantity") Then .OrigQuantity = CDbl(row("OrigQuantity"))
            If clsCustomerOrderLine.HasValue(row, "ChildPackageID") Then .ChildPackageID = CLng(row("ChildPackageID"))
            If clsCustomerOrderLine.HasValue(row, "BinLocationID") Then ._BinLocationID = CLng(row("BinLocationID"))
        End With
    End Sub

End Class
