' Builds INSERT statements that append a row to AMS_Transaction, recording an asset's placement
' IDs, purchase figures and book and tax depreciation settings at that moment. One builder copies
' the fields of a transaction entity. The other takes an asset entity plus a caller-supplied
' transaction type, so an asset change can be logged without first building a transaction object.
' Neither builder executes anything; the caller runs the returned text. On an exception, either
' one swaps its statement for an EXEC LogCriticalError call naming the method and reports the
' error through the connection's handler.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities

Public Class clsAssetTransaction
    ''' <summary>
    ''' Maps the transaction entity field for field, and the entity's own ID goes into AssetID.
    ''' Dates are rendered with Date2SQL, while IDs, cost, rate and initial amounts are concatenated
    ''' using VB's default conversion.
    ''' </summary>
    Public Shared Function GetSQL_Insert_AMS_Transaction(ByVal typAMS_Transaction As cls_AMS_Transaction, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typAMS_Transaction
                sSQL = " INSERT INTO [AMS_Transaction] "
                sSQL &= " ( "
                sSQL &= "  [TranDate] "
                sSQL &= ", [TypeID] "
                sSQL &= ", [AssetID] "
                sSQL &= ", [ParentID] "
                sSQL &= ", [ProductID] "
                sSQL &= ", [LocationID] "
                sSQL &= ", [DepartmentID] "
                sSQL &= ", [GLLocationID] "
                sSQL &= ", [PurchaseDate] "
                sSQL &= ", [PurchaseCost] "
                sSQL &= ", [ResidualValue] "
                sSQL &= ", [BookDeprMethodID] "
                sSQL &= ", [BookDeprRate] "
                sSQL &= ", [BookDeprStartDate] "
                sSQL &= ", [BookDeprEndDate] "
                sSQL &= ", [BookDeprInitial]"
                sSQL &= ", [TaxDeprMethodID] "
                sSQL &= ", [TaxDeprRate] "
                sSQL &= ", [TaxDeprStartDate] "
                sSQL &= ", [TaxDeprEndDate] "
                sSQL &= ", [TaxDeprInitial] "
                sSQL &= ", [UserID] "

                sSQL &= " ) "
                ' The VALUES list must match the column list above position by position, so adding
                ' or moving a column means editing both lists.
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Date2SQL(.TranDate)
                sSQL &= ", " & .TypeID
                sSQL &= ", " & .ID
                sSQL &= ", " & .ParentID
                sSQL &= ", " & .ProductID
                sSQL &= ", " & .LocationID
                sSQL &= ", " & .DepartmentID
                sSQL &= ", " & .GLLocationID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.PurchaseDate)
                sSQL &= ", " & .PurchaseCost
                sSQL &= ", " & .ResidualValue
                sSQL &= ", " & .BookDeprMethodID
                sSQL &= ", " & .BookDeprRate
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.BookDeprStartDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.BookDeprEndDate)
                sSQL &= ", " & .BookDeprInitial
                sSQL &= ", " & .TaxDeprMethodID
                sSQL &= ", " & .TaxDeprRate
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TaxDeprStartDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TaxDeprEndDate)
                sSQL &= ", " & .TaxDeprInitial
                sSQL &= ", " & .UserID
      
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                  ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Takes the transaction date from the asset's LastUpdated and the user from LastUserID, and
    ''' lTypeID supplies the transaction type. It also writes GLAccountID, which the entity-based
    ''' builder leaves out.
    ''' </summary>
    Public Shared Function GetSQL_Insert_AMS_Transaction_by_Asset(ByVal typAMS_Asset As cls_AMS_Asset, ByVal lTypeID As Long, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typAMS_Asset
                sSQL = " INSERT INTO [AMS_Transaction] "
                sSQL &= " ( "
                ' AssetID comes first here, unlike in the other builder. The VALUES below follow
                ' this order, so any reordering has to be made in both lists.
                sSQL &= "  [AssetID] "
                sSQL &= ", [TranDate] "
                sSQL &= ", [TypeID] "
                sSQL &= ", [ParentID] "
                sSQL &= ", [ProductID] "
                sSQL &= ", [LocationID] "
                sSQL &= ", [DepartmentID] "
                sSQL &= ", [GLLocationID] "
                sSQL &= ", [GLAccountID] "
                sSQL &= ", [PurchaseDate] "
                sSQL &= ", [PurchaseCost] "
                sSQL &= ", [ResidualValue] "
                sSQL &= ", [BookDeprMethodID] "
                sSQL &= ", [BookDeprRate] "
                sSQL &= ", [BookDeprStartDate] "
                sSQL &= ", [BookDeprEndDate] "
                sSQL &= ", [BookDeprInitial]"
                sSQL &= ", [TaxDeprMethodID] "
                sSQL &= ", [TaxDeprRate] "
                sSQL &= ", [TaxDeprStartDate] "
                sSQL &= ", [TaxDeprEndDate] "
                sSQL &= ", [TaxDeprInitial] "
                sSQL &= ", [UserID] "

                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .ID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL &= ", " & lTypeID
                sSQL &= ", " & .ParentID
                sSQL &= ", " & .ProductID
                sSQL &= ", " & .LocationID
                sSQL &= ", " & .DepartmentID
                sSQL &= ", " & .GLLocationID
                sSQL &= ", " & .GLAccountID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.PurchaseDate)
                ' Fractional values are formatted with InvariantCulture, so the decimal separator
                ' is a period whatever the thread culture. Under a comma culture, 1234.5 would
                ' otherwise become 1234,5 and add one extra value to the list, breaking the column
                ' count.
                sSQL &= ", " & .PurchaseCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .ResidualValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .BookDeprMethodID
                sSQL &= ", " & .BookDeprRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.BookDeprStartDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.BookDeprEndDate)
                sSQL &= ", " & .BookDeprInitial.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .TaxDeprMethodID
                sSQL &= ", " & .TaxDeprRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TaxDeprStartDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TaxDeprEndDate)
                sSQL &= ", " & .TaxDeprInitial.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' Fills the UserID column from the asset's LastUserID, matching the last position
                ' in the column list.
                sSQL &= ", " & .LastUserID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                  ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
End Class
