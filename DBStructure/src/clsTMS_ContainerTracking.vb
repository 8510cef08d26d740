''' <summary>
''' Where containers have been (TMS_ContainerTracking): one row each time a container arrives
''' somewhere.
''' </summary>
Public Class clsTMS_ContainerTracking

    ''' <summary>
    ''' The insert of an Arrived tracking row at the manifest's destination depot for each container
    ''' carried on the completed manifest lines picked by sManifestLineWhere (over ManifestLine, the
    ''' TMS_ManifestLine alias): the consignment's containers, and the container of a transport
    ''' package.
    ''' </summary>
    Public Shared Function GetSQL_CreateTrackingFromCompletedManifestLine(ByVal sManifestLineWhere As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim lArrivedID As Long = clsParamVar.GetID(typConnection, clsParamName.ContainerTrackingStatus, CInt(eTMSContainerStatus.Arrived), ReturnTypes.NumField1, False)
            sSQL = " INSERT INTO [TMS_ContainerTracking] ([ContainerID], [StatusID], [DepotID], [ManifestID], [ArrivedDate], [SenderReceiverID], [ConsignmentID], [TransportPackageID]) " & vbNewLine
            sSQL &= " SELECT DISTINCT ISNULL(CC.[ContainerID], TP.[ContainerID]), " & lArrivedID & ", M.[ToDepotID], ManifestLine.[ManifestID], GetDate(), 0, ManifestLine.[ConsignmentID], ManifestLine.[TransportPackageID] " & vbNewLine
            sSQL &= " FROM [TMS_ManifestLine] AS ManifestLine INNER JOIN [TMS_Manifest] AS M ON M.[ID] = ManifestLine.[ManifestID] " & vbNewLine
            sSQL &= " LEFT JOIN [TMS_ConsignmentContainer] AS CC ON CC.[ConsignmentID] = ManifestLine.[ConsignmentID] AND (ManifestLine.[CNItemLineID] = 0 OR CC.[CNItemLineID] = ManifestLine.[CNItemLineID]) " & vbNewLine
            sSQL &= " LEFT JOIN [TMS_TransportPackage] AS TP ON TP.[ID] = ManifestLine.[TransportPackageID] " & vbNewLine
            sSQL &= sManifestLineWhere & vbNewLine
            sSQL &= " AND ISNULL(CC.[ContainerID], ISNULL(TP.[ContainerID], 0)) > 0 " & vbNewLine
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

End Class
