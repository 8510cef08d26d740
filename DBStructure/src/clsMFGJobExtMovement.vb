''' <summary>
''' Builds SQL text for the MFG_JobExtMovement table and turns the rows it returns into
''' cls_MFG_JobExtMovement entities. The constructor copies the handler, connector, parameters and
''' multilingual processor from the connection vars. The handler receives every caught error, and
''' the connector runs queries and formats dates. Reading goes from PopulateExtMovementLines to
''' GetMFGJobExtMovements, which uses the SELECT from GetSQL_MFG_JobExtMovement, and then to
''' Populate_MFG_JobExtMovement once per row index. The insert, update and delete methods only
''' return SQL strings for the caller to run; on an exception they return whatever text was built
''' before it.
''' </summary>
Public Class clsMFGJobExtMovement

    Private _chlHandler As CentralHandlerLibrary.Handler
    Private _dbcConnector As LANTAVIA.Interfaces.IDatabaseInterface
    ''' <summary>
    ''' The New instance made here is replaced by typConnection.prmParameters in the constructor.
    ''' </summary>
    Private _prmParam As New ManageParameters.clsManageParameters
    Private _mlpProcessor As Multilingual.Processor
    Private _typConnectionVars As LANTAVIA.Interfaces.IConnectionVars

    Public Sub New(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        _typConnectionVars = typConnection
        _chlHandler = typConnection.chlHandler
        _dbcConnector = typConnection.dbcConnector
        _prmParam = typConnection.prmParameters
        _mlpProcessor = typConnection.mlpProcessor
        clsCommonFunctions.DebugWriteline(" ok " + System.Reflection.MethodInfo.GetCurrentMethod.Name, , , ".ctor")
    End Sub

#Region "Populate, insert, update ..."
    ''' <summary>
    ''' Copies row lRow of the view, in the view's current order, into a new entity. lRow is
    ''' converted with CInt, so a value outside the Int32 range throws and goes to the catch. When
    ''' the view is Nothing, it reports the connector's last error and returns a blank entity.
    ''' </summary>
    Public Function Populate_MFG_JobExtMovement(dtvView As DataView, Optional lRow As Long = 0) As LANTAVIA.Entities.cls_MFG_JobExtMovement

        Dim typMFG_JobExtMovement As New LANTAVIA.Entities.cls_MFG_JobExtMovement
        Dim drwPOInvRequest As DataRowView

        Try
            If dtvView Is Nothing Then
                Call _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return typMFG_JobExtMovement
            End If

            drwPOInvRequest = dtvView(CInt(lRow))
            ' These fields are assigned straight from Item with no DBNull check, so a null in any
            ' of them throws; the catch then returns the entity with only the fields set before
            ' that point.
            typMFG_JobExtMovement.ID = drwPOInvRequest.Item("ID")

            typMFG_JobExtMovement.JobID = drwPOInvRequest.Item("JobID")
            typMFG_JobExtMovement.OperationID = drwPOInvRequest.Item("OperationID")
            typMFG_JobExtMovement.ReadyQty = drwPOInvRequest.Item("ReadyQty")
            typMFG_JobExtMovement.OffsiteQty = drwPOInvRequest.Item("OffsiteQty")
            typMFG_JobExtMovement.SurplusQty = drwPOInvRequest.Item("SurplusQty")
            typMFG_JobExtMovement.ProcessedQty = drwPOInvRequest.Item("ProcessedQty")
            ' Only DateRequired is checked for DBNull; a null leaves the entity's default date in
            ' place.
            If Not IsDBNull(drwPOInvRequest("DateRequired")) Then typMFG_JobExtMovement.DateRequired = drwPOInvRequest.Item("DateRequired")

            drwPOInvRequest = Nothing

        Catch ex As Exception
            Call _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMFG_JobExtMovement

    End Function


    ''' <summary>
    ''' ID is not in the column list, so it is never supplied on insert. The numbers are appended
    ''' unquoted and the date goes through Date2SQL. The value list must stay in the same order as
    ''' the column list, with ProcessedQty before SurplusQty in both.
    ''' </summary>
    Public Function GetSQL_Insert_MFG_JobExtMovement(typMFG_JobExtMovement As LANTAVIA.Entities.cls_MFG_JobExtMovement) As String

        Dim strSQL As String = ""
        Try
            With typMFG_JobExtMovement
                strSQL = " INSERT INTO [MFG_JobExtMovement] "
                strSQL += " ( "
                strSQL += "  [JobID] "
                strSQL += ", [OperationID] "
                strSQL += ", [ReadyQty] "
                strSQL += ", [OffsiteQty] "
                strSQL += ", [ProcessedQty] "
                strSQL += ", [SurplusQty] "
                strSQL += ", [DateRequired] "


                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                strSQL += "  " & .JobID
                strSQL += ", " & .OperationID
                strSQL += ", " & .ReadyQty
                strSQL += ", " & .OffsiteQty
                strSQL += ", " & .ProcessedQty
                strSQL += ", " & .SurplusQty
                strSQL += ", " & _dbcConnector.Date2SQL(.DateRequired)

                strSQL += " ) "
            End With

        Catch ex As Exception
            Call _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function

    ''' <summary>
    ''' Every data column is overwritten from the entity, and the row is matched by ID; an ID that
    ''' matches no row updates nothing. For example, ID 5 and JobID 12 give " UPDATE
    ''' [MFG_JobExtMovement]  SET   [JobID] = 12, … WHERE  [ID]  = 5".
    ''' </summary>
    Public Function GetSQL_Update_MFG_JobExtMovement(typMFG_JobExtMovement As LANTAVIA.Entities.cls_MFG_JobExtMovement) As String

        Dim strSQL As String = ""
        Try
            With typMFG_JobExtMovement
                'UPDATE
                strSQL = " UPDATE [MFG_JobExtMovement] "
                'SET
                strSQL += " SET "
                strSQL += "  [JobID] = " & .JobID
                strSQL += ", [OperationID] = " & .OperationID
                strSQL += ", [ReadyQty] = " & .ReadyQty
                strSQL += ", [OffsiteQty] = " & .OffsiteQty
                strSQL += ", [ProcessedQty] = " & .ProcessedQty
                strSQL += ", [SurplusQty] = " & .SurplusQty
                strSQL += ", [DateRequired] = " & _dbcConnector.Date2SQL(.DateRequired)

                'WHERE
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL += CStr(.ID)

            End With

        Catch ex As Exception
            Call _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function

#End Region

#Region "Delete "

    Public Function GetSQL_Delete_MFG_JobExtMovement(typMFG_JobExtMovement As LANTAVIA.Entities.cls_MFG_JobExtMovement) As String

        Dim strSQL As String = ""
        Try
            ' T-SQL allows DELETE without FROM, so this removes only the rows whose ID matches.
            strSQL = " DELETE [MFG_JobExtMovement] "

            'WHERE
            strSQL += " WHERE "
            strSQL += " [ID] = " & typMFG_JobExtMovement.ID

        Catch ex As Exception
            Call _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function


#End Region

#Region "Select "

    ''' <summary>
    ''' sCondition is appended directly after the closing parenthesis of the last join, with no
    ''' space added, so it must hold complete SQL such as a WHERE or ORDER BY clause.
    ''' </summary>
    Public Function GetSQL_MFG_JobExtMovement(Optional sCondition As String = "") As String

        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL += "  [MFG_JobExtMovement].[ID] "
            strSQL += ", [MFG_JobExtMovement].[JobID] "
            strSQL += ", [MFG_JobExtMovement].[OperationID] "
            strSQL += ", [MFG_JobExtMovement].[ReadyQty] "
            strSQL += ", [MFG_JobExtMovement].[OffsiteQty] "
            strSQL += ", [MFG_JobExtMovement].[ProcessedQty] "
            strSQL += ", [MFG_JobExtMovement].[SurplusQty]"
            strSQL += ", [MFG_JobExtMovement].[DateRequired] "
            strSQL += ", [MFG_JobOperation].[Quantity] "
            ' PendingQty = Quantity − (ReadyQty + OffsiteQty + ProcessedQty − SurplusQty). With
            ' Quantity 100, Ready 20, Offsite 30, Processed 10 and Surplus 5, that gives 100 − 55
            ' = 45. If no operation row joins, Quantity is NULL and so is PendingQty.
            strSQL += ", [MFG_JobOperation].[Quantity] - ([MFG_JobExtMovement].[ReadyQty] "
            strSQL += " + [MFG_JobExtMovement].[OffsiteQty] + [MFG_JobExtMovement].[ProcessedQty] - [SurplusQty]) AS PendingQty "
            ' The cast gives numeric values, so sorting on them puts 2 before 10.
            strSQL += ", CAST(MFG_JobOperation.OperationNo AS Decimal(18,6)) AS OperationNo "
            strSQL += ", MFG_JobOperation.OperationDesc "
            strSQL += ", MFG_JobOperation.ProductDesc "
            ' The _ML tables this field reads from are joined below and limited to the current
            ' language ID.
            strSQL += ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "Description", "MFG_WorkCentre", "MFG_WorkCentre_ML", "WorkCentreCode")
            strSQL += ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "Code", "Product", "Product_ML", "ProductCode")
            strSQL += " FROM [MFG_JobExtMovement] "
            strSQL += " LEFT JOIN MFG_JobOperation ON MFG_JobOperation.ID = MFG_JobExtMovement.OperationID "
            strSQL += " LEFT JOIN MFG_WorkCentre ON MFG_WorkCentre.ID = MFG_JobOperation.WorkCentreID "
            ' The language test sits inside the ON clause of a LEFT JOIN, so a missing translation
            ' keeps the movement row and leaves its ML columns NULL.
            strSQL += " LEFT JOIN MFG_WorkCentre_ML ON (MFG_WorkCentre_ML.WorkCentreID = MFG_WorkCentre.ID "
            strSQL += " AND MFG_WorkCentre_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"
            strSQL += " LEFT JOIN Product ON Product.ID = MFG_JobOperation.ProductID "
            strSQL += " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID "
            strSQL += " AND Product_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"
            strSQL += sCondition
        Catch ex As Exception
            Call _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function

    ''' <summary>
    ''' Loads one job's movements, sorted by the numeric operation number, and returns a view over
    ''' the first table.
    ''' </summary>
    Public Function GetMFGJobExtMovements(lJobID As Long) As DataView

        Try
            Dim sSQLstring As String = ""
            sSQLstring = GetSQL_MFG_JobExtMovement("WHERE MFG_JobExtMovement.JobID = " & lJobID & " ORDER BY CAST(MFG_JobOperation.OperationNo AS Decimal(18,6)) ")

            Dim dstSet As DataSet = _dbcConnector.GetDataSet(sSQLstring)

            ' The test passes when the result converts to -1, which is what CInt gives for Boolean
            ' True. In that case the method reports the connector's error and returns Nothing.
            If CInt(_dbcConnector.DatasetIsEmpty(dstSet)) = -1 Then
                Call _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return Nothing
            End If

            Call gcmlFunction.SetDefault(dstSet, "")

            Return New DataView(dstSet.Tables(0))

        Catch ex As Exception
            Call _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Replaces the job's ExternalMovementLines with one entity per movement row. If
    ''' GetMFGJobExtMovements returns Nothing, reading .Table throws; the catch reports it and
    ''' leaves the lines unchanged.
    ''' </summary>
    Public Sub PopulateExtMovementLines(typMFGJob As LANTAVIA.Entities.cls_MFG_Job)
        Try
            Dim dvwExtMovement As DataView
            Dim dstSet As DataSet

            dvwExtMovement = GetMFGJobExtMovements(typMFGJob.ID)
            dstSet = dvwExtMovement.Table.DataSet

            If CInt(_dbcConnector.DatasetIsEmpty(dstSet)) = -1 Then
                ' An empty result gives a zero-length array rather than Nothing.
                typMFGJob.ExternalMovementLines = {}
                Exit Sub
            End If
            dvwExtMovement = New DataView(dstSet.Tables(0))
            ' ReDim takes an upper bound, so 3 rows give indices 0 to 2.
            ReDim typMFGJob.ExternalMovementLines(dvwExtMovement.Count - 1)

            For i = 0 To dvwExtMovement.Count - 1
                Dim typMFGJobExtMovement As LANTAVIA.Entities.cls_MFG_JobExtMovement
                ' Populate_MFG_JobExtMovement catches its own errors, so a row that fails mapping
                ' stores a partly filled entity at that index and the loop carries on.
                typMFGJobExtMovement = Populate_MFG_JobExtMovement(dvwExtMovement, i)
                typMFGJob.ExternalMovementLines(i) = typMFGJobExtMovement
            Next

        Catch ex As Exception
            Call _chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

End Class
