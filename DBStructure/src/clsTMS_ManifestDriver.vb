''' <summary>
''' The drivers of a manifest (TMS_ManifestDriver), one of them the main driver.
''' </summary>
Public Class clsTMS_ManifestDriver

    ''' <summary>
    ''' The manifest's driver rows with the driver's category, licence type and depot.
    ''' sCondition (with its own WHERE) is applied to the TMS_ManifestDriver columns.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ManifestDriver(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        ' The sCondition filter runs inside the subquery before the joins, so it can name only
        ' TMS_ManifestDriver columns. The LEFT JOINs keep a manifest driver row even when its
        ' driver, category, licence type or depot is missing; those columns then come back NULL.
        ' Sorting by MainDriver descending, then by ID, puts rows with the highest MainDriver
        ' value first and orders the rest by ID.
        Return "SELECT MD.*, D.[Name], P_Category.[Description] AS [Category], P_Licence.[Description] AS [LicenseType], Depot.[Name] AS [Depot] " &
               " FROM (SELECT * FROM [TMS_ManifestDriver] " & sCondition & ") AS MD " &
               " LEFT JOIN [TMS_Driver] AS D ON D.[ID] = MD.[DriverID] " &
               " LEFT JOIN [Param] AS P_Category ON P_Category.[ID] = D.[CategoryID] " &
               " LEFT JOIN [Param] AS P_Licence ON P_Licence.[ID] = D.[LicenseTypeID] " &
               " LEFT JOIN [TMS_Depot] AS Depot ON Depot.[ID] = D.[DepotID] ORDER BY MD.[MainDriver] DESC, MD.[ID]"
    End Function

    ''' <summary>
    ''' Reads only the link rows for lManifestID, in ID order, into cls_TMS_ManifestDriver objects,
    ''' without the joined names. A read error or an exception goes to chlHandler and returns the
    ''' list built so far, so an empty list means either no drivers or a failure.
    ''' </summary>
    Public Shared Function GetManifestDrivers(ByVal lManifestID As Long, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_ManifestDriver)
        Dim lstDrivers As New List(Of cls_TMS_ManifestDriver)
        Try
            Dim dtsDrivers As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [TMS_ManifestDriver] WHERE [ManifestID] = @ManifestID ORDER BY [ID]", "Table", New Hashtable From {{"@ManifestID", lManifestID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDrivers)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each drwDriver As DataRow In dtsDrivers.Tables(0).Rows
                        ' Val on the column's text turns a NULL, which reads as empty text, into
                        ' 0, so a row with no DriverID loads as driver 0 instead of throwing.
                        lstDrivers.Add(New cls_TMS_ManifestDriver With {.ID = Val(drwDriver("ID").ToString), .ManifestID = lManifestID,
                                                                       .DriverID = Val(drwDriver("DriverID").ToString), .MainDriver = Val(drwDriver("MainDriver").ToString)})
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstDrivers
    End Function

    ''' <summary>
    ''' Replaces the stored drivers of the manifest with its ManifestDriver list. Runs in the
    ''' caller's open transaction when there is one.
    ''' </summary>
    Public Shared Function SaveManifestDriver(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Exec sends each statement through ExecTransaction when the connector already has a
            ' transaction open, and through ExecSQL otherwise, so the same code runs inside and
            ' outside a caller's transaction.
            Dim Exec = Function(sSQL As String, htParameters As Hashtable) If(typConnection.dbcConnector.IsInTransaction, typConnection.dbcConnector.ExecTransaction(sSQL, htParameters), typConnection.dbcConnector.ExecSQL(sSQL, htParameters))
            ' The delete-then-insert replaces the whole set: an empty ManifestDriver list leaves
            ' the manifest with no drivers and still returns True. When a statement fails, the
            ' method returns False without undoing the statements already run; undoing them rests
            ' on the caller's transaction.
            If Not Exec("DELETE FROM [TMS_ManifestDriver] WHERE [ManifestID] = @ManifestID", New Hashtable From {{"@ManifestID", typManifest.ID}}) Then Return False
            For Each typDriver As cls_TMS_ManifestDriver In typManifest.ManifestDriver
                ' Entries with no chosen driver (DriverID 0 or below) are not saved and keep their
                ' old ID and ManifestID.
                If typDriver.DriverID <= 0 Then Continue For
                typDriver.ManifestID = typManifest.ID
                If Not Exec("INSERT INTO [TMS_ManifestDriver] ([ManifestID], [DriverID], [MainDriver]) VALUES (@ManifestID, @DriverID, @MainDriver)",
                            New Hashtable From {{"@ManifestID", typManifest.ID}, {"@DriverID", typDriver.DriverID}, {"@MainDriver", typDriver.MainDriver}}) Then Return False
                ' Each saved entry is updated in the caller's list: ManifestID is set above, and
                ' ID is taken from the connector's Identity right after that entry's own insert,
                ' before the next statement runs.
                typDriver.ID = typConnection.dbcConnector.Identity()
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
