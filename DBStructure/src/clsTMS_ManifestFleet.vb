''' <summary>
''' The fleet units (trucks, trailers) assigned to a manifest (TMS_ManifestFleet).
''' </summary>
Public Class clsTMS_ManifestFleet

    ''' <summary>
    ''' The manifest's fleet rows with the unit's fleet and registration numbers and its vehicle
    ''' type. sCondition (with its own WHERE) is applied to the TMS_ManifestFleet columns.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ManifestFleet(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        ' sCondition filters TMS_ManifestFleet inside the subquery before the joins. The LEFT
        ' JOINs keep a row whose fleet unit or vehicle type is missing and return NULL numbers and
        ' type for it. Rows come out in ID order.
        Return "SELECT MF.*, Fleet.[FleetNo], Fleet.[RegistrationNo], VT.[Code] AS [VehicleType], VT.[Description] AS [VehicleTypeDesc] " &
               " FROM (SELECT * FROM [TMS_ManifestFleet] " & sCondition & ") AS MF " &
               " LEFT JOIN [Fleet] ON Fleet.[ID] = MF.[FleetID] " &
               " LEFT JOIN [TMS_VehicleType] AS VT ON VT.[ID] = Fleet.[VehicleTypeID] ORDER BY MF.[ID]"
    End Function

    ''' <summary>
    ''' Only FleetID is read, so the returned objects carry no ID or ManifestID of their own. A read
    ''' error or an exception goes to chlHandler and returns the list as built so far, which is
    ''' empty when nothing was read.
    ''' </summary>
    Public Shared Function GetManifestFleets(ByVal lManifestID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_ManifestFleet)
        Dim lstFleet As New List(Of cls_TMS_ManifestFleet)
        Try
            Dim dtsFleet As DataSet = typConnection.dbcConnector.GetDataSet("SELECT [FleetID] FROM [TMS_ManifestFleet] WHERE [ManifestID] = @ManifestID ORDER BY [ID]", "Table", New Hashtable From {{"@ManifestID", lManifestID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFleet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each drwFleet As DataRow In dtsFleet.Tables(0).Rows
                        ' A NULL FleetID reads as empty text, which Val turns into 0.
                        lstFleet.Add(New cls_TMS_ManifestFleet With {.FleetID = Val(drwFleet("FleetID").ToString)})
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstFleet
    End Function

    ''' <summary>
    ''' Replaces the stored fleet of the manifest with its ManifestFleet list, in the caller's open
    ''' transaction.
    ''' </summary>
    Public Shared Function SaveManifestFleet(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' As with the extra costs, both statements run through ExecTransaction and need the
            ' caller's open transaction. An empty ManifestFleet list removes all of the manifest's
            ' fleet rows and still returns True.
            If Not typConnection.dbcConnector.ExecTransaction("DELETE FROM [TMS_ManifestFleet] WHERE [ManifestID] = @ManifestID", New Hashtable From {{"@ManifestID", typManifest.ID}}) Then Return False
            For Each typFleet As cls_TMS_ManifestFleet In typManifest.ManifestFleet
                ' Units with FleetID 0 or below, such as an unfilled slot, are skipped.
                If typFleet.FleetID <= 0 Then Continue For
                ' Unlike the driver save, nothing is written back to the fleet items: neither
                ' ManifestID nor the new row ID is set on them.
                If Not typConnection.dbcConnector.ExecTransaction("INSERT INTO [TMS_ManifestFleet] ([ManifestID], [FleetID]) VALUES (@ManifestID, @FleetID)",
                                                                  New Hashtable From {{"@ManifestID", typManifest.ID}, {"@FleetID", typFleet.FleetID}}) Then Return False
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
