' Test helpers: small drawings built through the stand-in's API and opened as the active document,
' Excel files written with EPPlus, and the modules with their licence check answered by the test.

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class TestDrawing
    Public ReadOnly Db As New Database(True, True)
    Private ReadOnly Tr As Transaction = Db.TransactionManager.StartTransaction()
    Public Shared ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "cboxtests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
        TORTERIOMessaging.Messages.Clear()
    End Sub

    Public Function Layer(name As String) As ObjectId
        Dim lt As LayerTable = Tr.GetObject(Db.LayerTableId, OpenMode.ForWrite)
        If lt.Has(name) Then Return lt(name)
        Dim ltr As New LayerTableRecord With {.Name = name}
        lt.Add(ltr)
        Tr.AddNewlyCreatedDBObject(ltr, True)
        Return ltr.ObjectId
    End Function

    ''' <summary>A block definition: lines as {x1, y1, x2, y2}, attribute definitions one below the other (5 apart), dynamic parameters as "NAME=VALUE".</summary>
    Public Function Block(name As String, lines As Double()(), Optional tags As String() = Nothing, Optional dynParams As String() = Nothing) As BlockTableRecord
        Dim bt As BlockTable = Tr.GetObject(Db.BlockTableId, OpenMode.ForWrite)
        Dim def As New BlockTableRecord With {.Name = name}
        bt.Add(def)
        Tr.AddNewlyCreatedDBObject(def, True)
        For Each l As Double() In lines
            Dim ln As New Line(New Point3d(l(0), l(1), 0), New Point3d(l(2), l(3), 0))
            def.AppendEntity(ln)
            Tr.AddNewlyCreatedDBObject(ln, True)
        Next
        Dim y As Double = -5
        For Each tag As String In If(tags, {})
            Dim ad As New AttributeDefinition(New Point3d(1, y, 0), "", tag, tag, Db.Textstyle) With {.Height = 2.5}
            def.AppendEntity(ad)
            Tr.AddNewlyCreatedDBObject(ad, True)
            y -= 5
        Next
        For Each p As String In If(dynParams, {})
            def.pDynParams(p.Split("="c)(0)) = CDbl(Val(p.Split("="c)(1)))
        Next
        Return def
    End Function

    ''' <summary>A model-space reference with its attributes, filled from "TAG=VALUE" pairs.</summary>
    Public Function Insert(blockName As String, x As Double, y As Double, Optional layerName As String = "0", Optional values As String() = Nothing) As BlockReference
        Dim ms As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(Tr, Db, OpenMode.ForWrite)
        Dim id As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(Tr, ms, blockName, New Point3d(x, y, 0), Layer(layerName), New Scale3d(1), 0, True, TORTERIOMessaging.MsgTypes.Stop)
        Dim br As BlockReference = Tr.GetObject(id, OpenMode.ForWrite)
        For Each v As String In If(values, {})
            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(Tr, br.AttributeCollection, v.Split("="c)(0), v.Split("="c)(1), False, False)
        Next
        Return br
    End Function

    ''' <summary>Saves the drawing and opens it as the active document.</summary>
    Public Function Open(Optional fileName As String = "drawing.dxf") As Document
        Tr.Commit()
        Dim path As String = IO.Path.Combine(Folder, fileName)
        Db.SaveAs(path, DwgVersion.Current)
        Return Application.DocumentManager.Open(path, False)
    End Function

    ''' <summary>The model-space references of a block in the document, in drawing order.</summary>
    Public Shared Function Refs(doc As Document, blockName As String) As List(Of BlockReference)
        Using t As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(t, doc.Database, OpenMode.ForRead)
            Return ms.Cast(Of ObjectId)().Select(Function(id) TryCast(t.GetObject(id, OpenMode.ForRead), BlockReference)).Where(Function(b) b IsNot Nothing AndAlso b.Name.ToUpper() = blockName.ToUpper()).ToList()
        End Using
    End Function

    ''' <summary>The value of an attribute of a reference; Nothing when it has no such tag.</summary>
    Public Shared Function Att(br As BlockReference, tag As String) As String
        Using t As Transaction = br.Database.TransactionManager.StartTransaction()
            Return TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(t, br.AttributeCollection, tag)?.TextString
        End Using
    End Function

    Public Shared Function Messages() As String
        Return String.Join(vbLf, TORTERIOMessaging.Messages)
    End Function

    ''' <summary>An Excel file: each sheet as its name and rows of cells from row 11 on (header, unit, side, then data from row 14).</summary>
    Public Shared Function Xlsx(fileName As String, ParamArray sheets As KeyValuePair(Of String, String()())()) As String
        Dim path As String = IO.Path.Combine(Folder, fileName)
        IO.File.Delete(path)
        Using pkg As New OfficeOpenXml.ExcelPackage(New IO.FileInfo(path))
            For Each s As KeyValuePair(Of String, String()()) In sheets
                Dim ws As OfficeOpenXml.ExcelWorksheet = pkg.Workbook.Worksheets.Add(s.Key)
                For r As Integer = 0 To s.Value.Length - 1
                    For c As Integer = 0 To s.Value(r).Length - 1
                        If s.Value(r)(c) IsNot Nothing Then ws.Cells(11 + r, c + 1).Value = s.Value(r)(c)
                    Next
                Next
            Next
            pkg.Save()
        End Using
        Return path
    End Function

    Public Shared Function Sheet(name As String, ParamArray rows As String()()) As KeyValuePair(Of String, String()())
        Return New KeyValuePair(Of String, String()())(name, rows)
    End Function
End Class
