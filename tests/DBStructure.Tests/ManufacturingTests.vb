' Exercises the manufacturing data routines against a freshly started database: each test inserts
' the rows it needs through the client's connector or the helpers below, calls one routine the way
' its screen would, then reads tables back with plain SQL and compares them with worked figures.
' Bill, batch card and job trees are handed over with temporary IDs, so later assertions take IDs
' from the objects after the save. Several tests switch the thread to a German, comma-decimal
' culture around a save and restore it in Finally, checking that fractions survive. Tests read
' whole tables (counts, MAX(ID), unfiltered selects), so each expects to hold only its own rows.
Imports Client
Imports LANTAVIA.Entities

''' <summary>
''' Manufacturing on the stand-in, through the client's connection: a bill of materials
''' saved as its tree and read back with its sub-assemblies expanded, a batch card of a formula with
''' the card of its made ingredient, batch cards planned in their work centre's shifts, a production
''' line's schedule generated from its cycle, a job with its parts and operations, a formula's costs
''' and a product's lab tests and QA property values.
''' </summary>
Public Class ManufacturingTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so this runs before each one. The
    ''' whole-table reads below count on it giving each test its own database.
    ''' </summary>
    Public Sub New()
        StartWithNewDatabase("ManufacturingTest")
    End Sub

    ''' <summary>A product as the product screen leaves it; bMake marks one that is made here.</summary>
    Private Shared Function AddProduct(ByVal sCode As String, ByVal bMake As Boolean) As Long
        With gtypConnection.dbcConnector
            ' The code doubles as the long description, and MakeItem is stored as 1 or 0. The ID
            ' comes from Identity straight after the insert, so no other statement may run on the
            ' connector between the two.
            Assert.True(.ExecSQL("INSERT INTO [Product] ([Code], [LongDescription], [MakeItem]) VALUES (@Code, @Code, @MakeItem)", New Hashtable From {{"@Code", sCode}, {"@MakeItem", If(bMake, 1, 0)}}))
            Return .Identity
        End With
    End Function

    ''' <summary>A new process line as the BOM screen's tree hands it over: ID a temporary number.</summary>
    Private Shared Function NewProcess(ByVal lTempID As Long, ByVal lParentID As Long, ByVal lProductID As Long, ByVal decQty As Decimal, Optional ByVal lOtherBOMID As Long = 0) As cls_MFG_BOMProcess
        ' TopLevel is 1 only when the parent is 0. SortingPosition copies the temporary ID, so
        ' lines keep the order given. ParentID names another line's temporary ID, and OtherBOMID,
        ' when set, links a sub-assembly's own BOM. _IsNew marks the line for insertion.
        Return New cls_MFG_BOMProcess With {.ID = lTempID, .ParentID = lParentID, .TopLevel = If(lParentID = 0, 1, 0), .SortingPosition = lTempID,
                                            .ProductID = lProductID, .Quantity = decQty, .OtherBOMID = lOtherBOMID, ._IsNew = True}
    End Function

    <Fact>
    Public Sub BillOfMaterials_SavesItsTree_AndReadsBackWithSubAssembliesScaled()
        ' Chair and frame are made items. Leg, screw and seat are bought in.
        Dim lChair As Long = AddProduct("CHAIR", True)
        Dim lFrame As Long = AddProduct("FRAME", True)
        Dim lLeg As Long = AddProduct("LEG", False)
        Dim lScrew As Long = AddProduct("SCREW", False)
        Dim lSeat As Long = AddProduct("SEAT", False)

        ' The frame: four legs under its top line, and eight screws hung on the top line by -1.
        Dim typFrame As New cls_MFG_BOM With {.Name = "FRAME", .ProductID = lFrame, .DefaultEntry = 1,
            .Processes = {NewProcess(1, 0, lFrame, 1), NewProcess(2, 1, lLeg, 4), NewProcess(3, -1, lScrew, 8)}}
        ' The lines go in with temporary IDs 1 to 3. The screw's parent is -1 rather than a real
        ' line.
        Assert.True(DBStructure.clsBOM.InsertMFG_BOM(typFrame, gtypConnection))
        ' Read after the save. The assertion below expects the leg's parent 1 and the screw's -1
        ' both to end up as this saved ID of the top line.
        Dim lFrameTop As Long = typFrame.Processes(0).ID
        Dim dtsFrame As DataSet = gtypConnection.dbcConnector.GetDataSet("SELECT [ProductID], [ParentID] FROM [MFG_BOMProcess] WHERE [BOMID] = @BOMID ORDER BY [SortingPosition]", "Table", New Hashtable From {{"@BOMID", typFrame.ID}})
        ' Rows come back in sorting order: top line with parent 0, then leg and screw, both under
        ' the top line.
        Assert.Equal({"0", lFrameTop.ToString, lFrameTop.ToString}, dtsFrame.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("ParentID").ToString))

        ' The chair: two frames (the frame's BOM nested in) and a seat.
        Dim typChair As New cls_MFG_BOM With {.Name = "CHAIR", .ProductID = lChair, .DefaultEntry = 1,
            .Processes = {NewProcess(1, 0, lChair, 1), NewProcess(2, 1, lFrame, 2, typFrame.ID), NewProcess(3, 1, lSeat, 1)}}
        ' The frame line carries the frame BOM's ID as OtherBOMID, so the chair's tree can expand
        ' it.
        Assert.True(DBStructure.clsBOM.InsertMFG_BOM(typChair, gtypConnection))

        ' The MAX(ID) filter picks the last BOM inserted, the chair's.
        Dim typRead As cls_MFG_BOM = DBStructure.clsBOM.GetMFG_BOM(" WHERE [ID] = (SELECT MAX([ID]) FROM [MFG_BOM])", False, gtypConnection)
        ' First BOM of its product, so version 1.
        Assert.Equal(1, typRead.Version)
        ' The frame's nested lines (leg, screw) come straight after the frame line and before the
        ' seat.
        Assert.Equal({lChair, lFrame, lLeg, lScrew, lSeat}, typRead.Processes.Select(Function(p) p.ProductID))
        ' Quantities are scaled through the nesting: 2 frames per chair, so legs 4 × 2 = 8 and
        ' screws 8 × 2 = 16, while chair, frame and seat keep 1, 2 and 1.
        Assert.Equal({1D, 2D, 8D, 16D, 1D}, typRead.Processes.Select(Function(p) p.SOHQuantity))

        ' A second frame BOM as default: the next version, and the first is no longer the default.
        Dim typFrame2 As New cls_MFG_BOM With {.Name = "FRAME", .ProductID = lFrame, .DefaultEntry = 1, .Processes = {NewProcess(1, 0, lFrame, 1)}}
        ' A second default BOM for the same product.
        Assert.True(DBStructure.clsBOM.InsertMFG_BOM(typFrame2, gtypConnection))
        ' Being the product's second BOM, it gets version 2.
        Assert.Equal(2, DBStructure.clsBOM.GetBOMHeader(typFrame2.ID, gtypConnection).Version)
        ' Saving a new default clears DefaultEntry on the older BOM of the product.
        Assert.Equal(0, DBStructure.clsBOM.GetBOMHeader(typFrame.ID, gtypConnection).DefaultEntry)
        ' The default lookup by product now gives the newer BOM.
        Assert.Equal(typFrame2.ID, DBStructure.clsBOM.GetDefaultBOMID(lFrame, gtypConnection))
    End Sub

    ''' <summary>A formula line as the formula screen saves it (clsFormulaLine's own insert).</summary>
    Private Shared Sub AddFormulaLine(ByVal lFormulaID As Long, ByVal iPosition As Integer, ByVal lProductID As Long, ByVal decQty As Decimal, ByVal lUOMID As Long, Optional ByVal lOtherFormulaID As Long = 0)
        ' OtherFormulaID, when set, names the formula that makes this ingredient; 0 means the
        ' ingredient is not made here.
        Dim typLine As New cls_VALLATRO_FormulaLine With {.FormulaID = lFormulaID, .SortingPosition = iPosition, .ProductID = lProductID, .Quantity = decQty, .UOMID = lUOMID, .OtherFormulaID = lOtherFormulaID}
        ' The formula line class only builds the insert SQL; the connector runs it.
        Assert.True(gtypConnection.dbcConnector.ExecSQL(DBStructure.clsFormulaLine.GetSQL_Insert_VALLATRO_FormulaLine(typLine, gtypConnection)))
    End Sub

    <Fact>
    Public Sub BatchCard_OfAFormula_MakesTheCardOfItsMadeIngredient_WithScaledLines()
        With gtypConnection.dbcConnector
            ' Kilograms as a unit-of-measure parameter, used by every formula, line and card
            ' below.
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('UNIT_OF_MEASURE', 'KG', 'Kilogram')"))
            Dim lKG As Long = .Identity
            Dim lPaint As Long = AddProduct("PAINT", True)
            Dim lBase As Long = AddProduct("BASE", True)
            Dim lPigment As Long = AddProduct("PIGMENT", False)
            Dim lResin As Long = AddProduct("RESIN", False)
            Dim lSolvent As Long = AddProduct("SOLVENT", False)
            For Each lProduct As Long In {lPaint, lBase, lPigment, lResin, lSolvent}
                ' Each product gets a kilogram alternate unit with conversion 1, so quantities
                ' pass between product and formula units unchanged.
                Assert.True(.ExecSQL("INSERT INTO [ProdAltUOM] ([ProductID], [UOMID], [ConversionQty]) VALUES (@ProductID, @UOMID, 1)", New Hashtable From {{"@ProductID", lProduct}, {"@UOMID", lKG}}))
            Next
            ' The mixer is the base formula's default work centre below.
            Assert.True(.ExecSQL("INSERT INTO [MFG_WorkCentre] ([Code], [Description]) VALUES ('MIX', 'Mixer')"))
            Dim lMixer As Long = .Identity

            ' The base: 10 kg of 6 resin and 4 solvent, the resin with 10% wastage; made on the mixer.
            Assert.True(.ExecSQL("INSERT INTO [VALLATRO_Formula] ([Code], [Description], [BaseQty], [UOMID]) VALUES ('BASE', 'Base', 10, @UOMID)", New Hashtable From {{"@UOMID", lKG}}))
            ' The base formula: 10 kg yields 6 resin and 4 solvent.
            Dim lBaseFormula As Long = .Identity
            AddFormulaLine(lBaseFormula, 1, lResin, 6, lKG)
            AddFormulaLine(lBaseFormula, 2, lSolvent, 4, lKG)
            ' Wastage is keyed by formula, finished product and ingredient. Here it applies only
            ' to resin in the base's own formula.
            Assert.True(.ExecSQL("INSERT INTO [VALLATRO_Wastage] ([FormulaID], [FinishedProductID], [ProductID], [Wastage]) VALUES (@FormulaID, @Base, @Resin, 10)", New Hashtable From {{"@FormulaID", lBaseFormula}, {"@Base", lBase}, {"@Resin", lResin}}))
            ' The base formula's default work centre, with capacity in kilograms; the later update
            ' sets its batch limits.
            Assert.True(.ExecSQL("INSERT INTO [VALLATRO_FMWorkCentre] ([FormulaID], [WorkCentreID], [CapacityUOMID], [IsDefault]) VALUES (@FormulaID, @WorkCentreID, @UOMID, 1)", New Hashtable From {{"@FormulaID", lBaseFormula}, {"@WorkCentreID", lMixer}, {"@UOMID", lKG}}))
            ' A default procedure, issue 1, for the base formula.
            Assert.True(.ExecSQL("INSERT INTO [VALLATRO_Procedure] ([FormulaID], [DefaultEntry], [IssueNo], [WarehouseID]) VALUES (@FormulaID, 1, 1, 5)", New Hashtable From {{"@FormulaID", lBaseFormula}}))

            ' The paint: 100 kg of 40 base (made by its formula) and 60 pigment.
            Assert.True(.ExecSQL("INSERT INTO [VALLATRO_Formula] ([Code], [Description], [BaseQty], [UOMID]) VALUES ('PAINT', 'Paint', 100, @UOMID)", New Hashtable From {{"@UOMID", lKG}}))
            Dim lPaintFormula As Long = .Identity
            ' The base line carries the base formula's ID, which makes it a made ingredient that
            ' can get a card of its own.
            AddFormulaLine(lPaintFormula, 1, lBase, 40, lKG, lBaseFormula)
            AddFormulaLine(lPaintFormula, 2, lPigment, 60, lKG)

            ' A card for 200 kg of paint, its lines from the formula, and the cards below it made too.
            Dim typCard As New cls_VALLATRO_BatchCard With {.BatchNumber = "B100", .FormulaID = lPaintFormula, .ProductID = lPaint, .Quantity = 200, .FormulaQty = 200, .UOMID = lKG,
                                                            .WarehouseID = 5, .ScheduledDate = Today, ._CreateSubBatches = True, ._CreateAllLevels = True}
            ' The formula goes onto the card before the parts list is built from it.
            typCard.Formula = DBStructure.clsFormula.GetVALLATRO_Formula(lPaintFormula, gtypConnection, True, False)
            ' A fresh view to be filled with the card's parts.
            Dim dtvParts As DataView = DBStructure.clsBatchCardLine.InitialisePartsDataview(gtypConnection)
            ' Parts are scaled to FormulaQty 200 against the formula's base of 100, a factor of 2.
            DBStructure.clsBatchCard.GetPartsList(typCard, Nothing, dtvParts, typCard.FormulaQty, Nothing, gtypConnection, False, False, Nothing)
            ' Each row of the filled view becomes one card line, in view order.
            typCard.BatchLines = Enumerable.Range(0, dtvParts.Count).Select(Function(i) DBStructure.clsBatchCardLine.Populate_VALLATRO_BatchCardLine(dtvParts, gtypConnection, i)).ToArray
            ' _CreateSubBatches and _CreateAllLevels let the insert also make cards for made
            ' ingredients at every level, with this card as the top.
            Assert.True(DBStructure.clsBatchCard.InsertVALLATRO_BatchCard(typCard, Nothing, gtypConnection, False, False, bMakeThisTheTop:=True))

            Dim dtsCards As DataSet = .GetDataSet("SELECT [ID], [BatchNumber] FROM [VALLATRO_BatchCard] ORDER BY [ID]")
            ' The sub card's number is the parent's with "-1" appended.
            Assert.Equal({"B100", "B100-1"}, dtsCards.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("BatchNumber").ToString))
            Dim typSub As cls_VALLATRO_BatchCard = DBStructure.clsBatchCard.GetVALLATRO_BatchCard(CLng(dtsCards.Tables(0).Rows(1)("ID")), gtypConnection)
            ' Both the parent and the topmost card of the sub card are the paint card.
            Assert.Equal({lBase, lBaseFormula, typCard.ID, typCard.ID}, {typSub.ProductID, typSub.FormulaID, typSub.ParentBatchCardID, typSub.TopMostBatchCardID})
            ' 200 kg of paint needs 40 × 2 = 80 kg of base, and that becomes the sub card's
            ' quantity.
            Assert.Equal(80D, typSub.FormulaQty)

            Dim sLines As String = "SELECT [ProductID], [StdQuantity] FROM [VALLATRO_BatchCardLine] WHERE [BatchCardID] = @BatchCardID ORDER BY [ID]"
            ' The paint card's lines: base 40 × 2 = 80 and pigment 60 × 2 = 120.
            Assert.Equal({lBase & "=80", lPigment & "=120"}, .GetDataSet(sLines, "Table", New Hashtable From {{"@BatchCardID", typCard.ID}}).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString & "=" & CDec(r(1)).ToString("0.###")))
            ' The base card scales by 80 / 10 = 8: resin 6 × 8 = 48 plus 10% wastage gives 52.8,
            ' and solvent 4 × 8 = 32 with no wastage.
            Assert.Equal({lResin & "=52.8", lSolvent & "=32"}, .GetDataSet(sLines, "Table", New Hashtable From {{"@BatchCardID", typSub.ID}}).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString & "=" & CDec(r(1)).ToString("0.###")))

            ' The mixer set to make only full batches of 100 kg: the 60 kg of base a card for 150 kg of paint needs is one batch.
            Assert.True(.ExecSQL("UPDATE [VALLATRO_FMWorkCentre] SET [MinQuantity] = 100, [MaxQuantity] = 100"))
            ' 150 kg of paint needs 40 × 1.5 = 60 kg of base. That is under the 100 kg minimum and
            ' within the maximum, so one batch.
            Dim typCard2 As New cls_VALLATRO_BatchCard With {.BatchNumber = "B200", .FormulaID = lPaintFormula, .ProductID = lPaint, .Quantity = 150, .FormulaQty = 150, .UOMID = lKG,
                                                             .WarehouseID = 5, .ScheduledDate = Today, ._CreateSubBatches = True, ._CreateAllLevels = True, .Formula = typCard.Formula}
            ' A new view, so the first card's parts don't carry over.
            dtvParts = DBStructure.clsBatchCardLine.InitialisePartsDataview(gtypConnection)
            DBStructure.clsBatchCard.GetPartsList(typCard2, Nothing, dtvParts, typCard2.FormulaQty, Nothing, gtypConnection, False, False, Nothing)
            typCard2.BatchLines = Enumerable.Range(0, dtvParts.Count).Select(Function(i) DBStructure.clsBatchCardLine.Populate_VALLATRO_BatchCardLine(dtvParts, gtypConnection, i)).ToArray
            Assert.True(DBStructure.clsBatchCard.InsertVALLATRO_BatchCard(typCard2, Nothing, gtypConnection, False, False, bMakeThisTheTop:=True))
            ' Only one sub card is expected under the second card.
            Assert.Equal({"B200-1"}, ReadLines("SELECT [BatchNumber] FROM [VALLATRO_BatchCard] WHERE [ParentBatchCardID] = @ID", , New Hashtable From {{"@ID", typCard2.ID}}))
        End With
    End Sub

    <Fact>
    Public Sub BatchPlanning_PlacesTheCardsInTheWorkCentresPreferredShift_OneAfterTheOther()
        With gtypConnection.dbcConnector
            ' Paint is mixed at 50 kg an hour on the mixer, whose preferred shift is the day shift (06:00 to 14:00, Monday to Friday).
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('UNIT_OF_MEASURE', 'KG', 'Kilogram')"))
            ' The same kilogram unit and paint product as the batch card test, set up again in
            ' this test's own database.
            Dim lKG As Long = .Identity
            Dim lPaint As Long = AddProduct("PAINT", True)
            Assert.True(.ExecSQL("INSERT INTO [MFG_WorkCentre] ([Code], [Description]) VALUES ('MIX', 'Mixer')"))
            Dim lMixer As Long = .Identity
            ' The shift runs from 06:00 to 14:00 on weekdays, 8 hours.
            Assert.True(.ExecSQL("INSERT INTO [Shift] ([Code], [Name], [StartTime], [EndTime], [OverallHours], [Monday], [Tuesday], [Wednesday], [Thursday], [Friday]) VALUES ('DAY', 'Day', @Six, @Two, 8, 1, 1, 1, 1, 1)",
                                 New Hashtable From {{"@Six", New Date(1900, 1, 1, 6, 0, 0)}, {"@Two", New Date(1900, 1, 1, 14, 0, 0)}}))
            ' The shift's ID is read from Identity inside the parameter table, straight after the
            ' shift insert. Preference 1 makes it the mixer's preferred shift.
            Assert.True(.ExecSQL("INSERT INTO [MFG_WorkCentreShift] ([WorkCentreID], [ShiftID], [Preference]) VALUES (@WorkCentreID, @ShiftID, 1)", New Hashtable From {{"@WorkCentreID", lMixer}, {"@ShiftID", .Identity}}))
            Assert.True(.ExecSQL("INSERT INTO [VALLATRO_Formula] ([Code], [Description], [BaseQty], [UOMID]) VALUES ('PAINT', 'Paint', 100, @UOMID)", New Hashtable From {{"@UOMID", lKG}}))
            Dim lFormula As Long = .Identity
            Assert.True(.ExecSQL("INSERT INTO [VALLATRO_FMWorkCentre] ([FormulaID], [WorkCentreID], [CapacityUOMID], [IsDefault]) VALUES (@FormulaID, @WorkCentreID, @UOMID, 1)", New Hashtable From {{"@FormulaID", lFormula}, {"@WorkCentreID", lMixer}, {"@UOMID", lKG}}))
            ' Cards refer to this formula-to-work-centre link by ID.
            Dim lFMWorkCentre As Long = .Identity
            Assert.True(.ExecSQL("INSERT INTO [VALLATRO_Procedure] ([FormulaID], [DefaultEntry], [IssueNo], [WarehouseID]) VALUES (@FormulaID, 1, 1, 5)", New Hashtable From {{"@FormulaID", lFormula}}))
            ' Both the card and the finished-product rate below refer to the procedure's ID.
            Dim lProcedure As Long = .Identity
            ' The procedure turns out 50 kg of paint an hour, so a card's hours are its quantity
            ' divided by 50.
            Assert.True(.ExecSQL("INSERT INTO [VALLATRO_ProcedureFinProduct] ([ProcedureID], [ProductID], [UnitsPerHour]) VALUES (@ProcedureID, @ProductID, 50)", New Hashtable From {{"@ProcedureID", lProcedure}, {"@ProductID", lPaint}}))

            ' Two cards, of 200 and 300 kg, each planned from Monday morning as the planning screen plans one.
            Dim lCards As New List(Of Long)
            ' The cards are inserted and planned one at a time, so the second is planned with the
            ' first already booked.
            For Each decQty As Decimal In {200D, 300D}
                Dim typCard As New cls_VALLATRO_BatchCard With {.BatchNumber = "B" & decQty, .FormulaID = lFormula, .ProductID = lPaint, .Quantity = decQty, .FormulaQty = decQty, .UOMID = lKG,
                                                                .WarehouseID = 5, .ScheduledDate = New Date(2026, 3, 2), .ProcedureID = lProcedure, .FMWorkCentreID = lFMWorkCentre, .BatchLines = {}}
                ' The cards have no lines; planning uses only the quantity, the procedure and the
                ' work centre.
                Assert.True(DBStructure.clsBatchCard.InsertVALLATRO_BatchCard(typCard, Nothing, gtypConnection, False, False, bMakeThisTheTop:=True))
                ' Each card is planned from 06:00 on the shift's first day, leaving plans already
                ' made in place.
                Dim objPlanning As New DBStructure.clsBatchPlanning(eBatchSchedulingContents.BatchSchedule, eBatchSchedulingType.PlanOverManyDaysLeaveCurrent, gtypConnection) With {.BatchCardID = typCard.ID, .DatePossibleStart = New Date(2026, 3, 2, 6, 0, 0)}
                ' If planning fails, the errors it gathered become the assertion's message.
                Assert.True(objPlanning.FindBatchSchedule(gtypConnection), String.Join("", objPlanning.ErrorsEncountered.ToArray))
                lCards.Add(typCard.ID)
            Next

            ' The first takes four hours of Monday's shift; the second the four hours left and two of Tuesday's.
            Dim fnPlans = Function(lCardID As Long) DBStructure.clsBatchCardPlan.GetVALLATRO_BatchCardPlans(lCardID, gtypConnection).Select(Function(p) p.BatchDateTime.ToString("d/M HH:mm") & " " & p.ShiftStartDate.ToString("d/M HH:mm") & " " & p.DurationHours.ToString("0.##") & " " & p.Quantity.ToString("0.##"))
            ' 200 kg at 50 kg an hour takes 4 hours, from 06:00 to 10:00 of the first day's shift.
            Assert.Equal({"2/3 06:00 2/3 06:00 4 200"}, fnPlans(lCards(0)))
            ' 300 kg needs 6 hours. The 4 hours left on the first day (10:00 to 14:00) take 200
            ' kg, and 2 hours from 06:00 the next day take the other 100 kg.
            Assert.Equal({"2/3 10:00 2/3 06:00 4 200", "3/3 06:00 3/3 06:00 2 100"}, fnPlans(lCards(1)))
        End With
    End Sub

    <Fact>
    Public Sub ProductionScheduleCalendar_MarksEachActiveBatchPlanningUnavailableDay_AsAHoliday()
        ' A holiday for batch planning and a depot's day off for deliveries, as stored.
        For Each typDay In {(dteDay:=New Date(2026, 4, 6), eType:=LANTAVIA.Enums.e_UnavailableDateType.VALLATRO, sReason:="Easter Monday"),
                            (dteDay:=New Date(2026, 4, 7), eType:=LANTAVIA.Enums.e_UnavailableDateType.TMS, sReason:="Depot closed")}
            ' Both days are active; only their types differ.
            Insert("INSERT INTO [UnavailableDates] ([DateDayUnavail], [TypeID], [Active], [ReasonDesc]) VALUES (@Day, @Type, 1, @Reason)",
                   New Hashtable From {{"@Day", typDay.dteDay}, {"@Type", CInt(typDay.eType)}, {"@Reason", typDay.sReason}})
        Next
        ' The calendar control to be filled.
        Dim xtraCalendar As New DevExpress.XtraScheduler.SchedulerControl
        Using frmHost As New Form
            ' The calendar class needs a host form and is handed new, empty storage and load
            ' criteria.
            Assert.True(New DBStructure.clsProdScheduleCalendar(frmHost, gtypConnection).InitialiseCalendar(xtraCalendar, New DevExpress.XtraScheduler.SchedulerStorage, New DBStructure.GanttDataLoadCriteria))
        End Using
        ' Only the batch-planning day becomes a holiday, shown with its reason; the
        ' deliveries-type day is left out.
        Assert.Equal({"6/4 Easter Monday"}, xtraCalendar.WorkDays.OfType(Of DevExpress.XtraScheduler.Holiday).Select(Function(typHoliday) typHoliday.Date.ToString("d/M") & " " & typHoliday.DisplayName))
    End Sub

    ''' <summary>
    ''' A production line as its screens leave it, with the first stage and the VIN prefix: its year
    ''' from the first of January, iDays days from dteStart (two a day, the third unavailable), two
    ''' stages on the line, and a cycle of three vans and a ute. Gives the IDs of line, stage, van, ute.
    ''' </summary>
    Private Shared Function AddProductionLine(ByVal dteStart As Date, ByVal iDays As Integer) As Long()
        ' The parameter rows give the line, its stages and the VIN prefix, all by Identity.
        With gtypConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('MFG_PRODUCTION_LINE', 'LINE1', 'Line 1')"))
            Dim lLine As Long = .Identity
            ' FlagField1 = 1 marks this stage. The schedule tests expect every generated unit to
            ' carry it as its status.
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1]) VALUES ('MFG_PRODUCTION_STAGE', 'ONLINE', 'On line', 1)"))
            Dim lStage As Long = .Identity
            ' NumField1 = 100 is where the VIN numbers start in the first schedule test.
            ' DateField1 falls a year before the start.
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [DateField1]) VALUES ('VIN_PREFIX', 'VIN', 'VIN prefix', 100, 0, @From)", New Hashtable From {{"@From", dteStart.AddYears(-1)}}))
            Dim lVan As Long = AddProduct("VAN", True)
            Dim lUte As Long = AddProduct("UTE", True)

            ' A production year covering the whole calendar year, so the start day falls inside
            ' it.
            Assert.True(.ExecSQL("INSERT INTO [MFG_ProductionLineYear] ([ProductionLineID], [Name], [StartDate], [EndDate]) VALUES (@Line, '2026', @Start, @End)", New Hashtable From {{"@Line", lLine}, {"@Start", New Date(2026, 1, 1)}, {"@End", New Date(2026, 12, 31)}}))
            Dim lYear As Long = .Identity
            ' One calendar period for the whole year: 2 units and 2 stages a day by default.
            Assert.True(.ExecSQL("INSERT INTO [MFG_ProductionLineCalendar] ([ProductionLineYearID], [PeriodStartDate], [PeriodEndDate], [DefaultDailyQty], [DefaultDailyStages]) VALUES (@Year, @Start, @End, 2, 2)", New Hashtable From {{"@Year", lYear}, {"@Start", New Date(2026, 1, 1)}, {"@End", New Date(2026, 12, 31)}}))
            ' One day row for each of iDays days from dteStart. The third day (index 2) is
            ' unavailable with a quantity of 0.
            For iDay As Integer = 0 To iDays - 1
                Assert.True(.ExecSQL("INSERT INTO [MFG_ProductionLineDay] ([ProductionLineYearID], [DayDate], [UnAvailableStatusID], [DefaultDailyQty]) VALUES (@Year, @Day, @Unavailable, @Qty)",
                                     New Hashtable From {{"@Year", lYear}, {"@Day", dteStart.AddDays(iDay)}, {"@Unavailable", If(iDay = 2, 1, 0)}, {"@Qty", If(iDay = 2, 0, 2)}}))
            Next

            ' The cycle is linked to the line; the cycle's Identity is read inside the next
            ' insert's parameters.
            Assert.True(.ExecSQL("INSERT INTO [MFG_ProductionLineCycle] ([ProductLineID]) VALUES (@Line)", New Hashtable From {{"@Line", lLine}}))
            ' One cycle line of 4 units at position 1.
            Assert.True(.ExecSQL("INSERT INTO [MFG_ProductionLineCycleLines] ([ProductLineCycleID], [ProductionLineID], [Position], [Qty]) VALUES (@Cycle, @Line, 1, 4)", New Hashtable From {{"@Cycle", .Identity}, {"@Line", lLine}}))
            Dim lCycleLine As Long = .Identity
            ' A two-row insert splits the cycle line's 4 units into 3 vans then 1 ute.
            Assert.True(.ExecSQL("INSERT INTO [MFG_ProductionLineCycleVariant] ([ProductLineCycleLineID], [ProductID], [Position], [Qty]) VALUES (@CycleLine, @Van, 1, 3), (@CycleLine, @Ute, 2, 1)", New Hashtable From {{"@CycleLine", lCycleLine}, {"@Van", lVan}, {"@Ute", lUte}}))
            ' Callers index the result as 0 line, 1 stage, 2 van, 3 ute.
            Return {lLine, lStage, lVan, lUte}
        End With
    End Function

    <Fact>
    Public Sub ProductionSchedule_FillsTheLinesDaysWithTheCycle_AndSkipsUnavailableDays()
        Dim lIDs() As Long = AddProductionLine(New Date(2026, 3, 2), 5)
        ' The schedule for the one line, generated from the first day.
        Assert.True(New DBStructure.clsMFG_ProductionSchedule().Generate_ProductionSchedule(gtypConnection, lIDs(0), New Date(2026, 3, 2)))

        Dim dtsSchedule As DataSet = gtypConnection.dbcConnector.GetDataSet("SELECT [ProductID], [OnLineDate], [OnLineSequence], [OffLineDate], [StatusID], [RunNumber], [VIN] FROM [MFG_ProductionSchedule] ORDER BY [ID]")
        ' The cycle's 4 units fill two a day: three vans then the ute, numbered 1 and 2 within
        ' each day. The first day's units go off line the next day. The second day's skip the
        ' unavailable third day and go off on the fourth.
        Assert.Equal({lIDs(2) & " 2/3 1 3/3", lIDs(2) & " 2/3 2 3/3", lIDs(2) & " 3/3 1 5/3", lIDs(3) & " 3/3 2 5/3"},
                     dtsSchedule.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("ProductID").ToString & " " & CDate(r("OnLineDate")).ToString("d/M") & " " & r("OnLineSequence").ToString & " " & CDate(r("OffLineDate")).ToString("d/M")))
        ' Every unit starts at the stage flagged in the setup.
        Assert.Equal({lIDs(1)}, dtsSchedule.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("StatusID"))).Distinct)
        ' All units of one generation share a single run number.
        Assert.Equal(1, dtsSchedule.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("RunNumber").ToString).Distinct.Count)
        ' VINs are the prefix code and a six-digit number counted up from 100, one per unit in ID
        ' order.
        Assert.Equal({"VIN000100", "VIN000101", "VIN000102", "VIN000103"}, dtsSchedule.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("VIN").ToString))
    End Sub

    <Fact>
    Public Sub ProductionSchedule_AUnitWhoseStagesEndOnItsOnLineDay_GoesOffLineThatDay()
        Dim lIDs() As Long = AddProductionLine(New Date(2026, 3, 2), 5)
        ' Three a day: the two units after a day's first cover the line's two stages.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("UPDATE [MFG_ProductionLineDay] SET [DefaultDailyQty] = 3 WHERE [DefaultDailyQty] = 2"))
        ' With three a day, the 4-unit cycle takes three units on the first day and one on the
        ' second.
        Assert.True(New DBStructure.clsMFG_ProductionSchedule().Generate_ProductionSchedule(gtypConnection, lIDs(0), New Date(2026, 3, 2)))
        Dim dtsDays As DataSet = gtypConnection.dbcConnector.GetDataSet("SELECT [OnLineDate], [OnLineSequence], [OffLineDate] FROM [MFG_ProductionSchedule] ORDER BY [ID]")
        ' The first unit of a day goes off line that same day and the next two the following day.
        ' The second day's only unit also goes off that day.
        Assert.Equal({"2/3 1 2/3", "2/3 2 3/3", "2/3 3 3/3", "3/3 1 3/3"}, dtsDays.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Format("{0:d/M} {1} {2:d/M}", r(0), r(1), r(2))))
    End Sub

    <Fact>
    Public Sub ProductionSchedule_RunAgainFromTheSameStart_BooksOnlyTheDaysCapacityLeft()
        ' Ten days give room for two full cycles.
        Dim lIDs() As Long = AddProductionLine(New Date(2026, 3, 2), 10)
        ' The history is read once before the runs, as the check after them expects it empty.
        gchlHandler.GetMessageHistory()
        ' The first run books 2 units on each of the first two days.
        Assert.True(New DBStructure.clsMFG_ProductionSchedule().Generate_ProductionSchedule(gtypConnection, lIDs(0), New Date(2026, 3, 2)))
        ' The same start again: the days already full are passed over.
        Assert.True(New DBStructure.clsMFG_ProductionSchedule().Generate_ProductionSchedule(gtypConnection, lIDs(0), New Date(2026, 3, 2)))
        ' Neither run left a message.
        Assert.Equal("", gchlHandler.GetMessageHistory())
        ' Each day's units already scheduled are counted, so the second cycle takes the next days with room.
        Dim dtsDays As DataSet = gtypConnection.dbcConnector.GetDataSet("SELECT [OnLineDate], [OnLineSequence] FROM [MFG_ProductionSchedule] ORDER BY [ID]")
        ' The second cycle takes the fourth and fifth days, passing over the full first two and
        ' the unavailable third.
        Assert.Equal({"2/3 1", "2/3 2", "3/3 1", "3/3 2", "5/3 1", "5/3 2", "6/3 1", "6/3 2"}, dtsDays.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDate(r(0)).ToString("d/M") & " " & r(1).ToString))
    End Sub

    <Fact>
    Public Sub ProductionSchedule_OfALineWithNoCalendar_IsRefusedWithTheMessagesText()
        ' A line with no production year or days.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('MFG_PRODUCTION_LINE', 'LINE2', 'Line 2')"))
        Dim lLine As Long = gtypConnection.dbcConnector.Identity
        gchlHandler.GetMessageHistory()
        ' Generation is refused for this line.
        Assert.False(New DBStructure.clsMFG_ProductionSchedule().Generate_ProductionSchedule(gtypConnection, lLine, New Date(2026, 3, 2)))
        ' The message names the line's code and the start day.
        Assert.Equal("Production line LINE2 has no calendar days from 02/03/26: set up its production year and days first.", gchlHandler.GetMessageHistory().Trim)
    End Sub

    <Fact>
    Public Sub ProductionSchedule_OfAllLines_SchedulesTheLineWithACalendar_AndPassesOverOneWithout()
        Dim lIDs() As Long = AddProductionLine(New Date(2026, 3, 2), 5)
        ' A second line, after the first in code order, whose production year is not set up yet.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('MFG_PRODUCTION_LINE', 'LINE2', 'Line 2')"))
        ' Line ID 0 takes every line, in code order. The line without a calendar is passed over,
        ' and the run still succeeds.
        Assert.True(New DBStructure.clsMFG_ProductionSchedule().Generate_ProductionSchedule(gtypConnection, 0, New Date(2026, 3, 2)))
        ' Only the first line's 4 units are scheduled.
        Assert.Equal({lIDs(0), lIDs(0), lIDs(0), lIDs(0)}, gtypConnection.dbcConnector.GetDataSet("SELECT [ProductionLineID] FROM [MFG_ProductionSchedule] ORDER BY [ID]").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0))))
    End Sub

    <Fact>
    Public Sub Job_OfABillOfMaterials_SavesItsPartsAndOperations_WithAJobForItsMadeSubAssembly()
        With gtypConnection.dbcConnector
            Assert.True(.ExecSQL("INSERT INTO [MFG_WorkCentre] ([Code], [Description]) VALUES ('ASSY', 'Assembly')"))
            Dim lAssembly As Long = .Identity
            Dim lChair As Long = AddProduct("CHAIR", True)
            Dim lFrame As Long = AddProduct("FRAME", True)
            Dim lLeg As Long = AddProduct("LEG", False)
            Dim lSeat As Long = AddProduct("SEAT", False)
            ' The seat's BOM is saved first, so the frame's rows are not numbered as their positions.
            Assert.True(DBStructure.clsBOM.InsertMFG_BOM(New cls_MFG_BOM With {.Name = "SEAT", .ProductID = lSeat, .Processes = {NewProcess(1, 0, lSeat, 1)}}, gtypConnection))
            Dim typFrame As New cls_MFG_BOM With {.Name = "FRAME", .ProductID = lFrame, .DefaultEntry = 1, .Processes = {NewProcess(1, 0, lFrame, 1), NewProcess(2, 1, lLeg, 4)}}
            Assert.True(DBStructure.clsBOM.InsertMFG_BOM(typFrame, gtypConnection))
            Dim typChair As New cls_MFG_BOM With {.Name = "CHAIR", .ProductID = lChair, .DefaultEntry = 1, .Processes = {NewProcess(1, 0, lChair, 1), NewProcess(2, 1, lFrame, 2, typFrame.ID), NewProcess(3, 1, lSeat, 1)}}
            Assert.True(DBStructure.clsBOM.InsertMFG_BOM(typChair, gtypConnection))
            ' The chair BOM read back expanded, so the job starts from its full tree.
            Dim typBOM As cls_MFG_BOM = DBStructure.clsBOM.GetMFG_BOM(" WHERE [ID] = " & typChair.ID, False, gtypConnection)

            ' The job screen's job for three chairs: the BOM's parts, the seat fitted and the chair checked; its frames made by a job of their own.
            Dim typParts() As cls_MFG_BOMProcess = typBOM.Processes
            ' The job number starts empty and is assigned on insert. The operations' BOMNodeID
            ' values are the BOM's line IDs: seat for fitting, the top line for checking.
            ' _CreateSubJob asks for a job for the made frame.
            Dim typJob As New cls_MFG_Job With {.JobNumber = "", .ProductID = lChair, .BOMID = typChair.ID, .BOMDetails = typBOM, .Processes = typParts, .Quantity = 3, .OutstandingQuantity = 3,
                .ScheduledStartDate = Today, .WarehouseID = 5, .FGWarehouseID = 5, .StatusID = DBStructure.clsParamVar.GetID(gtypConnection, "MFG_JOB_STATUS", eMFGJobStatus.Entered), ._CreateSubJob = True,
                .OperationLines = {New cls_MFG_JobOperation With {.OperationNo = 10, .WorkCentreID = lAssembly, .OperationDesc = "Fit seat", .BOMNodeID = typParts.Single(Function(p) p.ProductID = lSeat).ID, .ProductID = lSeat, .Quantity = 3, .SetupHours = 0.5},
                                   New cls_MFG_JobOperation With {.OperationNo = 20, .WorkCentreID = lAssembly, .OperationDesc = "Check", .BOMNodeID = typParts(0).ID, .ProductID = lChair, .Quantity = 3, .FabricationHours = 1.5}},
                .CompletionLines = {}, .ScrapLines = {}, .VarianceLines = {}, .ExternalMovementLines = {}}
            Dim objJobs As New DBStructure.clsMFGJob(gtypConnection)
            ' Messages gathered during the insert become the failure text.
            Assert.True(objJobs.InsertMFG_Job(typJob, True, gtypConnection), gchlHandler.GetMessageHistory())

            ' Read back through the same job object that saved it.
            Dim typRead As cls_MFG_Job = objJobs.GetMFG_Job(typJob.ID)
            ' The first job is numbered J0001 and is its own parent and topmost job.
            Assert.Equal({"J0001", typJob.ID.ToString, typJob.ID.ToString}, {typRead.JobNumber, typRead.ParentJobID.ToString, typRead.TopMostJobID.ToString})
            ' The job keeps its own copy of the expanded tree: chair, frame, the frame's leg, then
            ' seat.
            Assert.Equal({lChair, lFrame, lLeg, lSeat}, typRead.Processes.Select(Function(p) p.ProductID))
            ' Parents point at the job's own line IDs: frame and seat under the chair, and the leg
            ' under the frame.
            Assert.Equal({0L, typRead.Processes(0).ID, typRead.Processes(1).ID, typRead.Processes(0).ID}, typRead.Processes.Select(Function(p) p.ParentID))
            ' The operations hang on the job's own copies of the parts.
            Dim dtvOperations As DataView = New DBStructure.clsMFGJobOperation(gtypConnection).GetMFGJobOperationLines(typJob.ID)
            ' The BOM-line IDs handed in have been moved onto the job's own lines: seat (index 3)
            ' and chair (index 0). The work centre's code comes back alongside.
            Assert.Equal({"10 Fit seat ASSY " & typRead.Processes(3).ID, "20 Check ASSY " & typRead.Processes(0).ID},
                         dtvOperations.Cast(Of DataRowView).Select(Function(r) CInt(r("OperationNo")) & " " & r("OperationDesc").ToString & " " & r("WorkCentreCode").ToString & " " & r("BOMNodeID").ToString))

            ' The only other job row is the sub-job.
            Dim dtsSubJob As DataSet = .GetDataSet("SELECT [ID] FROM [MFG_Job] WHERE [ID] <> @ID", "Table", New Hashtable From {{"@ID", typJob.ID}})
            Dim typSubJob As cls_MFG_Job = objJobs.GetMFG_Job(CLng(dtsSubJob.Tables(0).Rows.Cast(Of DataRow).Single()(0)))
            ' The sub-job makes 2 frames per chair × 3 chairs = 6 from the frame's BOM. It is
            ' numbered from the parent's number, with the chair job as both parent and topmost
            ' job.
            Assert.Equal({"J0001-101", lFrame.ToString, typFrame.ID.ToString, "6", typJob.ID.ToString, typJob.ID.ToString},
                         {typSubJob.JobNumber, typSubJob.ProductID.ToString, typSubJob.BOMID.ToString, typSubJob.Quantity.ToString, typSubJob.ParentJobID.ToString, typSubJob.TopMostJobID.ToString})
            ' The sub-job's tree is the frame BOM's: frame and its leg.
            Assert.Equal({lFrame, lLeg}, typSubJob.Processes.Select(Function(p) p.ProductID))
        End With
    End Sub

    <Fact>
    Public Sub FormulaCosts_AreSavedWithTheFormula_AndReadBackWithTheirCodes()
        With gtypConnection.dbcConnector
            ' The formula gets no unit of measure here; only its costs are tested.
            Assert.True(.ExecSQL("INSERT INTO [VALLATRO_Formula] ([Code], [Description], [BaseQty]) VALUES ('PAINT', 'Paint', 100)"))
            Dim lFormula As Long = .Identity
            ' Two cost types; FlagField1 marks freight.
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [FlagField1]) VALUES ('FORMULA_COST', 'LABOUR', 'Labour', 0), ('FORMULA_COST', 'FREIGHT', 'Freight', 1)"))
            ' Identity after the two-row insert is taken as the freight row's ID, and labour's as
            ' one less.
            Dim lFreight As Long = .Identity
            ' Loaded without costs; the two added below are the only ones.
            Dim typFormula As cls_VALLATRO_Formula = DBStructure.clsFormula.GetVALLATRO_Formula(lFormula, gtypConnection, False, False)
            typFormula.FormulaCosts.Add(New cls_VALLATRO_FormulaCost With {.CostID = lFreight - 1, .CostValue = 12.5})
            typFormula.FormulaCosts.Add(New cls_VALLATRO_FormulaCost With {.CostID = lFreight, .CostValue = 3.25})
            ' The costs are saved inside a transaction that the test opens and commits.
            Assert.True(.BeginTransaction())
            Assert.True(DBStructure.clsFormulaCost.SaveFormulaCosts(typFormula, gtypConnection))
            Assert.True(.CommitTransaction())

            Dim dtvCosts As DataView = DBStructure.clsFormulaCost.GetFormulaCosts(lFormula, gtypConnection)
            ' Each cost comes back with its type's code, and FlagField1 as IsFreight. Values are
            ' formatted invariantly so the comparison does not depend on the machine's culture.
            Assert.Equal({"LABOUR 12.5 0", "FREIGHT 3.25 1"}, dtvCosts.Cast(Of DataRowView).Select(Function(r) r("CostCode").ToString & " " & CDbl(r("CostValue")).ToString(Globalization.CultureInfo.InvariantCulture) & " " & r("IsFreight").ToString))
            ' With the fourth argument True the formula loads its costs, in the order saved.
            Assert.Equal({12.5, 3.25}, DBStructure.clsFormula.GetVALLATRO_Formula(lFormula, gtypConnection, False, True).FormulaCosts.Select(Function(c) c.CostValue))

            ' Saved again under a comma-decimal culture: the costs still go into the SQL with a point.
            typFormula.FormulaCosts(0).CostValue = 12.75
            ' The culture is kept so Finally can restore it for the rest of the test run.
            Dim culSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            ' German formatting writes 12.75 as "12,75".
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Try
                Assert.True(.BeginTransaction())
                ' Saving again under this culture must not garble the SQL or the values.
                Assert.True(DBStructure.clsFormulaCost.SaveFormulaCosts(typFormula, gtypConnection))
                Assert.True(.CommitTransaction())
            Finally
                ' Restored even if an assertion fails.
                Threading.Thread.CurrentThread.CurrentCulture = culSaved
            End Try
            ' The changed 12.75 comes back intact after the save under the German culture.
            Assert.Equal({12.75, 3.25}, DBStructure.clsFormula.GetVALLATRO_Formula(lFormula, gtypConnection, False, True).FormulaCosts.Select(Function(c) c.CostValue))
        End With
    End Sub

    <Fact>
    Public Sub QA_OfAProduct_ListsItsLabTests_AndKeepsOneSetOfPropertyValues()
        With gtypConnection.dbcConnector
            Dim lPaint As Long = AddProduct("PAINT", True)
            ' Two lab tests in one insert. Identity gives the second (PH), and VISC is taken as
            ' one less.
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('LAB_TEST', 'VISC', 'Viscosity'), ('LAB_TEST', 'PH', 'Acidity')"))
            Dim lPH As Long = .Identity
            ' Paint gets the PH test.
            Assert.True(DBStructure.clsQA_ProductLabTest.InsertQA_ProductLabTest(New cls_QA_ProductLabTest With {.ProductID = lPaint, .LabTestID = lPH}, gtypConnection))
            ' Another product gets VISC, so the lookup for paint must filter by product.
            Assert.True(DBStructure.clsQA_ProductLabTest.InsertQA_ProductLabTest(New cls_QA_ProductLabTest With {.ProductID = AddProduct("OTHER", False), .LabTestID = lPH - 1}, gtypConnection))
            ' Only paint's own test is listed.
            Assert.Equal({"PH"}, DBStructure.clsQA_ProductLabTest.GetProductLabTestDetail(lPaint, gtypConnection).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("Code").ToString))

            ' The product's measured properties, entered twice as the QA screen saves them: the second entry replaces the first.
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('QA_PROPERTY_CATEGORY_GROUP', 'FLOW', 'Flow')"))
            ' The property's category is the group parameter just inserted, read by Identity.
            Assert.True(.ExecSQL("INSERT INTO [QA_MasterProperties] ([CategoryPID], [Property], [Description]) VALUES (@Flow, 'VISC', 'Viscosity')", New Hashtable From {{"@Flow", .Identity}}))
            Dim lViscosity As Long = .Identity
            ' Two entries for the same product and property; the second should replace the first.
            For Each dblValue As Double In {7.25, 8.5}
                Dim typValue As New cls_QA_PropertyValue With {.ProductID = lPaint}
                typValue.Lines.Add(New cls_QA_PropertyValueLine With {.LineNo = 1, .MasterPropertyID = lViscosity, .ValueNumber = dblValue})
                ' The header is saved first, then its lines.
                Assert.True(DBStructure.clsQA_PropertyValue.SaveQAPropertyValue(typValue, gtypConnection))
                Assert.True(DBStructure.clsQA_PropertyValueLine.SavePropertyValueLines(typValue, gtypConnection))
            Next
            ' Read back by product.
            Dim typRead As cls_QA_PropertyValue = DBStructure.clsQA_PropertyValue.GetQA_PropertyValue(lPaint, 0, False, gtypConnection)
            ' The line comes back with its category's code and the property's code, and only the
            ' later value 8.5.
            Assert.Equal({"FLOW VISC 8.5"}, typRead.Lines.Select(Function(l) l._CategoryText & " " & l._Property & " " & l.ValueNumber.ToString(Globalization.CultureInfo.InvariantCulture)))
            ' Saving twice left a single header row.
            Assert.Equal(1, CInt(.GetDataSet("SELECT COUNT(*) FROM [QA_PropertyValue]").Tables(0).Rows(0)(0)))
        End With
    End Sub

    <Fact>
    Public Sub PartsUsed_OfABatchCard_AddUpTheirDecimals_UnderACommaDecimalCulture()
        Dim culSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' Two saves for the same card and product under the German culture.
            For Each decQty As Decimal In {2.5D, 1.25D}
                ' Used quantities are 2.5 / 5 = 0.5 and 1.25 / 5 = 0.25. Card 7 and product 3 need
                ' no rows of their own.
                Dim typPart As New cls_VALLATRO_BatchCardPartsUsed With {.BatchCardID = 7, .ProductID = 3, .PickedQty = decQty, .UsedQty = decQty / 5}
                ' The parts-used class builds the SQL and the connector runs it.
                Assert.True(gtypConnection.dbcConnector.ExecSQL(DBStructure.clsBatchCardPartsUsed.GetSQL_SaveBatchCardPartsUsed(typPart, gtypConnection)))
            Next
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culSaved
        End Try
        ' The two saves ended in one row, so Single fails if a second row was added.
        Dim drwPart As DataRow = gtypConnection.dbcConnector.GetDataSet("SELECT [PickedQty], [UsedQty] FROM [VALLATRO_BatchCardPartsUsed]").Tables(0).Rows.Cast(Of DataRow).Single
        ' Picked 2.5 + 1.25 = 3.75 and used 0.5 + 0.25 = 0.75: the second save adds to the first
        ' row.
        Assert.Equal({3.75D, 0.75D}, {CDec(drwPart(0)), CDec(drwPart(1))})
    End Sub

    <Fact>
    Public Sub KitComponent_SavedAndUpdated_UnderACommaDecimalCulture_KeepsItsFractionalQuantity()
        Dim culSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            With gtypConnection.dbcConnector
                ' The product style screen's kit part: 2.5 of the component, later changed to 0.75.
                Dim typPart As New cls_ProdKitProd With {.ProductID = 3, .KitProductID = 4, .KitQuantity = 2.5, .Sequence = "1"}
                ' The exception message, if any, becomes the failure text.
                Assert.True(.ExecSQL(DBStructure.clsProdKitProd.GetSQL_Insert_ProdKitProd(typPart, gtypConnection)), "" & .GetErrorException?.Message)
                ' The new row's ID goes onto the part so the update below targets it.
                typPart.ID = .Identity
                ' 2.5 survives the insert under the German culture.
                Assert.Equal(2.5, CDbl(Scalar("SELECT [KitQuantity] FROM [ProdKitProd]")))
                typPart.KitQuantity = 0.75
                ' The update is built from the same part with the new quantity.
                Assert.True(.ExecSQL(DBStructure.clsProdKitProd.GetSQL_Update_ProdKitProd(typPart, gtypConnection)), "" & .GetErrorException?.Message)
                ' 0.75 survives the update as well.
                Assert.Equal(0.75, CDbl(Scalar("SELECT [KitQuantity] FROM [ProdKitProd]")))
            End With
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culSaved
        End Try
    End Sub

    <Fact>
    Public Sub JobOperation_SavedAndUpdated_UnderACommaDecimalCulture_KeepsItsFractionalHours()
        ' The operation class is made before the culture switch.
        Dim objOperations As New DBStructure.clsMFGJobOperation(gtypConnection)
        Dim culSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            With gtypConnection.dbcConnector
                ' The work centre's ID comes from the test's insert helper.
                Dim lAssembly As Long = Insert("INSERT INTO [MFG_WorkCentre] ([Code], [Description]) VALUES ('ASSY', 'Assembly')")
                ' Job 7 needs no job row. Quantity, setup and actual hours all carry fractions.
                Dim typOperation As New cls_MFG_JobOperation With {.JobID = 7, .OperationNo = 10, .WorkCentreID = lAssembly, .OperationDesc = "Fit seat", .Quantity = 2.5, .SetupHours = 0.5, .ActualHours = 1.25D}
                Assert.True(.ExecSQL(objOperations.GetSQL_Insert_MFG_JobOperation(typOperation)), "" & .GetErrorException?.Message)
                ' The ID goes onto the operation so the update targets its row.
                typOperation.ID = .Identity
                ' The job screen's later entry of the fabrication and actual hours.
                typOperation.FabricationHours = 1.75
                typOperation.ActualHours = 3.5D
                ' The update writes the fabrication hours and the changed actual hours under the
                ' German culture.
                Assert.True(.ExecSQL(objOperations.GetSQL_Update_MFG_JobOperation(typOperation)), "" & .GetErrorException?.Message)
                ' Read back as job 7's lines; that job has only this one operation.
                Dim typRead As cls_MFG_JobOperation = objOperations.Populate_MFG_JobOperation(objOperations.GetMFGJobOperationLines(7))
                ' All four fractional values come back unchanged.
                Assert.Equal({2.5, 0.5, 1.75, 3.5}, {typRead.Quantity, typRead.SetupHours, typRead.FabricationHours, CDbl(typRead.ActualHours)})
            End With
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culSaved
        End Try
    End Sub

    <Fact>
    Public Sub PickJobBatchBins_SavedUnderACommaDecimalCulture_KeepTheirFractionalQuantities()
        ' Line 5 of pick 7 takes 1.5 legs from one bin and 1 from another.
        Dim lstBins As List(Of cls_MFG_PickJobBatchBin) = {1.5, 1}.Select(Function(dQty) New cls_MFG_PickJobBatchBin With {.PickJobID = 7, .PickJobLineID = 5, .ProductID = 3, .Quantity = dQty, .SOHQuantity = dQty}).ToList
        Dim culSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' Both bins of the pick line are saved in one call under the German culture.
            Assert.True(DBStructure.clsPickJobBatchBin.SavePickJobBatchBins(lstBins, gtypConnection), "" & gtypConnection.dbcConnector.GetErrorException?.Message)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culSaved
        End Try
        ' Each row reads back with its point-decimal values, 1.5 and 1, in the order saved.
        Assert.Equal({"1.5 1.5", "1 1"}, ReadLines("SELECT [Quantity], [SOHQuantity] FROM [MFG_PickJobBatchBin] ORDER BY [ID]", " "))
    End Sub

    <Fact>
    Public Sub Routing_SavedUnderACommaDecimalCulture_KeepsItsFractionalSizeAndHours()
        Dim lAssembly As Long = Insert("INSERT INTO [MFG_WorkCentre] ([Code], [Description]) VALUES ('ASSY', 'Assembly')")
        ' A routing for BOM 7 with one operation, its size and hours all fractional.
        Dim typRouting As New cls_MFG_RoutingDetail With {.BOMID = 7, .BatchSize = 2.5D, .BudgetHours = 1.75D,
            .OperationLines = {New cls_MFG_RoutingOperation With {.OperationNo = 10, .WorkCentreID = lAssembly, .OperationDesc = "Weld", .SetupHours = 0.5D, .FabricationHours = 1.25D, .Quantity = 2.5}}}
        Dim culSaved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' Messages gathered during the insert become the failure text.
            Assert.True(DBStructure.clsRoutingDetail.InsertMFG_RoutingDetail(typRouting, gtypConnection), gchlHandler.GetMessageHistory())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culSaved
        End Try
        Dim drwRouting As DataRow = gtypConnection.dbcConnector.GetDataSet("SELECT [BatchSize], [BudgetHours] FROM [MFG_RoutingDetail]").Tables(0).Rows.Cast(Of DataRow).Single
        Dim drwOperation As DataRow = gtypConnection.dbcConnector.GetDataSet("SELECT [SetupHours], [FabricationHours], [Quantity] FROM [MFG_RoutingOperation]").Tables(0).Rows.Cast(Of DataRow).Single
        ' Size, budget hours and the operation's setup hours, fabrication hours and quantity all
        ' come back unchanged.
        Assert.Equal({2.5D, 1.75D, 0.5D, 1.25D, 2.5D}, {CDec(drwRouting(0)), CDec(drwRouting(1)), CDec(drwOperation(0)), CDec(drwOperation(1)), CDec(drwOperation(2))})
    End Sub

    <Fact>
    Public Sub JobPartsUsed_NotPicked_AreTakenFromTheFirstBinAndThenTheNext()
        With gtypConnection.dbcConnector
            Dim lLeg As Long = AddProduct("LEG", False)
            ' One warehouse with three bins; the third is set as its work-in-progress bin.
            Dim lWarehouse As Long = Insert("INSERT INTO [WMS_Warehouse] ([Code], [Description]) VALUES ('WH1', 'WH1')")
            ' The bins are created in the order A-01, B-01, WIP, and that order decides which bin
            ' the legs come from first.
            Dim lBins As Long() = {"A-01", "B-01", "WIP"}.Select(Function(sBin) Insert("INSERT INTO [WMS_BinLocation] ([Code], [Description], [WarehouseID]) VALUES (@Code, @Code, @WarehouseID)",
                                                                                     New Hashtable From {{"@Code", sBin}, {"@WarehouseID", lWarehouse}})).ToArray
            ' The warehouse's WIP bin is where used parts are moved.
            Assert.True(.ExecSQL("UPDATE [WMS_Warehouse] SET [WIPBinLocationID] = @WIP WHERE [ID] = @ID", New Hashtable From {{"@WIP", lBins(2)}, {"@ID", lWarehouse}}))
            ' Manufacturing's stock is kept under principal -1: 6 legs in each of the first two bins.
            Assert.True(DBStructure.clsProductWarehouse.InsertWMS_ProdWH(gtypConnection, New cls_WMS_ProdWH With {.ProductID = lLeg, .WarehouseID = lWarehouse, .PrincipalID = -1, .Active = LANTAVIA.Enums.YesNoType.Yes}))
            For Each lBin As Long In {lBins(0), lBins(1)}
                ' One stock adjustment of 6 legs into each of the first two bins.
                Assert.True(DBStructure.clsStockAdjustment.SaveStockAdjustment({New cls_WMS_StockTransaction With {
                    .PrincipalID = -1, .WarehouseID = lWarehouse, .ProductID = lLeg, .BinLocationID = lBin, .Qty = 6, .TransactionQty = 6,
                    .TransactionType = StockTransType.STOCKADJUST, .TransactionDate = Now, .DocumentDate = Today, .UserID = gchlHandler.UserID, .Reference = "Count"}}, gtypConnection))
            Next

            ' A completion that used 10 legs of which none were picked: 6 come out of the first bin, 4 out of the next, all 10 into the WIP bin.
            Dim typJob As New cls_MFG_Job With {.ID = 1, .WarehouseID = lWarehouse, .Quantity = 1}
            ' 10 legs used, with nothing picked.
            typJob.CompletionPartsUsed.Add(New cls_MFG_JobPartsUsed With {.ProductID = lLeg, .UsedQty = 10})
            Assert.True(.BeginTransaction())
            ' The save runs inside the test's transaction, which is committed before the stock is
            ' checked.
            Assert.True(New DBStructure.clsMFGJobPartsUsed(gtypConnection).SaveJobPartsUsed(typJob, False, False, gtypConnection), gchlHandler.GetMessageHistory())
            Assert.True(.CommitTransaction())
            ' Bin A-01 gives all 6 and B-01 gives 10 − 6 = 4, leaving 2. The WIP bin receives all
            ' 10.
            Assert.Equal({0D, 2D, 10D}, lBins.Select(Function(lBin) CDec(Scalar("SELECT SUM([SOHQty]) FROM [WMS_ProdWHBatchBin] WHERE [BinLocationID] = @Bin", New Hashtable From {{"@Bin", lBin}}))))
        End With
    End Sub

    <Fact>
    Public Sub JobCompletion_UsesWhatItNeeds_FromTwoPickedBatches()
        Dim lChair As Long = AddProduct("CHAIR", True)
        Dim lLeg As Long = AddProduct("LEG", False)
        ' 10 legs picked for the job in each of two batches.
        For Each sBatch As String In {"B1", "B2"}
            ' Job 1 needs no job row. Each batch has 10 legs picked and none used yet.
            Insert("INSERT INTO [MFG_JobPartsUsed] ([JobID], [ProductID], [SerialBatch], [PickedQty], [UsedQty]) VALUES (1, @ProductID, @Batch, 10, 0)", New Hashtable From {{"@ProductID", lLeg}, {"@Batch", sBatch}})
        Next

        ' Completing one chair that takes 5 legs uses 5 of the first batch and none of the second.
        Dim typJob As New cls_MFG_Job With {.ID = 1, .ProductID = lChair, .Quantity = 1, .ScrapLines = {},
            .Processes = {NewProcess(1, 0, lChair, 1), New cls_MFG_BOMProcess With {.ID = 2, .ParentID = 1, .ProductID = lLeg, .Quantity = 5, .SOHQuantity = 5}}}
        ' The completion's parts are worked out from the job's tree and the picked rows, using an
        ' empty allocation set.
        Assert.True(New DBStructure.clsMFGJob(gtypConnection).PopulatePartsUsed(1, typJob, New DBStructure.clsMFGJobVariance(gtypConnection).InitAllocationDataset(), gtypConnection), gchlHandler.GetMessageHistory())
        ' 1 chair × 5 legs = 5 legs. The first batch covers all 5, so the second is not touched.
        Assert.Equal({"B1 5"}, typJob.CompletionPartsUsed.Select(Function(p) p.SerialBatch & " " & p.UsedQty.ToString(Globalization.CultureInfo.InvariantCulture)))
    End Sub

    <Fact>
    Public Sub JobNegativeStock_Fixed_TakesEachLineOffTheProductsTotal()
        Dim lChair As Long = AddProduct("CHAIR", True)
        Dim lLeg As Long = AddProduct("LEG", False)
        ' The job's ID comes from the insert helper.
        Dim lJob As Long = Insert("INSERT INTO [MFG_Job] ([JobNumber], [ProductID], [Quantity]) VALUES ('J1', @ProductID, 1)", New Hashtable From {{"@ProductID", lChair}})
        ' The job is made its own topmost job.
        Assert.True(gtypConnection.dbcConnector.ExecSQL("UPDATE [MFG_Job] SET [TopMostJobID] = [ID]"))
        ' Legs: 2 on the job and two lines giving back 4 and 8, 10 short in all.
        For Each decQty As Decimal In {2D, -4D, -8D}
            ' Three leg lines: 2, −4 and −8, a total of −10.
            Insert("INSERT INTO [MFG_JobProcess] ([JobID], [ProductID], [Quantity], [SOHQuantity]) VALUES (@JobID, @ProductID, @Qty, @Qty)", New Hashtable From {{"@JobID", lJob}, {"@ProductID", lLeg}, {"@Qty", decQty}})
        Next

        ' Fixing takes the 4 line off the total and leaves 2 on the 8 line, so the legs come to 0.
        Assert.Equal(0L, New DBStructure.clsMFGJob(gtypConnection).MFGJobNegativeStock(lJob, True, False))
        ' The shortfall of 10 is made up line by line: −4 goes to 0 (6 still short), then −8 goes
        ' up by 6 to −2, so 2 + 0 − 2 = 0. The fixing call is expected to give 0.
        Assert.Equal({"2", "0", "-2"}, ReadLines("SELECT [Quantity] FROM [MFG_JobProcess] ORDER BY [ID]"))
    End Sub

End Class
