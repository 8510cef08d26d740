Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The packages (pallets, cartons) stock is held in ([WMS_Package]) and where they are.
''' </summary>
Public Class clsPackage

    ''' <summary>
    ''' The package with this ID (a blank one when there is none); with bIncludeLines its lines
    ''' too. bIncludeLineDetails is kept for the callers' shape: the lines always carry their
    ''' product code and description.
    ''' </summary>
    Public Shared Function GetWMS_Package(ByVal typConnection As IConnectionVars, ByVal lPackageID As Long, Optional ByVal bIncludeLines As Boolean = False, Optional ByVal bIncludeLineDetails As Boolean = False) As cls_WMS_Package
        Dim typPackage As New cls_WMS_Package
        Try
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [WMS_Package].* FROM [WMS_Package] WHERE [ID] = " & lPackageID)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    clsCustomerOrderLine.FillFromRow(typPackage, dtsDataset.Tables(0).Rows(0))
                    If bIncludeLines Then typPackage.PackageLines = clsPackageLine.GetPackageLines(typPackage.ID, typConnection)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPackage
    End Function

    ''' <summary>
    ''' The UPDATE that puts the package in the bin of the warehouse.
    ''' </summary>
    Public Shared Function GetSQL_UpdatePackageLocation(ByVal lPackageID As Long, ByVal lBinLocationID As Long, ByVal lWarehouseID As Long, ByVal typConnection As IConnectionVars) As String
        Return " UPDATE [WMS_Package] SET [BinLocationID] = " & lBinLocationID & ", [WarehouseID] = " & lWarehouseID & " WHERE [ID] = " & lPackageID & vbNewLine
    End Function

    ''' <summary>
    ''' Saves the package's header (in the open transaction when bWithinTxn); a new package takes
    ''' its new ID. dteMovementDate is the day the package was moved (not stored on the package);
    ''' the two last arguments are not read. False on a failure.
    ''' </summary>
    Public Shared Function UpdateWMS_Package(ByVal typPackage As cls_WMS_Package, ByVal bWithinTxn As Boolean, ByVal typConnection As IConnectionVars,
                                             Optional ByVal dteMovementDate As Date = Nothing, Optional ByVal objReserved1 As Object = Nothing, Optional ByVal objReserved2 As Object = Nothing) As Boolean
        Try
            Dim lID As Long = clsCustomerOrderLine.SaveMembers(typPackage, "WMS_Package", typPackage.ID, Nothing, typConnection, bWithinTxn)
            If lID < 0 Then Return False
            typPackage.ID = lID
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
