Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Xunit

''' <summary>EQPLabelBlocks: SYSARO_EQPDetails1/2 label blocks per frame, from the equipment Excel file.</summary>
Public Class EQPLabelBlocksTests

    Private Class Activated
        Inherits AcScriptObjects_USERSPECDALVOVO_EQPLabelBlocks
        Public Overrides Function IsActivated(a As Reflection.Assembly) As Boolean
            pIsActivated = True
            Return True
        End Function
    End Class

    Private Const P As String = "SYSARO_EQPDETAILS_"

    ''' <summary>A frame (0,0)-(841,594) on ABPLKOPFF--, the two label blocks (WIDTH 40/60, HEIGHT 20/30; HEADERSUBB and DATAB3 of EQPDetails2 in its right half beside HEADERSUBA and DATAA3) and the equipment block SYSARO_EQP.</summary>
    Private Shared Function NewDrawing() As TestDrawing
        Dim d As New TestDrawing()
        d.Layer("ABPLKOPFF--")
        d.Block("SYSARO_PL_DRAWING_FRAME_VARIABLE", {New Double() {0, 0, 841, 0}, New Double() {0, 594, 841, 594}})
        d.Block("SYSARO_EQPDetails1", {New Double() {0, 0, 40, 0}}, {P & "HEADER_LEFT", P & "HEADER_CENTER", P & "DATA1", P & "DATA2", P & "DATA3"}, {"WIDTH=40", "HEIGHT=20"})
        Dim two As BlockTableRecord = d.Block("SYSARO_EQPDetails2", {New Double() {0, 0, 60, 0}}, {P & "HEADER_LEFT", P & "HEADER_CENTER", P & "DATA1", P & "DATA2", P & "DATA3", P & "HEADERSUBA", P & "HEADERSUBB", P & "DATAA3", P & "DATAB3"}, {"WIDTH=60", "HEIGHT=30"})
        For Each id As ObjectId In two
            Dim ad = TryCast(d.Db.TransactionManager.TopTransaction.GetObject(id, OpenMode.ForWrite), AttributeDefinition)
            If ad IsNot Nothing AndAlso (ad.Tag.EndsWith("B3") OrElse ad.Tag.EndsWith("SUBB")) Then ad.Position = New Point3d(31, ad.Position.Y + 5, 0)
        Next
        d.Block("SYSARO_EQP", {New Double() {0, 0, 5, 5}}, {"SYSARO_ITEM_NO", "SYSARO_KEY", "SYSARO_BLNAME"})
        d.Insert("SYSARO_PL_DRAWING_FRAME_VARIABLE", 0, 0, "ABPLKOPFF--")
        Return d
    End Function

    Private Shared Sub Eqp(d As TestDrawing, x As Double, y As Double, item As String, sheet As String)
        d.Insert("SYSARO_EQP", x, y, "0", {"SYSARO_ITEM_NO=" & item, "SYSARO_KEY=" & sheet, "SYSARO_BLNAME=EQP"})
    End Sub

    Private Shared Function Run(doc As Document, xlsx As String, Optional setup As Action(Of Activated) = Nothing) As Boolean
        Dim m As New Activated With {.TemplateFullName = xlsx}
        setup?.Invoke(m)
        m.initAssembly("")
        Return m.executeFunction(doc)
    End Function

    ''' <summary>A label reference as "x,y W=.. H=.. TAG=value@dy/…": its non-empty attributes in order, dy below the insertion point.</summary>
    Private Shared Function Show(br As BlockReference) As String
        Dim vals As New List(Of String)
        Using t As Transaction = br.Database.TransactionManager.StartTransaction()
            For Each id As ObjectId In br.AttributeCollection
                Dim a As AttributeReference = t.GetObject(id, OpenMode.ForRead)
                If a.TextString <> "" Then vals.Add(FormattableString.Invariant($"{a.Tag.Replace(P, "")}={a.TextString}@{a.Position.Y - br.Position.Y}"))
            Next
        End Using
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1} W={2} H={3} {4}", br.Position.X, br.Position.Y, TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetDynamicPropValue(br, "WIDTH"), TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetDynamicPropValue(br, "HEIGHT"), String.Join("/", vals))
    End Function

    ''' <summary>The EQPDetails1 references, then the EQPDetails2 ones, one a line, each as "1 " or "2 " and Show.</summary>
    Private Shared Function Labels(doc As Document) As String
        Return String.Join(vbLf, TestDrawing.Refs(doc, "SYSARO_EQPDetails1").Concat(TestDrawing.Refs(doc, "SYSARO_EQPDetails2")).Select(Function(b) b.Name.Substring(17) & " " & Show(b)))
    End Function

    <Fact>
    Public Sub LabelsForEquipmentFromTwoSheetsStandInRowsInsideTheFrame()
        Dim d As TestDrawing = NewDrawing()
        Eqp(d, 300, 300, "P-102", "SYSARO_PUMPS")
        Eqp(d, 200, 300, "P-101", "SYSARO_PUMPS")
        Eqp(d, 400, 100, "t-1", "SYSARO_TANKS")
        d.Insert("SYSARO_EQPDetails1", 500, 500, "0", {P & "DATA1=old"})
        Dim doc As Document = d.Open()
        Dim xlsx As String = TestDrawing.Xlsx("e2e.xlsx",
            TestDrawing.Sheet("SYSARO_PUMPS", {"ITEM NO", "NAME", "POWER", "FLOW"}, {Nothing, Nothing, "kW", "m3/h"}, New String() {}, {"P-101", "Pump", "11", "40"}, {"P-102", "Pump", "7.5", "25"}),
            TestDrawing.Sheet("Notes", New String() {"x"}),
            TestDrawing.Sheet("SYSARO_TANKS", {"ITEM NO", "NAME", "VOLUME"}, {Nothing, Nothing, "m3"}, New String() {}, {"T-1", "Tank", "30"}))
        Assert.True(Run(doc, xlsx), TestDrawing.Messages())
        ' Read back after the run: the old label is gone, the new ones were committed.
        Assert.Equal(String.Join(vbLf,
            "1 20,589 W=40 H=31 HEADER_LEFT=ITEM NO@-5/DATA1=NAME@-15/DATA2=POWER@-20.5/DATA3=FLOW@-26",
            "1 60,589 W=40 H=31 HEADER_CENTER=P-101@-10/DATA1=Pump@-15/DATA2=11 kW@-20.5/DATA3=40 m3/h@-26",
            "1 100,589 W=40 H=31 HEADER_CENTER=P-102@-10/DATA1=Pump@-15/DATA2=7.5 kW@-20.5/DATA3=25 m3/h@-26",
            "1 150,589 W=40 H=25.5 HEADER_LEFT=ITEM NO@-5/DATA1=NAME@-15/DATA2=VOLUME@-20.5",
            "1 190,589 W=40 H=25.5 HEADER_CENTER=T-1@-10/DATA1=Tank@-15/DATA2=30 m3@-20.5"), Labels(doc))
        Assert.Contains("Sheet-Name 'Notes' does not start with 'SYSARO_'", TestDrawing.Messages())
    End Sub

    <Fact>
    Public Sub NeighbouringColumnsWithOneHeaderGiveTwoColumnLabels_AlsoMultilingual()
        Dim d As TestDrawing = NewDrawing()
        Eqp(d, 200, 300, "E-1", "SYSARO_HEX")
        Eqp(d, 300, 300, "P-1", "SYSARO_PUMPS")
        Dim doc As Document = d.Open()
        Dim side As String() = {Nothing, Nothing, Nothing, "SHELL SIDE", "TUBE SIDE", "SHELL SIDE", "TUBE SIDE"}
        Dim xlsx As String = TestDrawing.Xlsx("two.xlsx", TestDrawing.Sheet("SYSARO_HEX",
            {"ITEM NO", "NAME", "TYPE", "TEMP", "TEMP", "PRESS", "PRESS"}, {Nothing, Nothing, Nothing, "C", "C", "bar", "bar"}, side,
            {"E-1", "Exchanger", "BEM", "120", "80", "10", "6.5 / 10 (design)"}))
        Assert.True(Run(doc, xlsx), TestDrawing.Messages())
        ' The header block's TEMP line moves down a line for the sub-header row; the detail block's
        ' sides share the lines; WIDTH = 2 x widest B entry (42) + 5, rounded up to 90. P-1's sheet is missing.
        Assert.Equal(String.Join(vbLf,
            "1 20,589 W=40 H=42 HEADER_LEFT=ITEM NO@-5/DATA1=NAME@-15/DATA2=TYPE@-20.5/DATA3=TEMP@-31.5/DATA5=PRESS@-37",
            "2 60,589 W=90 H=35.5 HEADER_CENTER=E-1@-10/DATA1=Exchanger@-15/DATA2=BEM@-20/HEADERSUBA=SHELL SIDE@-30/HEADERSUBB=TUBE SIDE@-30/DATAA3=120 C@-40/DATAB3=80 C@-40/DATAA5=10 bar@-45.5/DATAB6=6.5 / 10 (design) bar@-45.5"), Labels(doc))
        Dim ml As String = TestDrawing.Xlsx("ml.xlsx", TestDrawing.Sheet("SYSARO_HEX",
            {"ITEM NO", "NAME", "NAME DE", "TYPE", "TEMP", "TEMP", "PRESS", "PRESS"}, {}, {Nothing, Nothing, Nothing, Nothing, "SHELL SIDE", "TUBE SIDE", "SHELL SIDE", "TUBE SIDE"},
            {"E-1", "Exchanger", "Waermetauscher", "BEM", "120", "80", "10", "6"}),
            TestDrawing.Sheet("SYSARO_PUMPS", {"ITEM NO", "NAME", "NAME DE", "FLOW"}, {Nothing, Nothing, Nothing, "m3/h"}, {}, {"P-1", "Pump", "Pumpe", "40"}))
        Assert.True(Run(doc, ml, Sub(m) m.EQPLabel_Multilingual = True), TestDrawing.Messages())
        ' Multilingual: the second name in DATA2, then DATA3; the header's pair step is 6 from its fifth line;
        ' header and one-column blocks grow 0.5 more. No unit: the value keeps the joining space.
        Assert.Equal(String.Join(vbLf,
            "1 20,589 W=40 H=48 HEADER_LEFT=ITEM NO@-5/DATA1=NAME@-15/DATA2=NAME DE@-20.5/DATA3=TYPE@-26/DATA4=TEMP@-37.5/DATA6=PRESS@-42.5",
            "1 130,589 W=40 H=31.5 HEADER_LEFT=ITEM NO@-5/DATA1=NAME@-15/DATA2=NAME DE@-20.5/DATA3=FLOW@-26",
            "1 170,589 W=40 H=31.5 HEADER_CENTER=P-1@-10/DATA1=Pump@-15/DATA2=Pumpe@-20.5/DATA3=40 m3/h@-26",
            "2 60,589 W=60 H=35.5 HEADER_CENTER=E-1@-10/DATA1=Exchanger@-15/DATA2=Waermetauscher@-20/DATA3=BEM@-25/HEADERSUBA=SHELL SIDE@-30/HEADERSUBB=TUBE SIDE@-30/DATAA3=120 @-40/DATAB3=80 @-40/DATAA6=10 @-45.5/DATAB7=6 @-45.5"), Labels(doc))
        ' Without the side row the pair has no sub-headers, and neither side's first value is written.
        Dim noSide As String = TestDrawing.Xlsx("noside.xlsx", TestDrawing.Sheet("SYSARO_HEX", {"ITEM NO", "NAME", "TYPE", "TEMP", "TEMP"}, {Nothing, Nothing, Nothing, "C", "F"}, {}, {"E-1", "Exchanger", "BEM", "120", "176"}))
        Assert.True(Run(doc, noSide), TestDrawing.Messages())
        Assert.Equal(String.Join(vbLf,
            "1 20,589 W=40 H=36.5 HEADER_LEFT=ITEM NO@-5/DATA1=NAME@-15/DATA2=TYPE@-20.5/DATA3=TEMP@-31.5",
            "2 60,589 W=60 H=30 HEADER_CENTER=E-1@-10/DATA1=Exchanger@-15/DATA2=BEM@-20"), Labels(doc))
    End Sub

    <Fact>
    Public Sub WideLabelsGetWidthRoundedUpToFive_AndAWrapRepeatsTheHeader()
        Dim d As TestDrawing = NewDrawing()
        For i As Integer = 1 To 3
            Eqp(d, 100 * i, 300, "P-" & i, "SYSARO_PUMPS")
        Next
        Dim doc As Document = d.Open()
        Dim xlsx As String = TestDrawing.Xlsx("wrap.xlsx", TestDrawing.Sheet("SYSARO_PUMPS", {"ITEM NO", "NAME", "FLOW"}, {Nothing, Nothing, "m3/h"}, New String() {},
            {"P-1", "Centrifugal pump, 2-stage", "40"}, {"P-2", "Pump", "25"}, {"P-3", "Pump", "12"}))
        Assert.True(Run(doc, xlsx, Sub(m) m.EQPLabelBlocks_DistFromRight = 700), TestDrawing.Messages())
        ' P-1's name reaches 51 past its insertion point: WIDTH 55. P-2 passes x = 841 - 700, so a copy of
        ' the header with its attributes opens a new row 10 below the header (20.5 high) and P-2 follows it.
        Assert.Equal(String.Join(vbLf,
            "1 20,589 W=40 H=25.5 HEADER_LEFT=ITEM NO@-5/DATA1=NAME@-15/DATA2=FLOW@-20.5",
            "1 60,589 W=55 H=25.5 HEADER_CENTER=P-1@-10/DATA1=Centrifugal pump, 2-stage@-15/DATA2=40 m3/h@-20.5",
            "1 60,558.5 W=40 H=25.5 HEADER_CENTER=P-2@-10/DATA1=Pump@-15/DATA2=25 m3/h@-20.5",
            "1 20,558.5 W=40 H=25.5 HEADER_LEFT=ITEM NO@-5/DATA1=NAME@-15/DATA2=FLOW@-20.5",
            "1 100,558.5 W=40 H=25.5 HEADER_CENTER=P-3@-10/DATA1=Pump@-15/DATA2=12 m3/h@-20.5"), Labels(doc))
        ' Each of P-1, P-2 and P-3 wraps: every new row starts below the header copy (20.5 high) of the row above.
        Assert.True(Run(doc, xlsx, Sub(m) m.EQPLabelBlocks_DistFromRight = 750), TestDrawing.Messages())
        Assert.Equal("589;558.5;558.5;528;528;497.5;497.5", String.Join(";", TestDrawing.Refs(doc, "SYSARO_EQPDetails1").Select(Function(b) b.Position.Y)))
    End Sub

    <Fact>
    Public Sub WithoutFrameOrEquipmentInAFrameTheDrawingStaysAsItWas()
        Dim d As TestDrawing = NewDrawing()
        d.Insert("SYSARO_PL_DRAWING_FRAME_VARIABLE", 1000, 0)
        Eqp(d, 1100, 100, "P-1", "SYSARO_PUMPS")
        Eqp(d, 100, 100, "P-9", "SYSARO_PUMPS")
        d.Insert("SYSARO_EQPDetails1", 20, 589, "0", {P & "DATA1=old"})
        d.Insert("SYSARO_EQPDetails2", 60, 589, "0", {P & "DATAA3=old A"})
        Dim doc As Document = d.Open()
        Dim before As String = Labels(doc)
        Assert.Equal("1 20,589 W=40 H=20 DATA1=old@-15" & vbLf & "2 60,589 W=60 H=30 DATAA3=old A@-40", before)
        Dim xlsx As String = TestDrawing.Xlsx("none.xlsx", TestDrawing.Sheet("SYSARO_PUMPS", {"ITEM NO", "NAME"}, {}, {}, {"P-1", "Pump"}))
        Assert.False(Run(doc, xlsx, Sub(m) m.DWGBorderBlock_BlockNameFilter = "OTHER_FRAME"))
        Assert.Equal(before, Labels(doc))
        Assert.Contains("No Block-Insertion for BorderBlockFilter: 'OTHER_FRAME' / LayerFilter: '??PLKOPFF--' found in current drawing, function cancelled.", TestDrawing.Messages())
        ' The frame on layer 0 is no frame, so P-1 inside it is in none; P-9 has no row. The old labels
        ' erased by the run come back as the run is not committed.
        Assert.False(Run(doc, xlsx))
        Assert.Equal(before, Labels(doc))
        Assert.Contains("No Equipment-Blocks found in modelspace (within borders) of current drawing", TestDrawing.Messages())
    End Sub

End Class
