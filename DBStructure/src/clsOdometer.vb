''' <summary>
''' The odometers fitted to fleet units (TMS_Odometer).
''' </summary>
Public Class clsOdometer

    ''' <summary>
    ''' The insert of one odometer; sFleetIDSQL, when given, is placed as SQL text for the fleet ID.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_Odometer(ByVal typOdometer As cls_TMS_Odometer, ByVal typConnection As IConnectionVars, Optional ByVal sFleetIDSQL As String = "") As String
        With typOdometer
            Return " INSERT INTO [TMS_Odometer] ([FleetID], [InstallDate], [InstallOdomKms], [Offset], [RetiredDate], [RetireOdomKms]) VALUES (" &
                   If(sFleetIDSQL <> "", sFleetIDSQL, CStr(.FleetID)) & ", " & typConnection.dbcConnector.Date2SQL(.InstallDate) & ", " & .InstallOdomKms & ", " & .Offset &
                   ", " & typConnection.dbcConnector.Date2SQL(.RetiredDate) & ", " & .RetireOdomKms & ") " & vbNewLine
        End With
    End Function

End Class
