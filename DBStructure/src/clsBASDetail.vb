Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

''' <summary>
''' The BAS (tax report) lines of documents ([FMS_BAS_Detail]): the net, GST and gross amount a
''' document reports in a BAS category and period.
''' </summary>
Public Class clsBASDetail

    ''' <summary>
    ''' The insert of one BAS line; sSQL_DocID, when not empty, is an SQL expression (such as a
    ''' variable of the same batch) put in place of DocID.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_BAS_Detail(ByVal typDetail As cls_FMS_BAS_Detail, ByVal typConnection As IConnectionVars, ByVal sSQL_DocID As String) As String
        Dim ciInv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        With typDetail
            Return " INSERT INTO [FMS_BAS_Detail] ([BASPeriodID], [BASCategoryID], [DocTypeID], [DocID], [DocDate], [RefCode], [RefName], [NetAmount], [GSTAmount], [GrossAmount]) VALUES (" &
                   .BASPeriodID & ", " & .BASCategoryID & ", " & .DocTypeID & ", " & If(sSQL_DocID = "", CStr(.DocID), sSQL_DocID) & ", " & typConnection.dbcConnector.Date2SQL(.DocDate) &
                   ", " & typConnection.dbcConnector.Str2SQL(.RefCode) & ", " & typConnection.dbcConnector.Str2SQL(.RefName) &
                   ", " & .NetAmount.ToString(ciInv) & ", " & .GSTAmount.ToString(ciInv) & ", " & .GrossAmount.ToString(ciInv) & ") " & vbNewLine
        End With
    End Function

End Class
