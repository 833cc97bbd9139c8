' Stand-in for the AutoCAD .NET API: Database.ReadDwgFile and Database.SaveAs read and write drawings
' as ASCII DXF, whatever the file's extension (the CAD program and its DWG format are not here).
' - SaveAs writes DXF R12 (AC1009) with handles ($HANDLING 1): TABLES with LTYPE (CONTINUOUS), LAYER
'   (name, colour), STYLE (STANDARD) and APPID; BLOCKS with model and paper space as the empty blocks
'   $MODEL_SPACE and $PAPER_SPACE (for their handles) and every block definition, nested ones first;
'   ENTITIES with model space, then paper space (67 1). Entities: LINE, INSERT (its ATTRIBs and a
'   SEQEND follow), ATTDEF; each with handle, layer, colour when not ByLayer, 60 1 when invisible.
'   ENDBLK and SEQEND take handles from the drawing's seed on; reading gives the seed back
'   ($HANDSEED less their number). Text is Windows-1252, other characters \U+XXXX.
' - ReadDwgFile reads that, and DXF of other programs, R12 and R2000 and later (UTF-8 or ANSI): layers,
'   blocks (their BLOCK_RECORD's handle where there is one; the spaces map to the existing records) and
'   LINE, INSERT, ATTRIB and ATTDEF. All else is skipped: other sections, tables and entities, subclass
'   markers, owners, what follows an embedded object (101). Handles from the file are kept (objects of
'   the empty drawing that the file's handles hit move aside); objects without one get new handles.
'   An INSERT may name a block that is defined later; layers that entities name are made if missing.
' - Dynamic parameters are stored as extended data of the application TORTERIO_DYN, one 1000
'   "NAME=VALUE" each: on a BLOCK its parameters with their defaults (BlockTableRecord.pDynParams), on
'   an INSERT the reference's own values (BlockReference.pDynValues). Values that parse as a number
'   (invariant culture) read back as Double, others as String. Other extended data is skipped.

Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public Class Database

        Private Const DynApp As String = "TORTERIO_DYN"
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
        Private Shared ReadOnly Ansi As Encoding = AnsiEncoding()

        Private Shared Function AnsiEncoding() As Encoding
            Try
                Return Encoding.GetEncoding(1252)
            Catch ex As ArgumentException
                Return Encoding.GetEncoding(28591) ' Latin-1, where Windows-1252 is not installed
            End Try
        End Function

        ''' <summary>One DXF record: the value of a group code 0 (its type) and the pairs up to the next one.</summary>
        Private NotInheritable Class DxfRecord
            Public Type As String
            Public ReadOnly Codes As New List(Of Integer)
            Public ReadOnly Values As New List(Of String)

            ''' <summary>The first value of a code, before the extended data and any embedded object.</summary>
            Public Function Str(code As Integer, Optional def As String = "") As String
                For i As Integer = 0 To Codes.Count - 1
                    If Codes(i) = 101 OrElse Codes(i) >= 1000 Then Exit For
                    If Codes(i) = code Then Return Values(i)
                Next
                Return def
            End Function

            Public Function Num(code As Integer, Optional def As Double = 0) As Double
                Dim v As Double
                Return If(Double.TryParse(Str(code), NumberStyles.Float, Inv, v), v, def)
            End Function

            Public Function Point(code As Integer) As Point3d
                Return New Point3d(Num(code), Num(code + 10), Num(code + 20))
            End Function

            ''' <summary>The handle (5, for DIMSTYLE 105); 0 when there is none.</summary>
            Public Function Handle() As Long
                Return ParseHex(Str(If(Type = "DIMSTYLE", 105, 5)))
            End Function

            ''' <summary>The first application of the extended data that fits: its name, then its 1000 strings.</summary>
            Public Function XData(fits As Func(Of String, Boolean)) As List(Of String)
                Dim r As List(Of String) = Nothing
                For i As Integer = 0 To Codes.Count - 1
                    If Codes(i) = 1001 Then
                        If r IsNot Nothing Then Exit For
                        If fits(Values(i).ToUpperInvariant()) Then r = New List(Of String) From {Values(i)}
                    ElseIf Codes(i) = 1000 AndAlso r IsNot Nothing Then
                        r.Add(Values(i))
                    End If
                Next
                Return r
            End Function
        End Class

        Private Shared Function ParseHex(text As String) As Long
            Dim v As Long
            Return If(Long.TryParse(text, NumberStyles.HexNumber, Inv, v), v, 0)
        End Function

        Public Sub ReadDwgFile(fileName As String, mode As System.IO.FileShare, allowCPConversion As Boolean, password As String)
            If Not IO.File.Exists(fileName) Then Throw New Runtime.Exception(Runtime.ErrorStatus.FileNotFound, "File not found: " & fileName)
            Dim records As List(Of DxfRecord) = ParseDxf(IO.File.ReadAllBytes(fileName))
            pLoading = True
            Try
                LoadDxf(records)
            Finally
                pLoading = False
            End Try
            Me.Filename = IO.Path.GetFullPath(fileName)
        End Sub

        ''' <summary>The records of the file (UTF-8, else ANSI), values trimmed and \U+XXXX decoded.</summary>
        Private Shared Function ParseDxf(bytes As Byte()) As List(Of DxfRecord)
            Dim text As String
            Try
                text = New UTF8Encoding(False, True).GetString(bytes)
            Catch ex As DecoderFallbackException
                text = Ansi.GetString(bytes)
            End Try
            Dim lines As String() = text.TrimStart(ChrW(&HFEFF)).Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
            Dim records As New List(Of DxfRecord)
            For i As Integer = 0 To lines.Length - 2 Step 2
                Dim code As Integer
                If Not Integer.TryParse(lines(i).Trim(), NumberStyles.Integer, Inv, code) Then
                    Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "Not an ASCII DXF file: no group code in line " & (i + 1) & ".")
                End If
                Dim value As String = lines(i + 1).Trim()
                If value.Contains("\U+") Then value = Regex.Replace(value, "\\U\+([0-9A-Fa-f]{4})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)).ToString())
                If code = 0 Then
                    records.Add(New DxfRecord() With {.Type = value})
                    If value = "EOF" Then Exit For
                ElseIf records.Count > 0 Then
                    records.Last().Codes.Add(code)
                    records.Last().Values.Add(value)
                End If
            Next
            Return records
        End Function

        ''' <summary>Gives an object of this database another handle, unless that is 0 or taken.</summary>
        Private Sub Rekey(o As DBObject, h As Long)
            If h = 0 OrElse pObjects.ContainsKey(h) Then Return
            pObjects.Remove(o.pHandle)
            o.pHandle = h
            pObjects(h) = o
            pHandSeed = Math.Max(pHandSeed, h + 1)
        End Sub

        ''' <summary>Adds an object with the file's handle to its owner's records, entities or attributes.</summary>
        Private Sub Place(o As DBObject, owner As DBObject, h As Long, list As List(Of ObjectId))
            AddObject(o, owner.ObjectId, h)
            list.Add(o.ObjectId)
        End Sub

        Private Sub LoadDxf(records As List(Of DxfRecord))
            ' Objects of the empty drawing whose handles the file uses move to free handles from 1 on;
            ' objects made while reading get handles above the file's.
            Dim used As New HashSet(Of Long)(records.Where(Function(r) r.Type <> "SECTION").Select(Function(r) r.Handle()))
            pHandSeed = Math.Max(pHandSeed, used.DefaultIfEmpty(0).Max() + 1)
            Dim free As Long = 1
            For Each o As DBObject In pObjects.Values.ToList()
                If Not used.Contains(o.pHandle) Then Continue For
                While used.Contains(free) OrElse pObjects.ContainsKey(free)
                    free += 1
                End While
                Rekey(o, free)
            Next
            Dim blockRecords As New Dictionary(Of String, DxfRecord)(StringComparer.OrdinalIgnoreCase)
            Dim model As BlockTableRecord = BlockByName(BlockTableRecord.ModelSpace, blockRecords)
            Dim paper As BlockTableRecord = BlockByName(BlockTableRecord.PaperSpace, blockRecords)
            Dim section As String = "", block As BlockTableRecord = Nothing, insert As BlockReference = Nothing
            Dim handSeed As Long, closers As Integer
            For Each r As DxfRecord In records
                If r.Type = "SECTION" Then
                    section = r.Str(2)
                    Dim i As Integer = r.Values.IndexOf("$HANDSEED")
                    If section = "HEADER" AndAlso i >= 0 AndAlso i + 1 < r.Values.Count Then handSeed = ParseHex(r.Values(i + 1))
                ElseIf r.Type = "ENDSEC" Then
                    section = ""
                ElseIf section = "TABLES" AndAlso r.Type = "LAYER" Then
                    ReadLayer(r)
                ElseIf section = "TABLES" AndAlso r.Type = "BLOCK_RECORD" Then
                    blockRecords(r.Str(2)) = r
                ElseIf section = "BLOCKS" AndAlso r.Type = "BLOCK" Then
                    block = ReadBlock(r, blockRecords)
                ElseIf r.Type = "ENDBLK" OrElse r.Type = "SEQEND" Then
                    If r.Type = "ENDBLK" Then block = Nothing
                    insert = Nothing
                    If r.Handle() <> 0 Then closers += 1
                ElseIf block IsNot Nothing OrElse section = "ENTITIES" Then
                    Dim ent As Entity = ReadEntity(r, blockRecords)
                    If TypeOf ent Is AttributeReference Then
                        If insert IsNot Nothing Then Place(ent, insert, r.Handle(), insert.pAttIds)
                        Continue For
                    End If
                    Dim owner As BlockTableRecord = If(block, If(r.Num(67) = 1, paper, model))
                    If ent IsNot Nothing Then Place(ent, owner, r.Handle(), owner.pEntities)
                    insert = TryCast(ent, BlockReference)
                End If
            Next
            ' ENDBLK and SEQEND took their handles from the seed that the drawing had: it is that again.
            pHandSeed = Math.Max(pObjects.Keys.Max() + 1, handSeed - closers)
        End Sub

        Private Sub ReadLayer(r As DxfRecord)
            Dim name As String = r.Str(2)
            Dim layer As LayerTableRecord
            If pLayerTable.Has(name) Then
                layer = DirectCast(pLayerTable(name).Obj, LayerTableRecord)
                Rekey(layer, r.Handle())
            Else
                layer = New LayerTableRecord() With {.Name = name}
                Place(layer, pLayerTable, r.Handle(), pLayerTable.pRecords)
            End If
            Dim c As Integer = CInt(Math.Abs(r.Num(62, 7))) ' negative: the layer is off
            layer.Color = Color.FromColorIndex(ColorMethod.ByAci, CShort(If(c < 1 OrElse c > 255, 7, c)))
        End Sub

        ''' <summary>The block of that name, made (with its BLOCK_RECORD's handle, if any) when there is none yet.</summary>
        Private Function BlockByName(name As String, blockRecords As Dictionary(Of String, DxfRecord)) As BlockTableRecord
            If pBlockTable.Has(name) Then Return DirectCast(pBlockTable(name).Obj, BlockTableRecord)
            Dim br As DxfRecord = Nothing
            Dim block As New BlockTableRecord() With {.Name = name}
            Place(block, pBlockTable, If(blockRecords.TryGetValue(name, br), br.Handle(), 0), pBlockTable.pRecords)
            Return block
        End Function

        Private Function ReadBlock(r As DxfRecord, blockRecords As Dictionary(Of String, DxfRecord)) As BlockTableRecord
            Dim name As String = r.Str(2)
            If name.Equals("$MODEL_SPACE", StringComparison.OrdinalIgnoreCase) Then name = BlockTableRecord.ModelSpace
            If name.Equals("$PAPER_SPACE", StringComparison.OrdinalIgnoreCase) Then name = BlockTableRecord.PaperSpace
            Dim block As BlockTableRecord = BlockByName(name, blockRecords)
            Dim br As DxfRecord = Nothing
            Rekey(block, If(blockRecords.TryGetValue(name, br), br.Handle(), r.Handle()))
            block.Origin = r.Point(10)
            ReadDyn(r, block.pDynParams)
            Return block
        End Function

        ''' <summary>The NAME=VALUE strings of TORTERIO_DYN, numbers as Double.</summary>
        Private Shared Sub ReadDyn(r As DxfRecord, target As Dictionary(Of String, Object))
            Dim x As List(Of String) = r.XData(Function(a) a = DynApp)
            If x Is Nothing Then Return
            For Each s As String In x.Skip(1)
                Dim i As Integer = s.IndexOf("="c)
                If i <= 0 Then Continue For
                Dim text As String = s.Substring(i + 1).Trim(), v As Double
                target(s.Substring(0, i).Trim()) = If(Double.TryParse(text, NumberStyles.Float, Inv, v), CObj(v), text)
            Next
        End Sub

        ''' <summary>A LINE, INSERT, ATTDEF or ATTRIB with layer, colour and visibility, not yet added; else Nothing.</summary>
        Private Function ReadEntity(r As DxfRecord, blockRecords As Dictionary(Of String, DxfRecord)) As Entity
            Dim ent As Entity
            Dim flags As Integer = CInt(r.Num(70))
            Select Case r.Type
                Case "LINE"
                    ent = New Line(r.Point(10), r.Point(11))
                Case "INSERT"
                    Dim ref As New BlockReference(r.Point(10), BlockByName(r.Str(2), blockRecords).ObjectId)
                    ref.ScaleFactors = New Scale3d(r.Num(41, 1), r.Num(42, 1), r.Num(43, 1))
                    ref.Rotation = r.Num(50) * Math.PI / 180
                    ReadDyn(r, ref.pDynValues)
                    ent = ref
                Case "ATTDEF"
                    ent = New AttributeDefinition() With {.Tag = r.Str(2), .Prompt = r.Str(3), .Invisible = (flags And 1) <> 0, .Constant = (flags And 2) <> 0}
                Case "ATTRIB"
                    ent = New AttributeReference() With {.Tag = r.Str(2), .Invisible = (flags And 1) <> 0}
                Case Else
                    Return Nothing
            End Select
            Dim text As DBText = TryCast(ent, DBText)
            If text IsNot Nothing Then
                text.Position = r.Point(10)
                text.TextString = r.Str(1)
                text.Height = r.Num(40, 2.5)
                text.Rotation = r.Num(50) * Math.PI / 180
                text.WidthFactor = r.Num(41, 1)
            End If
            ent.Layer = If(r.Str(8) = "", "0", r.Str(8))
            If Not pLayerTable.Has(ent.Layer) Then Place(New LayerTableRecord() With {.Name = ent.Layer}, pLayerTable, 0, pLayerTable.pRecords)
            Dim c As Integer = CInt(r.Num(62, 256))
            ent.Color = Color.FromColorIndex(ColorMethod.ByAci, CShort(If(c < 0 OrElse c > 256, 256, c)))
            ent.Visible = r.Num(60) <> 1
            Return ent
        End Function

        ''' <summary>Collects group code/value pairs, and the applications of the extended data written.</summary>
        Private NotInheritable Class DxfWriter
            Public ReadOnly Text As New StringBuilder()
            Public ReadOnly Apps As New List(Of String) From {"ACAD", DynApp}
            Public NextHandle As Long

            Public Sub P(code As Integer, value As String)
                Dim v As New StringBuilder()
                For Each ch As Char In If(value, "").Replace(vbCr, " ").Replace(vbLf, " ")
                    If AscW(ch) < 128 OrElse Ansi.GetString(Ansi.GetBytes({ch})) = ch Then v.Append(ch) Else v.Append("\U+" & AscW(ch).ToString("X4"))
                Next
                Text.Append(code.ToString(Inv).PadLeft(3)).Append(vbCrLf).Append(v.ToString()).Append(vbCrLf)
            End Sub

            Public Sub P(code As Integer, value As Integer)
                P(code, value.ToString(Inv))
            End Sub

            ''' <summary>A number that reads back exactly, always with a decimal point or an exponent.</summary>
            Public Sub N(code As Integer, value As Double)
                Dim s As String = value.ToString("R", Inv)
                P(code, If(s.IndexOfAny({"."c, "E"c}) < 0, s & ".0", s))
            End Sub

            ''' <summary>An angle in radians, written in degrees; rounded where they would not read back the same.</summary>
            Public Sub Degrees(code As Integer, radians As Double)
                Dim d As Double = radians * 180 / Math.PI
                N(code, If((d * Math.PI / 180) * 180 / Math.PI = d, d, Math.Round(d, 10)))
            End Sub

            Public Sub Pt(code As Integer, p As Point3d)
                N(code, p.X) : N(code + 10, p.Y) : N(code + 20, p.Z)
            End Sub

            ''' <summary>ENDBLK or SEQEND, with the next handle from the drawing's seed on.</summary>
            Public Sub Closer(type As String, layer As String)
                P(0, type) : P(5, NextHandle.ToString("X")) : P(8, layer)
                NextHandle += 1
            End Sub

            ''' <summary>The dynamic parameters as extended data of TORTERIO_DYN.</summary>
            Public Sub XData(o As DBObject, dyn As Dictionary(Of String, Object))
                If dyn IsNot Nothing AndAlso dyn.Count > 0 Then
                    P(1001, DynApp)
                    For Each kv As KeyValuePair(Of String, Object) In dyn
                        P(1000, kv.Key & "=" & If(TypeOf kv.Value Is Double, DirectCast(kv.Value, Double).ToString("R", Inv), Convert.ToString(kv.Value, Inv)))
                    Next
                End If
            End Sub

            Public Sub Table(name As String, count As Integer)
                P(0, "TABLE") : P(2, name) : P(70, count)
            End Sub
        End Class

        Public Sub SaveAs(fileName As String, version As DwgVersion)
            Dim body As New DxfWriter() With {.NextHandle = pHandSeed}
            body.P(0, "SECTION") : body.P(2, "BLOCKS")
            Dim done As New HashSet(Of BlockTableRecord)
            For Each id As ObjectId In pBlockTable
                WriteBlock(body, DirectCast(id.Obj, BlockTableRecord), done)
            Next
            body.P(0, "ENDSEC") : body.P(0, "SECTION") : body.P(2, "ENTITIES")
            For Each space As String In {BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace}
                For Each id As ObjectId In DirectCast(pBlockTable(space).Obj, BlockTableRecord)
                    WriteEntity(body, DirectCast(id.Obj, Entity), space = BlockTableRecord.PaperSpace)
                Next
            Next
            body.P(0, "ENDSEC") : body.P(0, "EOF")

            Dim w As New DxfWriter()
            w.P(0, "SECTION") : w.P(2, "HEADER")
            w.P(9, "$ACADVER") : w.P(1, "AC1009") : w.P(9, "$DWGCODEPAGE") : w.P(3, "ANSI_1252")
            w.P(9, "$HANDLING") : w.P(70, 1) : w.P(9, "$HANDSEED") : w.P(5, body.NextHandle.ToString("X"))
            w.P(0, "ENDSEC") : w.P(0, "SECTION") : w.P(2, "TABLES")
            w.Table("LTYPE", 1)
            w.P(0, "LTYPE") : w.P(2, "CONTINUOUS") : w.P(70, 0) : w.P(3, "Solid line") : w.P(72, 65) : w.P(73, 0) : w.N(40, 0)
            Dim layers As List(Of LayerTableRecord) = pLayerTable.Cast(Of ObjectId)().Select(Function(id) DirectCast(id.Obj, LayerTableRecord)).ToList()
            w.P(0, "ENDTAB") : w.Table("LAYER", layers.Count)
            For Each layer As LayerTableRecord In layers
                Dim c As Integer = layer.Color.ColorIndex
                w.P(0, "LAYER") : w.P(5, layer.pHandle.ToString("X")) : w.P(2, layer.Name) : w.P(70, 0)
                w.P(62, If(c < 1 OrElse c > 255, 7, c)) : w.P(6, "CONTINUOUS")
            Next
            w.P(0, "ENDTAB") : w.Table("STYLE", 1)
            w.P(0, "STYLE") : w.P(2, "STANDARD") : w.P(70, 0) : w.N(40, 0) : w.N(41, 1) : w.N(50, 0) : w.P(71, 0) : w.N(42, 2.5) : w.P(3, "txt") : w.P(4, "")
            Dim apps As List(Of String) = w.Apps.Union(body.Apps).ToList()
            w.P(0, "ENDTAB") : w.Table("APPID", apps.Count)
            For Each app As String In apps
                w.P(0, "APPID") : w.P(2, app) : w.P(70, 0)
            Next
            w.P(0, "ENDTAB") : w.P(0, "ENDSEC")
            IO.File.WriteAllText(fileName, w.Text.ToString() & body.Text.ToString(), Ansi)
        End Sub

        ''' <summary>A block definition, after the blocks that it inserts; the two spaces as empty blocks, other layouts not.</summary>
        Private Shared Sub WriteBlock(w As DxfWriter, block As BlockTableRecord, done As HashSet(Of BlockTableRecord))
            Dim space As Boolean = block.Name.Equals(BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase) OrElse
                                   block.Name.Equals(BlockTableRecord.PaperSpace, StringComparison.OrdinalIgnoreCase)
            If (block.IsLayout AndAlso Not space) OrElse Not done.Add(block) Then Return
            Dim name As String = If(space, "$" & block.Name.Substring(1).ToUpperInvariant(), block.Name)
            Dim entities As List(Of ObjectId) = If(space, New List(Of ObjectId), block.Cast(Of ObjectId)().ToList())
            For Each id As ObjectId In entities
                If TypeOf id.Obj Is BlockReference Then WriteBlock(w, DirectCast(id.Obj, BlockReference).Definition, done)
            Next
            w.P(0, "BLOCK") : w.P(5, block.pHandle.ToString("X")) : w.P(8, "0") : w.P(2, name)
            w.P(70, If(Not space AndAlso name.StartsWith("*"), 1, 0) Or If(Not space AndAlso block.HasAttributeDefinitions, 2, 0))
            w.Pt(10, block.Origin) : w.P(3, name)
            w.XData(block, block.pDynParams)
            For Each id As ObjectId In entities
                WriteEntity(w, DirectCast(id.Obj, Entity), False)
            Next
            w.Closer("ENDBLK", "0")
        End Sub

        Private Shared Sub WriteEntity(w As DxfWriter, ent As Entity, inPaperSpace As Boolean)
            If Not (TypeOf ent Is Line OrElse TypeOf ent Is BlockReference OrElse TypeOf ent Is DBText) Then Return
            w.P(0, ent.RxClass.DxfName) : w.P(5, ent.pHandle.ToString("X")) : w.P(8, ent.Layer)
            If ent.Color IsNot Nothing AndAlso ent.Color.ColorMethod <> ColorMethod.ByLayer Then w.P(62, CInt(ent.Color.ColorIndex))
            If Not ent.Visible Then w.P(60, 1)
            If inPaperSpace Then w.P(67, 1)
            Dim ref As BlockReference = TryCast(ent, BlockReference)
            Dim atts As New List(Of Entity)
            If TypeOf ent Is Line Then
                w.Pt(10, DirectCast(ent, Line).StartPoint) : w.Pt(11, DirectCast(ent, Line).EndPoint)
            ElseIf ref IsNot Nothing Then
                atts = ref.pAttIds.Where(Function(id) Not id.IsErased).Select(Function(id) DirectCast(id.Obj, Entity)).ToList()
                If atts.Count > 0 Then w.P(66, 1)
                w.P(2, ref.Name) : w.Pt(10, ref.Position)
                w.N(41, ref.ScaleFactors.X) : w.N(42, ref.ScaleFactors.Y) : w.N(43, ref.ScaleFactors.Z) : w.Degrees(50, ref.Rotation)
            Else
                Dim text As DBText = DirectCast(ent, DBText)
                w.Pt(10, text.Position) : w.N(40, text.Height) : w.P(1, text.TextString)
                Dim def As AttributeDefinition = TryCast(ent, AttributeDefinition)
                If def IsNot Nothing Then
                    w.P(3, def.Prompt) : w.P(2, def.Tag) : w.P(70, If(def.Invisible, 1, 0) Or If(def.Constant, 2, 0))
                Else
                    Dim att As AttributeReference = DirectCast(ent, AttributeReference)
                    w.P(2, att.Tag) : w.P(70, If(att.Invisible, 1, 0))
                End If
                w.Degrees(50, text.Rotation) : w.N(41, text.WidthFactor)
            End If
            w.XData(ent, ref?.pDynValues)
            For Each att As Entity In atts
                WriteEntity(w, att, inPaperSpace)
            Next
            If atts.Count > 0 Then w.Closer("SEQEND", ent.Layer)
        End Sub

    End Class

End Namespace
