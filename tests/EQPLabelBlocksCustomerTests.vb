Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Xunit

''' <summary>EQPLabelBlocksCustomer: label blocks from the equipment Excel file, both layouts.</summary>
Public Class EQPLabelBlocksCustomerTests

    ''' <summary>
    ''' Test subclass whose IsActivated sets pIsActivated and answers True, so executeFunction gets
    ''' past the licence check; LicenceTests runs the plain modules to show that check refusing.
    ''' </summary>
    Private Class Activated
        Inherits AcScriptObjects_USERSPECDALVOVO_EQPLabelBlocksCustomer
        Public Overrides Function IsActivated(a As Reflection.Assembly) As Boolean
            pIsActivated = True
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Gathers its arguments into one row of cells; R() is an empty row, and a Nothing cell is left
    ''' unwritten by TestDrawing.Xlsx, so it reads as blank.
    ''' </summary>
    Private Shared Function R(ParamArray cells As String()) As String()
        Return cells
    End Function

    ''' <summary>Frames (0,0)-(420,297) and (500,0)-(920,297); labels 40x20, headers 30x20, values 20x20;
    ''' equipment P-1, P-2, V-1 (and M-1, in no sheet but SYSARO_MOTOR) in the first frame, p-3 (P-3 in the sheet) in the second.</summary>
    Private Shared Function Drawing() As Document
        Dim d As New TestDrawing()
        ' FRAME holds one diagonal line, so its extents are the 420 x 297 box; the two references
        ' on layer BORDER are the frames the runs fill.
        d.Block("FRAME", {New Double() {0, 0, 420, 297}})
        d.Block("SYSARO_EQP", {New Double() {0, 0, 5, 5}}, {"SYSARO_ITEM_NO", "SYSARO_KEY", "SYSARO_BLNAME"})
        For Each s As String In {"SYSARO_PUMP", "SYSARO_VALVE"}
            ' Every label block is 40 wide and hangs 20 below its insertion point, headers are 30
            ' and value blocks 20 wide, which gives the 40, 30 and 20 steps in the expected x
            ' positions.
            d.Block(s, {New Double() {0, 0, 40, -20}}, {"ITEM_NO", "POWER", "TYPE", "DN"})
            d.Block(s & "_HEADER", {New Double() {0, 0, 30, -20}})
            d.Block(s & "_VALUES", {New Double() {0, 0, 20, -20}}, {"ITEM_NO"})
        Next
        d.Insert("FRAME", 0, 0, "BORDER")
        d.Insert("FRAME", 500, 0, "BORDER")
        ' Item number and x, all at y 100: x 100 to 300 lie in the first frame and 600 in the
        ' second; the lower-case p-3 still gets the label of sheet row P-3, so matching ignores
        ' case.
        For Each e As String In {"P-1,100", "P-2,200", "V-1,300", "p-3,600", "M-1,300"}
            d.Insert("SYSARO_EQP", CDbl(e.Split(","c)(1)), 100, "0", {"SYSARO_ITEM_NO=" & e.Split(","c)(0), "SYSARO_KEY=K", "SYSARO_BLNAME=B"})
        Next
        Return d.Open()
    End Function

    ''' <summary>
    ''' Pump sheet rows are header, a unit row with kW under POWER, an empty side row, then data
    ''' from row 14; valveItem lets a test put a pump's number into the valve sheet as well.
    ''' </summary>
    Private Shared Function Excel(Optional valveItem As String = "V-1", Optional extra As KeyValuePair(Of String, String()()) = Nothing) As String
        Dim sheets As New List(Of KeyValuePair(Of String, String()())) From {
            TestDrawing.Sheet("SYSARO_PUMP", R("ITEM_NO", "POWER", "TYPE"), R(Nothing, "kW"), R(), R("P-1", "5", "A"), R("P-2", "7", "B"), R("P-3", "9", "C")),
            TestDrawing.Sheet("SYSARO_VALVE", R("ITEM_NO", "DN"), R(), R(), R(valveItem, "50"))}
        ' A default KeyValuePair has a Nothing key, so only an extra sheet passed by the caller is
        ' added.
        If extra.Key IsNot Nothing Then sheets.Add(extra)
        Return TestDrawing.Xlsx(Guid.NewGuid().ToString("N") & ".xlsx", sheets.ToArray())
    End Function

    ''' <summary>Runs the module as the host does; the border filters default to "" (no frame), an empty layer filter set becomes "*".</summary>
    Private Shared Function Run(doc As Document, xlsx As String, Optional layout2 As Boolean = False, Optional fromRight As Double = 185, Optional layers As String = "") As Boolean
        ' Messages accumulate across runs, so they are cleared first and each test's Contains
        ' checks see only this run.
        TORTERIO.TORTERIOTools.TORTERIOMessaging.Messages.Clear()
        ' With the default DistFromRight of 185 the first frame's right limit is 420 - 185 = 235,
        ' past every expected label; the filter "frame" finds the FRAME block, so the block-name
        ' match ignores case.
        Dim m As New Activated With {.TemplateFullName = xlsx, .DWGBorderBlock_BlockNameFilter = "frame", .DWGBorderBlock_LayerNameFilter = layers,
            .BlockNameAndAttNameFromXLS = layout2, .EQPLabelBlocks_DistFromRight = fromRight}
        ' AndAlso keeps executeFunction from running when initAssembly fails; False from either
        ' makes the run False.
        Return m.initAssembly("") AndAlso m.executeFunction(doc)
    End Function

    ''' <summary>The insertion points of the references of a block, "x,y;x,y" in drawing order.</summary>
    Private Shared Function At(doc As Document, blockName As String) As String
        ' The order follows the model-space iteration in Refs, so the expected strings also fix
        ' the order of the references.
        Return String.Join(";", TestDrawing.Refs(doc, blockName).Select(Function(b) b.Position.X & "," & b.Position.Y))
    End Function

    <Fact>
    Public Sub Layout1PlacesFilledLabelsPerFrameAndARerunReplacesThem()
        Dim doc As Document = Drawing()
        Dim xlsx As String = Excel()
        ' Two identical runs: the second must leave the same references, so a rerun replaces the
        ' old labels instead of adding to them.
        For i As Integer = 1 To 2
            Assert.True(Run(doc, xlsx), TestDrawing.Messages())
            ' First labels stand 20 in from a frame's left edge and 5 below its top (297 - 5 =
            ' 292); P-1 and P-2 are 40 apart, the valve sheet starts 10 past the pump labels' end
            ' at 100, and P-3 opens the second frame at 500 + 20.
            Assert.Equal("20,292;60,292;520,292", At(doc, "SYSARO_PUMP"))
            Assert.Equal("110,292", At(doc, "SYSARO_VALVE"))
        Next
        Dim first As BlockReference = TestDrawing.Refs(doc, "SYSARO_PUMP")(0)
        Assert.Equal("RBEQAPMA-0E", first.Layer)
        ' DN has no column in the pump sheet and stays empty; POWER holds 5 without the kW of the
        ' unit row.
        Assert.Equal({"P-1", "5", "A", ""}, {"ITEM_NO", "POWER", "TYPE", "DN"}.Select(Function(t) TestDrawing.Att(first, t)))
        Assert.Equal("50", TestDrawing.Att(TestDrawing.Refs(doc, "SYSARO_VALVE")(0), "DN"))
        ' The label for drawing item p-3 carries the sheet's spelling P-3.
        Assert.Equal("P-3", TestDrawing.Att(TestDrawing.Refs(doc, "SYSARO_PUMP")(2), "ITEM_NO"))
    End Sub

    <Fact>
    Public Sub Layout2PlacesHeaderThenValuesAndARerunReplacesThem()
        Dim doc As Document = Drawing()
        Dim xlsx As String = Excel()
        ' A layout 1 run comes first, so the layout 2 runs must also clear the plain SYSARO_PUMP
        ' labels it left.
        Assert.True(Run(doc, xlsx))
        For i As Integer = 1 To 2
            Assert.True(Run(doc, xlsx, True), TestDrawing.Messages())
            Assert.Equal("", At(doc, "SYSARO_PUMP"))
            ' Pump header at 20, its values at 20 + 30 = 50 and 50 + 20 = 70; the valve header
            ' follows at 90 + 10 = 100 and its values at 100 + 30 = 130.
            Assert.Equal("20,292;520,292", At(doc, "SYSARO_PUMP_HEADER"))
            Assert.Equal("50,292;70,292;550,292", At(doc, "SYSARO_PUMP_VALUES"))
            Assert.Equal("100,292", At(doc, "SYSARO_VALVE_HEADER"))
            Assert.Equal("130,292", At(doc, "SYSARO_VALVE_VALUES"))
        Next
        Assert.Equal({"P-1", "P-2", "P-3"}, TestDrawing.Refs(doc, "SYSARO_PUMP_VALUES").Select(Function(b) TestDrawing.Att(b, "ITEM_NO")))
    End Sub

    <Fact>
    Public Sub SheetsAreSkippedAndDataEndsAtAHeaderGapAndABlankRow()
        Dim doc As Document = Drawing()
        ' Notes lacks the SYSARO_ prefix and the valve sheet's first data row is blank; in the
        ' pump sheet the empty third header ends the columns, so TYPE is not read, and the blank
        ' row after P-1 ends the data, so P-2 gets no label.
        Dim xlsx As String = TestDrawing.Xlsx("skip.xlsx",
            TestDrawing.Sheet("Notes", R("ITEM_NO"), R(), R(), R("P-2")),
            TestDrawing.Sheet("SYSARO_VALVE", R("ITEM_NO"), R(), R(), R()),
            TestDrawing.Sheet("SYSARO_PUMP", R("ITEM_NO", "POWER", Nothing, "TYPE"), R(), R(), R("P-1", "5", Nothing, "A"), R(), R("P-2", "7")))
        Assert.True(Run(doc, xlsx), TestDrawing.Messages())
        Assert.Contains("Warning: Sheet-Name 'Notes' does not start with 'SYSARO_'", TestDrawing.Messages())
        Assert.Contains("Warning: Sheet 'SYSARO_VALVE' does not contain EQP-Data", TestDrawing.Messages())
        Assert.Equal("20,292", At(doc, "SYSARO_PUMP"))
        Dim label As BlockReference = TestDrawing.Refs(doc, "SYSARO_PUMP")(0)
        Assert.Equal({"P-1", "5", ""}, {"ITEM_NO", "POWER", "TYPE"}.Select(Function(t) TestDrawing.Att(label, t)))

        ' A file with no SYSARO_ sheet stops the run, and the label from the run before stays
        ' where it was.
        Assert.False(Run(doc, TestDrawing.Xlsx("none.xlsx", TestDrawing.Sheet("Notes", R("ITEM_NO"), R(), R(), R("P-1")))))
        Assert.Contains("Stop: No valid data found within Equipement-Details file", TestDrawing.Messages())
        Assert.Equal("20,292", At(doc, "SYSARO_PUMP"))
    End Sub

    <Fact>
    Public Sub CancelledRunsLeaveTheDrawingAsItWas()
        Dim doc As Document = Drawing()
        Assert.True(Run(doc, Excel()))

        ' No frame reference lies on layer OTHER, so the run stops with the filter message.
        Assert.False(Run(doc, Excel(), layers:="OTHER"))
        Assert.Contains("Stop: No Block-Insertion for BorderBlockFilter: 'frame' / LayerFilter: 'OTHER'", TestDrawing.Messages())

        ' Sheets of the same names, no row for any equipment: the old labels are erased, then restored.
        Assert.False(Run(doc, TestDrawing.Xlsx("other.xlsx", TestDrawing.Sheet("SYSARO_PUMP", R("ITEM_NO"), R(), R(), R("X-1")), TestDrawing.Sheet("SYSARO_VALVE", R("ITEM_NO"), R(), R(), R("X-2")))))
        Assert.Contains("Stop: No Equipment-Blocks found in modelspace (within borders)", TestDrawing.Messages())
        ' After both stopped runs the labels of the first run remain, at the same places and with
        ' the same values.
        Assert.Equal("20,292;60,292;520,292", At(doc, "SYSARO_PUMP"))
        Assert.Equal("110,292", At(doc, "SYSARO_VALVE"))
        Assert.Equal("P-1", TestDrawing.Att(TestDrawing.Refs(doc, "SYSARO_PUMP")(0), "ITEM_NO"))
    End Sub

    <Fact>
    Public Sub AWrappedRowStartsBelowAndLayout2RepeatsTheHeader()
        Dim doc As Document = Drawing()
        Dim xlsx As String = Excel()
        ' Limit 420 - 300 = 120: the valve label (110..150) moves to the next row, 20 + 10 lower.
        Assert.True(Run(doc, xlsx, fromRight:=300), TestDrawing.Messages())
        Assert.Equal("20,292;60,292;520,292", At(doc, "SYSARO_PUMP"))
        Dim valve As BlockReference = TestDrawing.Refs(doc, "SYSARO_VALVE").Single()
        Assert.Equal("20,262", At(doc, "SYSARO_VALVE"))
        ' The wrapped row starts 20 + 10 below 292, at 262, and the label's extents cover its 40 x
        ' 20 box beneath that point.
        Assert.Equal("(20,242,0);(60,262,0)", valve.GeometricExtents.MinPoint.ToString() & ";" & valve.GeometricExtents.MaxPoint.ToString())

        ' Limit 80: P-2 (70..90) wraps behind a new pump header; the valve header would stand alone
        ' at the row's end, so it is erased and starts the next row with V-1.
        Assert.True(Run(doc, xlsx, True, 340), TestDrawing.Messages())
        ' In the second frame the limit is 920 - 340 = 580, so P-3's values at 550..570 still fit
        ' in the first row.
        Assert.Equal("20,292;20,262;520,292", At(doc, "SYSARO_PUMP_HEADER"))
        Assert.Equal("50,292;50,262;550,292", At(doc, "SYSARO_PUMP_VALUES"))
        Assert.Equal("20,232", At(doc, "SYSARO_VALVE_HEADER"))
        Assert.Equal("50,232", At(doc, "SYSARO_VALVE_VALUES"))
        Assert.Equal("V-1", TestDrawing.Att(TestDrawing.Refs(doc, "SYSARO_VALVE_VALUES")(0), "ITEM_NO"))
    End Sub

    <Fact>
    Public Sub Layout1RowsStepByTheTallestLabelOfTheRowAbove()
        Dim d As New TestDrawing()
        d.Block("FRAME", {New Double() {0, 0, 420, 297}})
        d.Block("SYSARO_EQP", {New Double() {0, 0, 5, 5}}, {"SYSARO_ITEM_NO", "SYSARO_KEY", "SYSARO_BLNAME"})
        d.Block("SYSARO_PUMP", {New Double() {0, 0, 40, -20}}, {"ITEM_NO"})
        d.Block("SYSARO_TANK", {New Double() {0, 0, 40, -40}}, {"ITEM_NO"})
        d.Insert("FRAME", 0, 0, "BORDER")
        For Each e As String In {"P-1", "P-2", "T-1", "T-2"}
            d.Insert("SYSARO_EQP", 100, 100, "0", {"SYSARO_ITEM_NO=" & e, "SYSARO_KEY=K", "SYSARO_BLNAME=B"})
        Next
        Dim doc As Document = d.Open()
        Dim xlsx As String = TestDrawing.Xlsx("rows.xlsx", TestDrawing.Sheet("SYSARO_PUMP", R("ITEM_NO"), R(), R(), R("P-1"), R("P-2")), TestDrawing.Sheet("SYSARO_TANK", R("ITEM_NO"), R(), R(), R("T-1"), R("T-2")))
        ' Limit 80: one label a row. T-1 leaves P-2's row (20 high); T-2 leaves T-1's (40 high).
        Assert.True(Run(doc, xlsx, fromRight:=340), TestDrawing.Messages())
        Assert.Equal("20,292;20,262", At(doc, "SYSARO_PUMP"))
        ' Each new row starts the row above's height plus 10 lower: 292 - 30 = 262 and 262 - 30 =
        ' 232 after 20-high pump labels, then 232 - 50 = 182 after the 40-high T-1.
        Assert.Equal("20,232;20,182", At(doc, "SYSARO_TANK"))
    End Sub

    <Fact>
    Public Sub AMissingLabelBlockIsReportedAndTheOthersArePlaced()
        Dim doc As Document = Drawing()
        ' The extra SYSARO_MOTOR sheet lists M-1, which is in the drawing, but no block of that
        ' name exists.
        Dim xlsx As String = Excel(extra:=TestDrawing.Sheet("SYSARO_MOTOR", R("ITEM_NO"), R(), R(), R("M-1")))
        Assert.True(Run(doc, xlsx), TestDrawing.Messages())
        Assert.Contains("Warning: Blockname 'SYSARO_MOTOR' for Group: 'SYSARO_MOTOR' not found.", TestDrawing.Messages())
        Assert.Equal("20,292;60,292;520,292", At(doc, "SYSARO_PUMP"))
        Assert.Equal("110,292", At(doc, "SYSARO_VALVE"))

        Assert.True(Run(doc, xlsx, True), TestDrawing.Messages())
        Assert.Contains("Warning: Blockname 'SYSARO_MOTOR_HEADER' for Group", TestDrawing.Messages())
        Assert.Contains("Warning: Blockname 'SYSARO_MOTOR_VALUES' for Group", TestDrawing.Messages())
        ' In layout 2 both missing MOTOR blocks are reported, and the valve values keep their
        ' place at 130.
        Assert.Equal("130,292", At(doc, "SYSARO_VALVE_VALUES"))
    End Sub

    <Fact>
    Public Sub AnItemNoInTwoSheetsGetsNoLabel()
        Dim doc As Document = Drawing()
        ' Excel("P-1") writes P-1 into the valve sheet as well, so it is reported and labelled in
        ' neither sheet: P-2 moves to 20 and the valve sheet places nothing.
        Assert.True(Run(doc, Excel("P-1")), TestDrawing.Messages())
        Assert.Contains("ITEM_NO: 'P-1' exists more than once in the XLSX file.", TestDrawing.Messages())
        Assert.Equal("20,292;520,292", At(doc, "SYSARO_PUMP"))
        Assert.Equal("P-2", TestDrawing.Att(TestDrawing.Refs(doc, "SYSARO_PUMP")(0), "ITEM_NO"))
        Assert.Equal("", At(doc, "SYSARO_VALVE"))
    End Sub

End Class
