' Inserts one manual BAS entry row into [FMS_BAS_ManualEntry] by building a literal INSERT from
' the entity's fields. Text and dates go through the connector's Str2SQL and Date2SQL, and amounts
' use invariant formatting. The caller chooses whether the statement joins its open transaction or
' runs on its own. Any exception is passed to the error handler and gives False.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports System.Reflection

''' <summary>
''' BAS (tax report) entries made by hand or by manual-BAS journals ([FMS_BAS_ManualEntry]).
''' </summary>
Public Class clsManualBAS

    ''' <summary>
    ''' Inserts the entry; bWithinTxn runs it in the caller's transaction, else on its own.
    ''' </summary>
    Public Shared Function SaveManualBAS(ByVal typEntry As cls_FMS_BAS_ManualEntry, ByVal bWithinTxn As Boolean, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' The invariant culture keeps the decimal point a period, so 12.5 is never written as
            ' 12,5 under a comma-decimal locale, which would split the SQL value list.
            Dim ciInv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Dim sSQL As String
            With typEntry
                sSQL = " INSERT INTO [FMS_BAS_ManualEntry] ([BASPeriodID], [BASCategoryID], [DocTypeID], [DocNo], [DocDate], [RefCode], [RefName], [Description], [NetAmount], [GSTAmount], [GSTFreeAmount], [GrossAmount], [CreatedByUserID], [CreatedDate], [LastUpdated]) VALUES (" &
                       .BASPeriodID & ", " & .BASCategoryID & ", " & .DocTypeID & ", " & typConnection.dbcConnector.Str2SQL(.DocNo) & ", " & typConnection.dbcConnector.Date2SQL(.DocDate) &
                       ", " & typConnection.dbcConnector.Str2SQL(.RefCode) & ", " & typConnection.dbcConnector.Str2SQL(.RefName) & ", " & typConnection.dbcConnector.Str2SQL(.Description) &
                       ", " & .NetAmount.ToString(ciInv) & ", " & .GSTAmount.ToString(ciInv) & ", " & .GSTFreeAmount.ToString(ciInv) & ", " & .GrossAmount.ToString(ciInv) &
                       ", " & .CreatedByUserID & ", " & typConnection.dbcConnector.Date2SQL(.CreatedDate) & ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated) & ") "
            End With
            If bWithinTxn Then Return typConnection.dbcConnector.ExecTransaction(sSQL)
            Return clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, since both branches above return.
        Return False
    End Function

End Class
