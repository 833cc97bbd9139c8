' Stand-in for the AutoCAD .NET API (Autodesk.AutoCAD.ApplicationServices, Autodesk.AutoCAD.EditorInput):
' the CAD program is not here. The document manager opens drawing files (ASCII DXF, see
' AutoCAD.Dxf.vb) as documents; the Editor asks the user on standard input and writes its prompts to
' standard output: a point as "x,y" or "x,y,z", a number (an angle in degrees), a selection as entity
' handles (hex) separated by spaces; an empty line (or the end of the input) cancels.

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.Globalization

Namespace Autodesk.AutoCAD.ApplicationServices

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document

        ''' <summary>Opens a drawing file as a new document, which becomes the active one.</summary>
        Public Function Open(fileName As String, forReadOnly As Boolean) As Document
            ' The forReadOnly argument is ignored, so the opened drawing can always be changed;
            ' AutoCAD opens it read-only when the argument is True.
            Dim db As New Database(False, False)
            db.ReadDwgFile(fileName, IO.FileShare.Read, True, "")
            MdiActiveDocument = New Document(db)
            Return MdiActiveDocument
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As EditorInput.Editor

        Friend Sub New(db As Database)
            Database = db
            Editor = New EditorInput.Editor(Me)
        End Sub

        ''' <summary>The drawing's full path.</summary>
        Public ReadOnly Property Name As String
            Get
                Return Database.Filename
            End Get
        End Property

        ''' <summary>
        ''' The returned lock does nothing, and neither does its Dispose; in AutoCAD the document
        ''' stays locked against other access until the lock is disposed.
        ''' </summary>
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock()
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        [Error] = -5001
        Cancel = -5002
        None = 5000
        OK = 5100
    End Enum

    Public Class PromptOptions
        Public Property Message As String

        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptPointOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptAngleOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptDoubleOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptSelectionOptions
        Public Property MessageForAdding As String = ""
        Public Property SingleOnly As Boolean
    End Class

    Public Class PromptResult
        Public Property Status As PromptStatus
        Public Property StringResult As String = ""
    End Class

    Public Class PromptPointResult
        Inherits PromptResult

        Public Property Value As Point3d
    End Class

    Public Class PromptDoubleResult
        Inherits PromptResult

        Public Property Value As Double
    End Class

    Public Class SelectionSet
        Private ReadOnly pIds As ObjectId()

        Friend Sub New(ids As ObjectId())
            pIds = ids
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pIds.Length
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return pIds
        End Function
    End Class

    Public Class PromptSelectionResult
        Inherits PromptResult

        Public Property Value As SelectionSet
    End Class

    Public Class Editor
        Public ReadOnly Property Document As ApplicationServices.Document

        Friend Sub New(doc As ApplicationServices.Document)
            Document = doc
        End Sub

        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            Console.Write(message, parameter)
        End Sub

        ''' <summary>Writes the prompt and reads one answer; Nothing for an empty line or the end of the input.</summary>
        Private Function Ask(prompt As String) As String
            Console.Write(prompt)
            Dim answer As String = Console.In.ReadLine()
            Console.WriteLine()
            If answer Is Nothing OrElse answer.Trim().Length = 0 Then Return Nothing
            Return answer.Trim()
        End Function

        Private Shared Function Number(text As String, ByRef value As Double) As Boolean
            Return Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value)
        End Function

        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Dim res As New PromptPointResult With {.Status = PromptStatus.Cancel}
            Dim answer As String = Ask(options.Message)
            If answer Is Nothing Then Return res
            res.StringResult = answer
            Dim parts As String() = answer.Split(","c)
            Dim c(2) As Double
            res.Status = PromptStatus.Error
            If parts.Length < 2 OrElse parts.Length > 3 Then Return res
            For i As Integer = 0 To parts.Length - 1
                If Not Number(parts(i), c(i)) Then Return res
            Next
            res.Value = New Point3d(c(0), c(1), c(2))
            res.Status = PromptStatus.OK
            Return res
        End Function

        Private Function AskNumber(message As String, factor As Double) As PromptDoubleResult
            Dim res As New PromptDoubleResult With {.Status = PromptStatus.Cancel}
            Dim answer As String = Ask(message)
            If answer Is Nothing Then Return res
            res.StringResult = answer
            Dim v As Double
            res.Status = If(Number(answer, v), PromptStatus.OK, PromptStatus.Error)
            res.Value = v * factor
            Return res
        End Function

        ''' <summary>The user types degrees; the result is in radians, as AutoCAD returns it.</summary>
        Public Function GetAngle(options As PromptAngleOptions) As PromptDoubleResult
            Return AskNumber(options.Message, Math.PI / 180.0)
        End Function

        Public Function GetDouble(options As PromptDoubleOptions) As PromptDoubleResult
            Return AskNumber(options.Message, 1.0)
        End Function

        ''' <summary>Handles of model-space entities, separated by spaces; unknown or erased handles are left out.</summary>
        Public Function GetSelection(options As PromptSelectionOptions) As PromptSelectionResult
            Dim res As New PromptSelectionResult With {.Status = PromptStatus.Cancel}
            Dim answer As String = Ask(options.MessageForAdding)
            If answer Is Nothing Then Return res
            res.StringResult = answer
            Dim ids As New List(Of ObjectId)
            For Each h As String In answer.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim value As Long
                Dim o As DBObject = Nothing
                ' Any entity of the database is accepted, including one inside a block definition;
                ' AutoCAD's selection takes entities of the current space only.
                If Long.TryParse(h, NumberStyles.HexNumber, CultureInfo.InvariantCulture, value) AndAlso
                   Document.Database.pObjects.TryGetValue(value, o) AndAlso TypeOf o Is Entity AndAlso Not o.IsErased Then
                    ids.Add(o.ObjectId)
                End If
                If options.SingleOnly AndAlso ids.Count > 0 Then Exit For
            Next
            res.Status = If(ids.Count > 0, PromptStatus.OK, PromptStatus.Error)
            res.Value = New SelectionSet(ids.ToArray())
            Return res
        End Function
    End Class

End Namespace
