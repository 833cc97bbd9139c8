Imports System.Globalization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports Xunit

''' <summary>CustSymb_to_SysaroSymb: the customer symbol becomes the SYSARO block (point, rotation and selection on standard input).</summary>
Public Class CustSymbTests

    Private Class Activated
        Inherits AcScriptObjects_USERSPECDALVOVO_CustSymb_to_SysaroSymb

        Public Overrides Function IsActivated(ModuleAssembly As Reflection.Assembly) As Boolean
            pIsActivated = True
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Answers the function's prompts from input, one line per answer in prompt order (point,
    ''' rotation, selected handles). Messages is cleared first, so each run's messages can be
    ''' compared on their own. Finally puts the previous Console.In back even when executeFunction
    ''' throws, so later tests do not read a spent StringReader.
    ''' </summary>
    Private Shared Function Run(m As Activated, doc As Document, input As String) As Boolean
        Dim saved As IO.TextReader = Console.In
        TORTERIOMessaging.Messages.Clear()
        Try
            Console.SetIn(New IO.StringReader(input))
            Return m.executeFunction(doc)
        Finally
            Console.SetIn(saved)
        End Try
    End Function

    ''' <summary>
    ''' Rounds to 6 places so that rotation noise vanishes: cos(pi/2) is about 6e-17, not 0. Adding
    ''' 0.0 turns a rounded -0 into +0, so it prints "0", not "-0". Z is dropped. The invariant
    ''' culture keeps the decimal point a dot.
    ''' </summary>
    Private Shared Function P(pt As Point3d) As String
        Return (Math.Round(pt.X, 6) + 0.0).ToString(CultureInfo.InvariantCulture) & "," & (Math.Round(pt.Y, 6) + 0.0).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Gives each entity a short text: lines as "L start end c&lt;colour index&gt;", attribute
    ''' definitions as "A tag=value position", attribute references without the "A", and block
    ''' references as "R name position layer". An empty value still leaves a space before the
    ''' position, as in "KKS= 1,-5".
    ''' </summary>
    Private Shared Function Describe(o As DBObject) As String
        If TypeOf o Is Line Then
            Dim l As Line = o
            Return "L " & P(l.StartPoint) & " " & P(l.EndPoint) & " c" & l.ColorIndex
        ElseIf TypeOf o Is AttributeDefinition Then
            Dim a As AttributeDefinition = o
            Return "A " & a.Tag & "=" & a.TextString & " " & P(a.Position) & If(a.Invisible, " hidden", "")
        ElseIf TypeOf o Is AttributeReference Then
            Dim a As AttributeReference = o
            Return a.Tag & "=" & a.TextString & " " & P(a.Position) & If(a.Invisible, " hidden", "")
        ElseIf TypeOf o Is BlockReference Then
            Dim r As BlockReference = o
            Return "R " & r.Name & " " & P(r.Position) & " " & r.Layer
        End If
        ' Any other entity type shows up by its type name, so an unexpected entity in a block
        ' makes an assertion fail visibly.
        Return o.GetType().Name
    End Function

    ''' <summary>The entities of a block definition (or "*Model_Space"); empty when there is no such block.</summary>
    Private Shared Function Entities(doc As Document, blockName As String) As List(Of DBObject)
        Using t As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim bt As BlockTable = t.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
            If Not bt.Has(blockName) Then Return New List(Of DBObject)
            Dim def As BlockTableRecord = t.GetObject(bt(blockName), OpenMode.ForRead)
            ' The list follows the order in which the definition enumerates its ids, and the
            ' Content assertions compare arrays in that order.
            Return def.Cast(Of ObjectId)().Select(Function(id) t.GetObject(id, OpenMode.ForRead)).ToList()
        End Using
    End Function

    Private Shared Function Content(doc As Document, blockName As String) As String()
        Return Entities(doc, blockName).Select(AddressOf Describe).ToArray()
    End Function

    Private Shared Function Atts(ref As BlockReference) As String()
        Using t As Transaction = ref.Database.TransactionManager.StartTransaction()
            ' Describes the attribute references in AttributeCollection order, which the Atts
            ' assertions rely on.
            Return ref.AttributeCollection.Cast(Of ObjectId)().Select(Function(id) Describe(t.GetObject(id, OpenMode.ForRead))).ToArray()
        End Using
    End Function

    Private Shared Function Snapshot(doc As Document) As String
        Using t As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim bt As BlockTable = t.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
            Dim names = bt.Cast(Of ObjectId)().Select(Function(id) CType(t.GetObject(id, OpenMode.ForRead), BlockTableRecord).Name)
            ' Every block table record, model space included, is joined as "name:entity|entity"
            ' with ";" between records. Any added, erased or changed entity or block definition
            ' therefore changes the string.
            Return String.Join(";", names.Select(Function(n) n & ":" & String.Join("|", Content(doc, n))))
        End Using
    End Function

    ''' <summary>A template drawing with the SYSARO block SYS_PUMP (base point 5,5; a line and the attribute KKS).</summary>
    Private Shared Function Template() As String
        Dim t As New TestDrawing()
        ' Each array holds the start x,y and end x,y of one line; the third argument lists the
        ' attribute tags.
        t.Block("SYS_PUMP", {({-1.0, -1, 1, 1})}, {"KKS"}).Origin = New Point3d(5, 5, 0)
        t.Open("template.dxf")
        Return IO.Path.Combine(TestDrawing.Folder, "template.dxf")
    End Function

    ''' <summary>A drawing with the customer block KUNDE (two lines, attribute NR) referenced at 10,20 on layer CUST.</summary>
    Private Shared Function CustomerDrawing(Optional withSysaroBlock As Boolean = False) As TestDrawing
        Dim d As New TestDrawing()
        ' In world coordinates the reference at 10,20 puts the lines at 10,20 to 20,20 and 10,20
        ' to 10,25.
        d.Block("KUNDE", {({0.0, 0, 10, 0}), ({0.0, 0, 0, 5})}, {"NR"})
        If withSysaroBlock Then d.Block("SYS_PUMP", {({-1.0, -1, 1, 1})}, {"KKS"})
        d.Insert("KUNDE", 10, 20, "CUST", {"NR=4711"})
        Return d
    End Function

    <Fact>
    Public Sub CustomerBlockIsExplodedIntoTheSysaroBlockImportedFromTheTemplate()
        Dim templ As String = Template()
        Dim doc As Document = CustomerDrawing().Open()
        Dim handle As String = TestDrawing.Refs(doc, "KUNDE")(0).Handle.ToString()
        ' The drawing has no SYS_PUMP of its own, so the block must come from the template at
        ' templ.
        Dim m As New Activated With {.SourceBlName = "SYS_PUMP", .SourceDwgName = templ}

        Assert.True(Run(m, doc, "12,20" & vbLf & "90" & vbLf & handle & vbLf))

        ' Worked for the first customer line: 10,20 to 20,20 minus 12,20 is -2,0 to 8,0. Turned
        ' back by 90 degrees this is 0,2 to 0,-8, and adding 5,5 gives the expected 5,7 to 5,-3.
        ' Colour index 256 (ByLayer) is kept.
        Assert.Equal("", TestDrawing.Messages())
        ' Block coordinates: back from 12,20 turned by 90 degrees, onto the base point 5,5.
        Assert.Equal({"A KKS= 1,-5", "L 5,7 5,-3 c256", "L 5,7 10,7 c256", "A CUS_NR= 0,6", "A CUS_BLNAME=KUNDE 0,0 hidden"}, Content(doc, "SYS_PUMP"))
        Assert.Empty(TestDrawing.Refs(doc, "KUNDE"))
        Dim ref As BlockReference = Assert.Single(TestDrawing.Refs(doc, "SYS_PUMP"))
        Assert.Equal("R SYS_PUMP 12,20 CUST", Describe(ref))
        Assert.Equal(Math.PI / 2, ref.Rotation, 9)
        ' Each block point goes minus the base point 5,5, is turned by +90 degrees, then gets plus
        ' 12,20. For example, KKS at 1,-5 becomes -4,-10, then 10,-4, then 22,16, and CUS_BLNAME
        ' at 0,0 becomes -5,-5, then 5,-5, then 17,15.
        Assert.Equal({"KKS= 22,16", "CUS_NR= 11,15", "CUS_BLNAME=KUNDE 17,15 hidden"}, Atts(ref))
    End Sub

    <Fact>
    Public Sub SeveralPickedEntitiesAreCopiedIntoTheBlockAndErased()
        Dim d As TestDrawing = CustomerDrawing(withSysaroBlock:=True)
        ' The lines are appended through the drawing's top transaction while d is being built,
        ' before d.Open().
        Dim tr As Transaction = d.Db.TransactionManager.TopTransaction
        Dim ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(tr, d.Db, OpenMode.ForWrite)
        d.Layer("GEO")
        For Each l As Line In {New Line(New Point3d(2, 3, 0), New Point3d(4, 3, 0)), New Line(New Point3d(2, 3, 0), New Point3d(2, 6, 0))}
            ms.AppendEntity(l)
            tr.AddNewlyCreatedDBObject(l, True)
            l.Layer = "GEO"
            ' The lines are red (index 1). With ToByblock_Color the test expects them in the block
            ' with index 0 (ByBlock).
            l.Color = Color.FromColorIndex(ColorMethod.ByAci, 1)
        Next
        Dim doc As Document = d.Open()
        Dim picks As String = String.Join(" ", Entities(doc, "*Model_Space").OfType(Of Line)().Select(Function(l) l.Handle.ToString()))
        ' No SourceDwgName is given, and the lower-case name is expected to find the SYS_PUMP that
        ' is already in the drawing.
        Dim m As New Activated With {.SourceBlName = "sys_pump", .ToByblock_Color = True}

        Assert.True(Run(m, doc, "1,1" & vbLf & "0" & vbLf & picks & vbLf))

        Assert.Equal("", TestDrawing.Messages())
        ' The insertion is at 1,1 with no rotation, and this SYS_PUMP keeps base point 0,0, so 2,3
        ' to 4,3 becomes 1,2 to 3,2. CUS_BLNAME stays empty and no CUS_NR appears, because no
        ' block was picked.
        Assert.Equal({"A KKS= 1,-5", "L 1,2 3,2 c0", "L 1,2 1,5 c0", "A CUS_BLNAME= 0,0 hidden"}, Content(doc, "SYS_PUMP"))
        ' Both picked lines are gone from model space. The new reference takes layer GEO from
        ' them, and KUNDE is left alone.
        Assert.Equal({"R KUNDE 10,20 CUST", "R SYS_PUMP 1,1 GEO"}, Content(doc, "*Model_Space"))
        Assert.Equal({"KKS= 2,-4", "CUS_BLNAME= 1,1 hidden"}, Atts(TestDrawing.Refs(doc, "SYS_PUMP")(0)))
    End Sub

    <Fact>
    Public Sub DrawingStaysUnchangedWhenBlockMissingOrUserCancels()
        Dim templ As String = Template()
        Dim doc As Document = CustomerDrawing().Open()
        Dim before As String = Snapshot(doc)
        Dim handle As String = TestDrawing.Refs(doc, "KUNDE")(0).Handle.ToString()
        ' Template: none, one without the block (the drawing itself), one with it (imported, then cancelled).
        Dim cases = {
            ("", "0,0" & vbLf & "0" & vbLf & handle & vbLf, "No block-definition 'SYS_PUMP' found (in current dwg-file and also not in CBox-template)"),
            (doc.Name, "0,0" & vbLf & "0" & vbLf & handle & vbLf, "No block-definition 'SYS_PUMP' found (in current dwg-file and also not template file defined)´."),
            (templ, vbLf, "No replacement block inserted."),
            (templ, "0,0" & vbLf & "0" & vbLf & vbLf, "No objects selected for block-replacement.")}
        ' Each case is (template path, standard input, the single Standard message expected). Run
        ' still returns True when the function reports and stops.
        For Each c In cases
            Dim m As New Activated With {.SourceBlName = "SYS_PUMP", .SourceDwgName = c.Item1}
            Assert.True(Run(m, doc, c.Item2))
            Assert.Equal("Standard: " & c.Item3, TestDrawing.Messages())
            ' Even in the cases where SYS_PUMP was imported from the template before the cancel,
            ' the snapshot must match, so no definition may be left behind.
            Assert.Equal(before, Snapshot(doc))
        Next
    End Sub

End Class
