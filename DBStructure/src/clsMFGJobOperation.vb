' Maps rows of the MFG_JobOperation table to and from job-operation entities, using the handler,
' database connector, parameters and multilingual processor taken from one connection object.
' GetMFGJobOperationLines runs the SELECT built by GetSQL_MFG_JobOperation for one job and returns
' a view sorted by OperationNo. PopulateOperationalLines then walks that view, calling
' Populate_MFG_JobOperation on each row to fill the job's OperationLines array. The insert, update
' and delete builders only return SQL text, so running it is up to the caller. Each method except
' the constructor passes exceptions to Err_Handler and returns a default value instead of
' throwing.
Imports CentralHandlerLibrary
Imports ManageParameters
Imports Multilingual
Imports System.Globalization
Public Class clsMFGJobOperation

    Private _chlHandler As Handler
    Private _dbcConnector As LANTAVIA.Interfaces.IDatabaseInterface

    ''' <summary>
    ''' The instance created here is replaced in the constructor by the parameters object carried on
    ''' the connection.
    ''' </summary>
    Private _prmParam As New clsManageParameters
    Private _mlpProcessor As Processor
    Private _typConnectionVars As LANTAVIA.Interfaces.IConnectionVars

    ''' <summary>
    ''' Each DirectCast throws InvalidCastException if the connection's members are not the concrete
    ''' types expected. There is no Try block here, so that exception reaches the caller.
    ''' </summary>
    Public Sub New(typConnection As LANTAVIA.Interfaces.IConnectionVars)

        _typConnectionVars = typConnection
        _chlHandler = DirectCast(typConnection.chlHandler, Handler)
        _dbcConnector = typConnection.dbcConnector
        _prmParam = DirectCast(typConnection.prmParameters, clsManageParameters)
        _mlpProcessor = DirectCast(typConnection.mlpProcessor, Multilingual.Processor)
        clsCommonFunctions.DebugWriteline(" ok " & System.Reflection.MethodBase.GetCurrentMethod().Name)

    End Sub

    ''' <summary>
    ''' Reads row lRow of the view in the view's current sort order. A bad index or a DBNull in a
    ''' column converted with CLng, CInt, CDbl or CDec throws inside the Try. The caller then gets
    ''' the entity with only the fields set before the failing column. Only StartDate and EndDate
    ''' are checked for DBNull. ActualHours, OperationStatusID and Offsite go through Val, so a null
    ''' or empty value becomes 0.
    ''' </summary>
    Public Function Populate_MFG_JobOperation(dtvView As DataView, Optional lRow As Long = 0) As LANTAVIA.Entities.cls_MFG_JobOperation
        Dim typMFGJobOperation As New LANTAVIA.Entities.cls_MFG_JobOperation


        Try


            If dtvView Is Nothing Then

                ' A Nothing view is reported with the connector's last error, and a new, empty
                ' entity is returned.
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _dbcConnector.GetErrorException, vbCritical)
            Else
                Dim dtwView As DataRowView = dtvView(CInt(lRow))


                typMFGJobOperation.ID = CLng(dtwView("ID"))
                ' The SELECT returns OperationNo as Decimal(18,6), and CInt rounds half to even,
                ' so 10.5 becomes 10 and 11.5 becomes 12.
                typMFGJobOperation.OperationNo = CInt(dtwView("OperationNo"))
                typMFGJobOperation.WorkCentreID = CLng(dtwView("WorkCentreID"))
                typMFGJobOperation.OperationDesc = dtwView("OperationDesc").ToString
                typMFGJobOperation.SetupHours = CDbl(dtwView("SetupHours"))
                typMFGJobOperation.FabricationHours = CDbl(dtwView("FabricationHours"))
                typMFGJobOperation.ActualSetupHours = CDbl(dtwView("ActualSetupHours"))
                typMFGJobOperation.ActualFabHours = CDbl(dtwView("ActualFabHours"))
                typMFGJobOperation.JobID = CLng(dtwView("JobID"))
                typMFGJobOperation.BOMNodeID = CLng(dtwView("BOMNodeID"))
                typMFGJobOperation.ProductID = CLng(dtwView("ProductID"))
                typMFGJobOperation.Quantity = CDbl(dtwView("Quantity"))
                typMFGJobOperation.ProductDesc = dtwView("ProductDesc").ToString
                typMFGJobOperation.RoutingOpID = CLng(dtwView("RoutingOpID"))
                typMFGJobOperation.ProcessUnitCost = CDbl(dtwView("ProcessUnitCost"))
                typMFGJobOperation.ProcessTotalCost = CDbl(dtwView("ProcessTotalCost"))
                If Not IsDBNull(dtwView("StartDate")) Then
                    typMFGJobOperation.StartDate = CDate(dtwView("StartDate"))
                End If
                If Not IsDBNull(dtwView("EndDate")) Then
                    typMFGJobOperation.EndDate = CDate(dtwView("EndDate"))
                End If
                ' Val always reads "." as the decimal separator. Formatting with the invariant
                ' culture keeps it working under any locale: a stored 2.5 gives "2.5" and then
                ' 2.5D. A comma-formatted "2,5" would read as 2. DBNull gives an empty string,
                ' which Val turns into 0.
                typMFGJobOperation.ActualHours = CDec(Val(Convert.ToString(dtwView("ActualHours"), CultureInfo.InvariantCulture)))
                typMFGJobOperation.OperationStatusID = CLng(Val(dtwView("OperationStatusID").ToString))
                typMFGJobOperation.BlockText = dtwView("BlockText").ToString

                typMFGJobOperation.MoveTo = dtwView("MoveTo").ToString
                typMFGJobOperation.DrawingReference = dtwView("DrawingReference").ToString

                ' The underscored fields come from joined lookup columns, not from
                ' MFG_JobOperation itself. The insert and update builders never write them back.
                typMFGJobOperation._OperationStatusCode = dtwView("OperationStatusCode").ToString
                typMFGJobOperation._WorkCentreCode = dtwView("WorkCentreCode").ToString
                ' ISNULL in the SELECT supplies 0 when no work centre matches, so Val("0") gives
                ' 0. A stored 1 casts to the enum member with value 1.
                typMFGJobOperation._Offsite = CType(CInt(Val(dtwView("Offsite").ToString)), LANTAVIA.Enums.YesNoType)

                ' These two columns are read last, so a null here throws after every other field
                ' has already been filled.
                typMFGJobOperation.OriginalProductID = CLng(dtwView("OriginalProductID"))
                typMFGJobOperation.WastagePercentApplied = CDec(dtwView("WastagePercentApplied"))

                dtwView = Nothing
            End If
        Catch exError As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try
        Return typMFGJobOperation
    End Function


    ''' <summary>
    ''' Replaces the job's OperationLines array with one entity per operation row of that job, in
    ''' OperationNo order.
    ''' </summary>
    Public Sub PopulateOperationalLines(typMFGJob As LANTAVIA.Entities.cls_MFG_Job)
        Dim i As Integer
        Dim dtvData As DataView
        Dim typOperationLine As LANTAVIA.Entities.cls_MFG_JobOperation

        Try

            dtvData = GetMFGJobOperationLines(typMFGJob.ID)

            If dtvData Is Nothing Then

                ' ReDim to -1 gives a zero-length array rather than Nothing, so callers can loop
                ' over OperationLines without a null check.
                ReDim typMFGJob.OperationLines(-1)
                Exit Sub
            End If

            ' The array is sized from the view count, so three rows give ReDim(2) and indexes 0 to
            ' 2. Index i matches view position i, which follows the OperationNo sort.
            ReDim typMFGJob.OperationLines(dtvData.Count - 1)

            For i = 0 To dtvData.Count - 1

                ' Populate_MFG_JobOperation handles its own errors and still returns an entity. A
                ' bad row therefore leaves a partly filled entry, and the loop goes on.
                typOperationLine = Populate_MFG_JobOperation(dtvData, i)
                typMFGJob.OperationLines(i) = typOperationLine

            Next i

        Catch exError As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try

    End Sub


    ''' <summary>
    ''' Builds an INSERT for every stored column except ID, so the row's key is left to the
    ''' database. Floating values use the invariant culture so the decimal separator is always "."
    ''' (for example 1.25, never 1,25). Integer fields are concatenated directly. Text goes through
    ''' Str2SQL and dates through Date2SQL.
    ''' </summary>
    Public Function GetSQL_Insert_MFG_JobOperation(typMFG_JobOperation As LANTAVIA.Entities.cls_MFG_JobOperation) As String
        Dim sSQL As String = ""

        Try


            With typMFG_JobOperation

                ' This changes the caller's entity: a 0 OriginalProductID is replaced by ProductID
                ' before the SQL is built, so the object keeps that value afterwards.
                If .OriginalProductID = 0 Then
                    .OriginalProductID = .ProductID
                End If

                sSQL = " INSERT INTO [MFG_JobOperation] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [OperationNo] "
                sSQL = sSQL & ", [WorkCentreID] "
                sSQL = sSQL & ", [OperationDesc] "
                sSQL = sSQL & ", [SetupHours] "
                sSQL = sSQL & ", [FabricationHours] "
                sSQL = sSQL & ", [ActualSetupHours] "
                sSQL = sSQL & ", [ActualFabHours] "
                sSQL = sSQL & ", [JobID] "
                sSQL = sSQL & ", [BOMNodeID] "
                sSQL = sSQL & ", [ProductID] "
                sSQL = sSQL & ", [Quantity] "
                sSQL = sSQL & ", [ProductDesc] "
                sSQL = sSQL & ", [RoutingOpID] "
                sSQL = sSQL & ", [ProcessUnitCost] "
                sSQL = sSQL & ", [ProcessTotalCost] "
                sSQL = sSQL & ", [StartDate] "
                sSQL = sSQL & ", [EndDate] "
                sSQL = sSQL & ", [ActualHours] "
                sSQL = sSQL & ", [OperationStatusID] "
                sSQL = sSQL & ", [BlockText] "
                sSQL = sSQL & ", [OriginalProductID] "
                sSQL = sSQL & ", [WastagePercentApplied] "
                sSQL = sSQL & ", [MoveTo] "
                sSQL = sSQL & ", [DrawingReference] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .OperationNo
                sSQL = sSQL & ", " & .WorkCentreID
                sSQL = sSQL & ", " & _dbcConnector.Str2SQL(.OperationDesc)
                sSQL = sSQL & ", " & .SetupHours.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .FabricationHours.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .ActualSetupHours.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .ActualFabHours.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .JobID
                sSQL = sSQL & ", " & .BOMNodeID
                sSQL = sSQL & ", " & .ProductID
                sSQL = sSQL & ", " & .Quantity.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & _dbcConnector.Str2SQL(.ProductDesc)
                sSQL = sSQL & ", " & .RoutingOpID
                sSQL = sSQL & ", " & .ProcessUnitCost.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .ProcessTotalCost.ToString(CultureInfo.InvariantCulture)
                ' Only the date part is written, so any time of day on StartDate or EndDate is
                ' dropped. An unset date is passed to Date2SQL as the DateTime default.
                sSQL = sSQL & ", " & _dbcConnector.Date2SQL(.StartDate.Date)
                sSQL = sSQL & ", " & _dbcConnector.Date2SQL(.EndDate.Date)
                sSQL = sSQL & ", " & .ActualHours.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .OperationStatusID
                sSQL = sSQL & ", " & _dbcConnector.Str2SQL(.BlockText)
                sSQL = sSQL & ", " & .OriginalProductID
                sSQL = sSQL & ", " & .WastagePercentApplied.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & _dbcConnector.Str2SQL(.MoveTo)
                sSQL = sSQL & ", " & _dbcConnector.Str2SQL(.DrawingReference)
                sSQL = sSQL & " ) "
            End With
        Catch exError As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Overwrites every column except OriginalProductID and WastagePercentApplied for the row whose
    ''' ID matches. The entity should be fully loaded first, for example through
    ''' Populate_MFG_JobOperation, because unset fields are written with their default values.
    ''' Unlike the insert builder, this one does not default OriginalProductID.
    ''' </summary>
    Public Function GetSQL_Update_MFG_JobOperation(typMFG_JobOperation As LANTAVIA.Entities.cls_MFG_JobOperation) As String
        Dim sSQL As String = ""

        Try

            With typMFG_JobOperation
                sSQL = " UPDATE [MFG_JobOperation] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [OperationNo] = " & .OperationNo
                sSQL = sSQL & ", [WorkCentreID] = " & .WorkCentreID
                sSQL = sSQL & ", [OperationDesc] = " & _dbcConnector.Str2SQL(.OperationDesc)
                sSQL = sSQL & ", [SetupHours] = " & .SetupHours.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [FabricationHours] = " & .FabricationHours.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [ActualSetupHours] = " & .ActualSetupHours.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [ActualFabHours] = " & .ActualFabHours.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [JobID] = " & .JobID
                sSQL = sSQL & ", [BOMNodeID] = " & .BOMNodeID
                sSQL = sSQL & ", [ProductID] = " & .ProductID
                sSQL = sSQL & ", [Quantity] = " & .Quantity.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [ProductDesc] = " & _dbcConnector.Str2SQL(.ProductDesc)
                sSQL = sSQL & ", [RoutingOpID] = " & .RoutingOpID
                sSQL = sSQL & ", [ProcessUnitCost] = " & .ProcessUnitCost.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [ProcessTotalCost] = " & .ProcessTotalCost.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [StartDate] = " & _dbcConnector.Date2SQL(.StartDate.Date)
                sSQL = sSQL & ", [EndDate] = " & _dbcConnector.Date2SQL(.EndDate.Date)
                sSQL = sSQL & ", [ActualHours] = " & .ActualHours.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [OperationStatusID] = " & .OperationStatusID
                sSQL = sSQL & ", [BlockText] = " & _dbcConnector.Str2SQL(.BlockText)
                sSQL = sSQL & ", [MoveTo] = " & _dbcConnector.Str2SQL(.MoveTo)
                sSQL = sSQL & ", [DrawingReference] = " & _dbcConnector.Str2SQL(.DrawingReference)
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch exError As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Only the entity's ID is used. The other fields have no effect on which row is removed.
    ''' </summary>
    Public Function GetSQL_Delete_MFG_JobOperation(typMFG_JobOperation As LANTAVIA.Entities.cls_MFG_JobOperation) As String
        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [MFG_JobOperation] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typMFG_JobOperation.ID

        Catch exError As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Returns a SELECT over MFG_JobOperation with work-centre, product, routing and status details
    ''' joined in. sCondition is appended straight after the last join, so it must hold the full
    ''' clause, including the WHERE keyword. An empty condition selects every job operation.
    ''' </summary>
    Public Function GetSQL_MFG_JobOperation(Optional sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            'Start String
            sSQL = " SELECT "
            sSQL = sSQL & "  [MFG_JobOperation].[ID] "
            ' The cast makes OperationNo a decimal column, which is the column
            ' GetMFGJobOperationLines sorts the view on.
            sSQL = sSQL & ", CAST([MFG_JobOperation].[OperationNo] AS Decimal(18,6)) AS OperationNo "
            sSQL = sSQL & ", [MFG_JobOperation].[WorkCentreID] "
            sSQL = sSQL & ", [MFG_JobOperation].[OperationDesc] "
            sSQL = sSQL & ", [MFG_JobOperation].[SetupHours] "
            sSQL = sSQL & ", [MFG_JobOperation].[FabricationHours] "
            sSQL = sSQL & ", [MFG_JobOperation].[ActualSetupHours] "
            sSQL = sSQL & ", [MFG_JobOperation].[ActualFabHours] "
            sSQL = sSQL & ", [MFG_JobOperation].[JobID] "
            sSQL = sSQL & ", [MFG_JobOperation].[BOMNodeID] "
            sSQL = sSQL & ", [MFG_JobOperation].[ProductID] "
            sSQL = sSQL & ", [MFG_JobOperation].[Quantity] "
            sSQL = sSQL & ", [MFG_JobOperation].[ProductDesc] "
            sSQL = sSQL & ", [MFG_JobOperation].[RoutingOpID] "
            sSQL = sSQL & ", [MFG_JobOperation].[ProcessUnitCost] "
            sSQL = sSQL & ", [MFG_JobOperation].[ProcessTotalCost] "
            sSQL = sSQL & ", [MFG_JobOperation].[StartDate] "
            sSQL = sSQL & ", [MFG_JobOperation].[EndDate] "
            sSQL = sSQL & ", [MFG_JobOperation].[ActualHours] "
            sSQL = sSQL & ", [MFG_JobOperation].[OperationStatusID] "
            sSQL = sSQL & ", [MFG_JobOperation].[BlockText] "
            sSQL = sSQL & ", [MFG_JobOperation].[OriginalProductID] "
            sSQL = sSQL & ", [MFG_JobOperation].[WastagePercentApplied] "

            ' The table names passed here match the aliases joined below (Status and Status_ML,
            ' MFG_WorkCentre and its _ML table, Product and Product_ML). The last argument becomes
            ' the column name Populate_MFG_JobOperation reads.
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "Code", "Status", "Status_ML", "OperationStatusCode")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "Code", "MFG_WorkCentre", "MFG_WorkCentre_ML", "WorkCentreCode")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "Description", "MFG_WorkCentre", "MFG_WorkCentre_ML", "WorkCentreDesc")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "Code", "Product", "Product_ML", "ProductCode")
            ' Each ISNULL turns a missed LEFT JOIN into 0, so a job operation with no work centre,
            ' product or routing operation still yields numeric values here.
            sSQL = sSQL & ", isnull(Product.Wastage, 0) as ProductWastagePercent "
            sSQL = sSQL & ", ISNULL([MFG_WorkCentre].[DirectHour],0) AS WorkCentreDirectHour "
            sSQL = sSQL & ", ISNULL([MFG_WorkCentre].[OverheadPerc],0) AS WorkCentreOverhead "
            sSQL = sSQL & ", ISNULL([MFG_WorkCentre].[Offsite],0) AS Offsite "
            sSQL = sSQL & ", ISNULL([MFG_RoutingOperation].SetupHours,0) AS RoutSetupHours "
            sSQL = sSQL & ", ISNULL([MFG_RoutingOperation].FabricationHours,0) AS RoutFabHours "

            sSQL = sSQL & ", ISNULL([MFG_RoutingOperation].[Quantity],0) AS RoutQuantity"

            sSQL = sSQL & ", [MFG_JobOperation].[MoveTo] "
            sSQL = sSQL & ", [MFG_JobOperation].[DrawingReference] "
            sSQL = sSQL & " FROM [MFG_JobOperation] "
            sSQL = sSQL & " LEFT JOIN MFG_WorkCentre ON MFG_WorkCentre.ID = MFG_JobOperation.WorkCentreID "
            sSQL = sSQL & " LEFT JOIN MFG_WorkCentre_ML ON (MFG_WorkCentre_ML.WorkCentreID = MFG_WorkCentre.ID "
            ' The language filter sits inside the ON clause rather than in WHERE. A missing
            ' translation therefore leaves the multilingual columns null without dropping the
            ' operation row.
            sSQL = sSQL & " AND MFG_WorkCentre_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"
            sSQL = sSQL & " LEFT JOIN Product ON Product.ID = MFG_JobOperation.ProductID "
            sSQL = sSQL & " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = "
            sSQL = sSQL & _chlHandler.Language.CurrentLanguageID & ")"
            sSQL = sSQL & " LEFT JOIN MFG_RoutingOperation ON MFG_RoutingOperation.ID = MFG_JobOperation.RoutingOpID "
            sSQL = sSQL & " LEFT JOIN Param AS [Status] ON [MFG_JobOperation].[OperationStatusID] = Status.ID "
            sSQL = sSQL & " LEFT JOIN Param_ML AS [Status_ML] ON (Status_ML.ParamID = Status.ID AND Status_ML.LanguageID = "
            sSQL = sSQL & _chlHandler.Language.CurrentLanguageID & ")"

            sSQL = sSQL & sCondition

        Catch exError As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Loads one job's operations into a view sorted by OperationNo. It returns Nothing, after
    ''' reporting through Err_Handler, when the query gives no data or an exception occurs.
    ''' </summary>
    Public Function GetMFGJobOperationLines(lMFGJobID As Long) As DataView
        Dim SQL As String = ""
        Dim dtsView As DataSet
        Dim dtvView As DataView = Nothing

        Try

            ' The job ID is a Long concatenated without quotes. JobID is unqualified, but only
            ' MFG_JobOperation among the joined tables is referenced with that column here.
            SQL = GetSQL_MFG_JobOperation("WHERE JobID = " & lMFGJobID)

            dtsView = _dbcConnector.GetDataSet(SQL)

            If _dbcConnector.DatasetIsEmpty(dtsView) = True Then

                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _dbcConnector.GetErrorException, vbCritical)
            Else

                ' The defaults applied here are overridden just below for ID and OperationNo, so
                ' those two columns get no default value.
                gcmlFunction.SetDefault(dtsView)

                With dtsView.Tables(0)
                    .Columns("ID").DefaultValue = Nothing
                    .Columns("ID").AutoIncrement = True
                    ' Rows added to the table after loading get IDs counting up by 1 from the tick
                    ' count at load time. The ID column is also left with no default value.
                    .Columns("ID").AutoIncrementSeed = Now.Ticks
                    .Columns("ID").AutoIncrementStep = 1
                    .Columns("OperationNo").DefaultValue = Nothing
                End With

                dtvView = New DataView(dtsView.Tables(0))
                ' The sort means row indexes passed to Populate_MFG_JobOperation follow
                ' OperationNo order, not the order the database returned.
                dtvView.Sort = "OperationNo"
            End If

            Return dtvView
        Catch exError As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, vbCritical)
        End Try

        ' Reached only when an exception was caught, because the successful path returns inside
        ' the Try.
        Return Nothing

    End Function

End Class
