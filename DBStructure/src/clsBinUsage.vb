Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' How much of a product a bin location holds, from the bin's dimensions and weight limit
''' ([WMS_BinLocation]: Height, Length, Width, Weight and the VolumeUse / WeightUse flags) and the
''' size and weight of the product's unit ([ProdAltUOM]). Used by put-away to fill bins.
''' </summary>
Public Class clsBinUsage

    ''' <summary>
    ''' The stock quantity of the product that fits in the empty bin: the whole units of
    ''' typProdUOM (the product's stock unit when Nothing) that fit by volume and / or by weight,
    ''' as the bin's flags say, times the unit's conversion quantity. 0 when the bin limits
    ''' neither (the callers read 0 as no limit) or the unit has no size for the measure used; -1
    ''' on an error.
    ''' </summary>
    Public Shared Function BinCapacityAvailableAsQty(ByVal lBinLocationID As Long, ByVal lProductID As Long, ByVal typConnection As IConnectionVars,
                                                     Optional ByVal typProdUOM As cls_ProdAltUOM = Nothing) As Decimal
        Try
            Dim dtsBin As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [Height], [Length], [Width], [Weight], [VolumeUse], [WeightUse] FROM [WMS_BinLocation] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lBinLocationID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBin)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return -1
                Case TrueFalseErrorType._True
                    Return 0
            End Select
            If typProdUOM Is Nothing Then typProdUOM = clsProdAltUOM.GetProdAltUOM_ProdUOMID(lProductID, typConnection)
            Dim drBin As DataRow = dtsBin.Tables(0).Rows(0)
            Dim decUnits As Decimal = -1
            If Val(drBin("VolumeUse").ToString) <> 0 Then
                Dim decUnitVolume As Decimal = CDec(typProdUOM.Length * typProdUOM.Width * typProdUOM.Height)
                If decUnitVolume > 0 Then
                    decUnits = Math.Floor(CDec(Val(drBin("Height").ToString) * Val(drBin("Length").ToString) * Val(drBin("Width").ToString)) / decUnitVolume)
                End If
            End If
            If Val(drBin("WeightUse").ToString) <> 0 AndAlso typProdUOM.Weight > 0 Then
                Dim decByWeight As Decimal = Math.Floor(CDec(Val(drBin("Weight").ToString) / typProdUOM.Weight))
                If decUnits < 0 OrElse decByWeight < decUnits Then decUnits = decByWeight
            End If
            If decUnits < 0 Then Return 0
            Return decUnits * CDec(If(typProdUOM.ConversionQty > 0, typProdUOM.ConversionQty, 1))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return -1
    End Function

End Class
