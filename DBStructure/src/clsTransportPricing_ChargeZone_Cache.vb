' Memoizes charge zone lookups for pricing in one shared concurrent dictionary, so repeated
' lookups for the same zone skip clsChargeZone. Each public lookup builds a text key with Key and
' calls GetOrAdd, which runs the clsChargeZone query only when the key is missing. Reset empties
' the whole map, for every database at once.
Imports System.Collections.Concurrent

''' <summary>
''' Charge zones looked up during pricing, kept per database until Reset (clsTransportMainPricing
''' resets it before each consignment is priced).
''' </summary>
Public Class clsTransportPricing_ChargeZone_Cache

    Private Shared _dicZones As New ConcurrentDictionary(Of String, cls_ChargeZone)

    Public Shared Sub Reset()
        _dicZones.Clear()
    End Sub

    Public Shared Function GetChargeZone(ByVal lChargeZoneID As Long, ByVal typConnection As IConnectionVars) As cls_ChargeZone
        ' Under concurrent calls for the same key, GetOrAdd may run the factory more than once,
        ' but only one result is stored and returned.
        Return _dicZones.GetOrAdd(Key(typConnection, "ID", lChargeZoneID), Function(s) clsChargeZone.GetChargeZone(lChargeZoneID, typConnection))
    End Function

    Public Shared Function GetChargeZoneByDepot(ByVal lFromDepotID As Long, ByVal lToDepotID As Long, ByVal typConnection As IConnectionVars) As cls_ChargeZone
        Return _dicZones.GetOrAdd(Key(typConnection, "DEPOT", lFromDepotID, lToDepotID), Function(s) clsChargeZone.GetChargeZoneByDepot(lFromDepotID, lToDepotID, typConnection))
    End Function

    Public Shared Function GetChargeZoneByArea(ByVal lFromAreaID As Long, ByVal lToAreaID As Long, ByVal lDebtorID As Long, ByVal typConnection As IConnectionVars) As cls_ChargeZone
        ' The debtor ID is part of the key because this area lookup is also passed the debtor.
        Return _dicZones.GetOrAdd(Key(typConnection, "AREA", lFromAreaID, lToAreaID, lDebtorID), Function(s) clsChargeZone.GetChargeZoneByArea(lFromAreaID, lToAreaID, typConnection, lDebtorID))
    End Function

    Private Shared Function Key(ByVal typConnection As IConnectionVars, ByVal sKind As String, ParamArray arrIDs() As Long) As String
        ' The kind keeps an ID lookup apart from a depot or area lookup with the same numbers,
        ' e.g. area 3 to 7 for debtor 12 gives "<database>:AREA:3,7,12".
        Return typConnection.dbcConnector.DatabaseName & ":" & sKind & ":" & String.Join(",", arrIDs)
    End Function

End Class
