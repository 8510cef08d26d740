''' <summary>
''' The odometer readings of fleet units (TMS_OdometerReading).
''' </summary>
Public Class clsOdometerReading

    ''' <summary>
    ''' The insert of one reading; a set _ReferenceIDSQL is placed as SQL text for ReferenceID.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_OdometerReading(ByVal typReading As cls_TMS_OdometerReading, ByVal typConnection As IConnectionVars) As String
        With typReading
            Return " INSERT INTO [TMS_OdometerReading] ([FleetID], [ReadDate], [IndicatedOdomKms], [ActualOdomKms], [TypeID], [DateEntered], [Confirmed], [ReferenceID]) VALUES (" &
                   .FleetID & ", " & typConnection.dbcConnector.Date2SQL(.ReadDate) & ", " & .IndicatedOdomKms & ", " & .ActualOdomKms & ", " & .TypeID &
                   ", GetDate(), " & CInt(.Confirmed) & ", " & If(String.IsNullOrEmpty(._ReferenceIDSQL), CStr(.ReferenceID), ._ReferenceIDSQL) & ") " & vbNewLine
        End With
    End Function

End Class
