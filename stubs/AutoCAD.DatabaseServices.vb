' Stand-in for the AutoCAD .NET API (Autodesk.AutoCAD.DatabaseServices): the CAD program is not here.
' An in-memory drawing database with the members that src/ and stubs/ call, behaving as the public
' API documents them:
' - Objects are reached through ObjectIds and opened in a transaction; a property set on an object
'   of the database that is not open for write throws eNotOpenForWrite. Opening an object again in
'   the same transaction keeps the highest open mode; UpgradeOpen on an object open for write throws
'   eWasOpenForWrite.
' - A transaction disposed without Commit leaves the drawing as it was: each object keeps a copy of
'   its fields from the moment it is first opened for write, and objects added since are dropped.
' - Extents: lines exactly; a text is estimated as a box of its height by 0.8 x height per character
'   (times its width factor) from its position along its rotation; an empty text's extents throw
'   eNullExtents. A block reference's extents are those of its definition's entities (attribute
'   definitions left out), transformed, together with its visible attributes.
' - Dynamic block parameters are named values (no stretching): a definition's parameters with their
'   defaults, and each reference's own values.
' Reading and writing drawing files (ASCII DXF) is in AutoCAD.Dxf.vb.

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByBlock = -2
        ByLayer = -1
    End Enum

    Public Enum DuplicateRecordCloning
        NotApplicable = 0
        Ignore = 1
        Replace = 2
    End Enum

    Public Enum DwgVersion
        Current = 0
        AC1015 = 23
    End Enum

    Public Structure Handle
        Public ReadOnly Property Value As Long

        Public Sub New(value As Long)
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return Hex(Value)
        End Function
    End Structure

    Public Class RXClass
        Public ReadOnly Property DxfName As String
        Public ReadOnly Property Name As String

        Friend Sub New(dxfName As String, name As String)
            Me.DxfName = dxfName
            Me.Name = name
        End Sub
    End Class

    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject

        Friend Sub New(o As DBObject)
            Obj = o
        End Sub

        Public Shared ReadOnly Property Null As ObjectId = New ObjectId(Nothing)

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.IsErased
            End Get
        End Property

        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return If(Obj Is Nothing, Nothing, Obj.RxClass)
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return If(Obj Is Nothing, New Handle(0), Obj.Handle)
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return If(Obj Is Nothing, Nothing, Obj.Database)
            End Get
        End Property

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator

        Public Overrides Function Equals(o As Object) As Boolean
            Return TypeOf o Is ObjectId AndAlso DirectCast(o, ObjectId) = Me
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(Obj Is Nothing, 0, System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Obj))
        End Function

        Public Overrides Function ToString() As String
            Return "(" & Handle.ToString() & ")"
        End Function
    End Structure

    Public Class ObjectIdCollection
        Implements IEnumerable

        Private ReadOnly pIds As New List(Of ObjectId)

        Public Sub New()
        End Sub

        Public Sub New(ids As ObjectId())
            pIds.AddRange(ids)
        End Sub

        Public Function Add(id As ObjectId) As Integer
            pIds.Add(id)
            Return pIds.Count - 1
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return pIds.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return pIds(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pIds.GetEnumerator()
        End Function
    End Class

    Public Class DBObjectCollection
        Implements IEnumerable, IDisposable

        Private ReadOnly pObjs As New List(Of DBObject)

        Public Function Add(o As DBObject) As Integer
            pObjs.Add(o)
            Return pObjs.Count - 1
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return pObjs.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As DBObject
            Get
                Return pObjs(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pObjs.GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Structure Extents3d
        Public ReadOnly Property MinPoint As Point3d
        Public ReadOnly Property MaxPoint As Point3d

        Public Sub New(min As Point3d, max As Point3d)
            MinPoint = min
            MaxPoint = max
        End Sub

        Friend Shared Function Union(a As Extents3d?, b As Extents3d) As Extents3d
            If Not a.HasValue Then Return b
            Dim e As Extents3d = a.Value
            Return New Extents3d(New Point3d(Math.Min(e.MinPoint.X, b.MinPoint.X), Math.Min(e.MinPoint.Y, b.MinPoint.Y), Math.Min(e.MinPoint.Z, b.MinPoint.Z)),
                                 New Point3d(Math.Max(e.MaxPoint.X, b.MaxPoint.X), Math.Max(e.MaxPoint.Y, b.MaxPoint.Y), Math.Max(e.MaxPoint.Z, b.MaxPoint.Z)))
        End Function

        Friend Shared Function OfPoints(pts As IEnumerable(Of Point3d)) As Extents3d
            Dim r As Extents3d? = Nothing
            For Each p As Point3d In pts
                r = Union(r, New Extents3d(p, p))
            Next
            Return r.Value
        End Function
    End Structure

    ''' <summary>Maps the objects cloned by Database.WblockCloneObjects to their copies.</summary>
    Public Class IdMapping
        Implements IDisposable

        Friend ReadOnly Map As New Dictionary(Of ObjectId, ObjectId)

        Default Public ReadOnly Property Item(key As ObjectId) As IdPair
            Get
                ' IsCloned is always True here, also for a block kept under
                ' DuplicateRecordCloning.Ignore; AutoCAD marks such a pair as not cloned.
                Return New IdPair(key, Map(key), True)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Structure IdPair
        Public ReadOnly Property Key As ObjectId
        Public ReadOnly Property Value As ObjectId
        Public ReadOnly Property IsCloned As Boolean

        Public Sub New(key As ObjectId, value As ObjectId, isCloned As Boolean)
            Me.Key = key
            Me.Value = value
            Me.IsCloned = isCloned
        End Sub
    End Structure

    ''' <summary>
    ''' Base of every object of the drawing. An object that belongs to no database (new, cloned or
    ''' exploded) is always writable.
    ''' </summary>
    Public MustInherit Class DBObject
        Implements IDisposable

        Friend pDb As Database
        Friend pHandle As Long
        Friend pOwner As ObjectId
        Friend pErased As Boolean
        Friend pWrite As Boolean

        Friend MustOverride ReadOnly Property RxClass As RXClass

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(pDb Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(pHandle)
            End Get
        End Property

        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return pOwner
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return pDb
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return pErased
            End Get
        End Property

        ''' <summary>
        ''' Always False in this stub; AutoCAD gives True for an object whose defining application
        ''' is not loaded.
        ''' </summary>
        Public ReadOnly Property IsAProxy As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return pDb Is Nothing OrElse pWrite OrElse pDb.pLoading
            End Get
        End Property

        Protected Sub AssertWriteEnabled()
            If Not IsWriteEnabled Then Throw New Runtime.Exception(Runtime.ErrorStatus.NotOpenForWrite)
        End Sub

        ''' <summary>Opens the object for write; one already open for write throws eWasOpenForWrite.</summary>
        Public Sub UpgradeOpen()
            If pDb Is Nothing OrElse pDb.pLoading Then Return
            If pWrite Then Throw New Runtime.Exception(Runtime.ErrorStatus.WasOpenForWrite)
            pDb.TransactionManager.OpenForWrite(Me)
        End Sub

        Public Sub [Erase]()
            [Erase](True)
        End Sub

        Public Sub [Erase](erasing As Boolean)
            AssertWriteEnabled()
            pErased = erasing
        End Sub

        ''' <summary>A shallow copy that belongs to no database; subclasses copy their own lists.</summary>
        Public Overridable Function Clone() As Object
            Dim c As DBObject = Copy()
            c.pDb = Nothing
            c.pHandle = 0
            c.pOwner = ObjectId.Null
            c.pErased = False
            c.pWrite = False
            Return c
        End Function

        ''' <summary>A copy of all fields with lists of its own, for Clone and for the undo of a transaction.</summary>
        Friend Overridable Function Copy() As DBObject
            Dim c As DBObject = DirectCast(MemberwiseClone(), DBObject)
            Return c
        End Function

        ''' <summary>Takes back every field from a copy made by Copy.</summary>
        Friend Sub RestoreFrom(saved As DBObject)
            Dim t As Type = Me.GetType()
            While t IsNot Nothing
                For Each f As Reflection.FieldInfo In t.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly)
                    If f.Name <> "pWrite" Then f.SetValue(Me, f.GetValue(saved))
                Next
                t = t.BaseType
            End While
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Private ReadOnly pDb As Database
        Private ReadOnly pStack As New List(Of Transaction)

        Friend Sub New(db As Database)
            pDb = db
        End Sub

        Public Function StartTransaction() As Transaction
            Dim t As New Transaction(Me)
            pStack.Add(t)
            Return t
        End Function

        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return If(pStack.Count = 0, Nothing, pStack(pStack.Count - 1))
            End Get
        End Property

        Friend Sub OpenForWrite(o As DBObject)
            If pStack.Count = 0 Then Throw New Runtime.Exception(Runtime.ErrorStatus.NotOpenForWrite, "No transaction is active.")
            TopTransaction.Track(o)
            o.pWrite = True
        End Sub

        ''' <summary>A new object stays open for write until the transaction it was added in ends.</summary>
        Friend Sub Added(o As DBObject)
            If pStack.Count = 0 Then Return
            TopTransaction.pNew.Add(o)
            o.pWrite = True
        End Sub

        ''' <summary>Ends a transaction: the outer one, or the drawing itself, takes over what it did.</summary>
        Friend Sub Ended(t As Transaction)
            pStack.Remove(t)
            If pStack.Count > 0 Then
                Dim outer As Transaction = TopTransaction
                For Each kv As KeyValuePair(Of DBObject, DBObject) In t.pSaved
                    If Not outer.pSaved.ContainsKey(kv.Key) AndAlso Not outer.pNew.Contains(kv.Key) Then outer.pSaved.Add(kv.Key, kv.Value)
                Next
                outer.pNew.AddRange(t.pNew)
            Else
                For Each o As DBObject In t.pSaved.Keys
                    o.pWrite = False
                Next
                For Each o As DBObject In t.pNew
                    o.pWrite = False
                Next
            End If
        End Sub
    End Class

    Public Class Transaction
        Implements IDisposable

        Private ReadOnly pManager As TransactionManager
        Friend ReadOnly pSaved As New Dictionary(Of DBObject, DBObject)
        Friend ReadOnly pNew As New List(Of DBObject)
        Private pDone As Boolean

        Friend Sub New(manager As TransactionManager)
            pManager = manager
        End Sub

        Friend Sub Track(o As DBObject)
            If Not pSaved.ContainsKey(o) AndAlso Not pNew.Contains(o) Then pSaved.Add(o, o.Copy())
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False)
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            If id.Obj Is Nothing Then Throw New Runtime.Exception(Runtime.ErrorStatus.NullObjectId)
            If id.Obj.IsErased AndAlso Not openErased Then Throw New Runtime.Exception(Runtime.ErrorStatus.WasErased)
            If mode = OpenMode.ForWrite AndAlso Not id.Obj.IsWriteEnabled Then id.Obj.UpgradeOpen()
            Return id.Obj
        End Function

        ''' <summary>
        ''' The add argument is ignored, so False still adds the object; in AutoCAD, False takes the
        ''' object back out of the transaction.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If obj.pDb Is Nothing Then Throw New Runtime.Exception(Runtime.ErrorStatus.NoDatabase)
            obj.pWrite = True
            If Not pNew.Contains(obj) Then pNew.Add(obj)
        End Sub

        Public Sub Commit()
            pDone = True
            pManager.Ended(Me)
        End Sub

        Public Sub Abort()
            If pDone Then Return
            pDone = True
            For Each o As DBObject In pNew
                o.pErased = True
                o.pDb.Forget(o)
            Next
            For Each kv As KeyValuePair(Of DBObject, DBObject) In pSaved
                kv.Key.RestoreFrom(kv.Value)
            Next
            pNew.Clear()
            pManager.Ended(Me)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not pDone Then Abort()
        End Sub
    End Class

    ''' <summary>The drawing: its objects by handle, its tables and its transaction manager.</summary>
    Partial Public Class Database
        Implements IDisposable

        Friend ReadOnly pObjects As New Dictionary(Of Long, DBObject)
        Friend pHandSeed As Long = &H20
        Friend pLoading As Boolean
        Private pBlockTable As BlockTable
        Private pLayerTable As LayerTable
        Private pTextStyleTable As TextStyleTable
        Private pClayer As ObjectId

        Public ReadOnly Property TransactionManager As TransactionManager
        ''' <summary>
        ''' Settable in this stub; AutoCAD's Database.Filename can only be read and follows from
        ''' reading or saving the drawing.
        ''' </summary>
        Public Property Filename As String = ""

        ''' <summary>
        ''' The buildDefaultDrawing and noDocument arguments are ignored: the three tables, layer 0,
        ''' the Standard style and both spaces are always made. AutoCAD leaves a database built with
        ''' buildDefaultDrawing False empty, for ReadDwgFile to fill.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            TransactionManager = New TransactionManager(Me)
            pLoading = True
            pBlockTable = New BlockTable()
            AddObject(pBlockTable, ObjectId.Null, 0)
            pLayerTable = New LayerTable()
            AddObject(pLayerTable, ObjectId.Null, 0)
            pTextStyleTable = New TextStyleTable()
            AddObject(pTextStyleTable, ObjectId.Null, 0)
            pTextStyleTable.Add(New TextStyleTableRecord() With {.Name = "Standard"})
            pClayer = pLayerTable.Add(New LayerTableRecord() With {.Name = "0"})
            pBlockTable.Add(New BlockTableRecord() With {.Name = BlockTableRecord.ModelSpace})
            pBlockTable.Add(New BlockTableRecord() With {.Name = BlockTableRecord.PaperSpace})
            pLoading = False
        End Sub

        ''' <summary>Gives an object its database, handle and owner, and tells the running transaction.</summary>
        Friend Sub AddObject(o As DBObject, owner As ObjectId, handle As Long)
            If o.pDb IsNot Nothing Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "The object belongs to a database already.")
            If handle = 0 OrElse pObjects.ContainsKey(handle) Then
                handle = pHandSeed
            End If
            pHandSeed = Math.Max(pHandSeed, handle + 1)
            o.pDb = Me
            o.pHandle = handle
            o.pOwner = owner
            pObjects(handle) = o
            TransactionManager.Added(o)
        End Sub

        Friend Sub Forget(o As DBObject)
            pObjects.Remove(o.pHandle)
        End Sub

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return pBlockTable.ObjectId
            End Get
        End Property

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return pLayerTable.ObjectId
            End Get
        End Property

        Public ReadOnly Property LayerZero As ObjectId
            Get
                Return pLayerTable("0")
            End Get
        End Property

        Public Property Clayer As ObjectId
            Get
                Return pClayer
            End Get
            Set(value As ObjectId)
                pClayer = value
            End Set
        End Property

        ''' <summary>
        ''' Always the Standard style here; AutoCAD gives the drawing's current text style.
        ''' </summary>
        Public ReadOnly Property Textstyle As ObjectId
            Get
                Return pTextStyleTable("Standard")
            End Get
        End Property

        ''' <summary>
        ''' Always model space here; AutoCAD gives paper space while a layout is active.
        ''' </summary>
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                Return pBlockTable(BlockTableRecord.ModelSpace)
            End Get
        End Property

        ''' <summary>
        ''' The createIfNotFound and identifier arguments are ignored, so an unknown handle always
        ''' throws eKeyNotFound; AutoCAD with createIfNotFound True returns a new id for it.
        ''' </summary>
        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            Dim o As DBObject = Nothing
            If pObjects.TryGetValue(objHandle.Value, o) Then Return o.ObjectId
            Throw New Runtime.Exception(Runtime.ErrorStatus.KeyNotFound, "Unknown handle " & objHandle.ToString())
        End Function

        ''' <summary>
        ''' Copies block table records of this database into the block table (owner) of another one,
        ''' as AutoCAD's sourceDb.WblockCloneObjects does, with their entities, the blocks they
        ''' reference and the layers they use. With DuplicateRecordCloning.Ignore a block that exists
        ''' there already is kept and mapped.
        ''' </summary>
        Public Sub WblockCloneObjects(ids As ObjectIdCollection, owner As ObjectId, mapping As IdMapping, cloning As DuplicateRecordCloning, deferTranslation As Boolean)
            ' Only block table records are handled, since any other object fails the cast, and
            ' deferTranslation is ignored; AutoCAD's WblockCloneObjects also clones other objects.
            For Each id As ObjectId In ids
                owner.Database.CloneBlockFrom(DirectCast(id.Obj, BlockTableRecord), mapping, cloning)
            Next
        End Sub

        Private Function CloneBlockFrom(src As BlockTableRecord, mapping As IdMapping, cloning As DuplicateRecordCloning) As ObjectId
            If mapping.Map.ContainsKey(src.ObjectId) Then Return mapping.Map(src.ObjectId)
            TransactionManager.TopTransaction?.Track(pBlockTable)
            TransactionManager.TopTransaction?.Track(pLayerTable)
            If pBlockTable.Has(src.Name) AndAlso cloning = DuplicateRecordCloning.Ignore Then
                mapping.Map(src.ObjectId) = pBlockTable(src.Name)
                Return mapping.Map(src.ObjectId)
            End If
            Dim dst As BlockTableRecord = DirectCast(src.Clone(), BlockTableRecord)
            pLoading = True
            Try
                ' DuplicateRecordCloning.Replace is not handled: a name already present makes Add
                ' throw eDuplicateKey, where AutoCAD replaces the existing record.
                Dim newId As ObjectId = pBlockTable.Add(dst)
                ' Only blocks enter the mapping; AutoCAD also maps each cloned entity, attribute
                ' and layer.
                mapping.Map(src.ObjectId) = newId
                For Each entId As ObjectId In src
                    Dim ent As Entity = DirectCast(DirectCast(entId.Obj, Entity).Clone(), Entity)
                    If TypeOf ent Is BlockReference Then
                        DirectCast(ent, BlockReference).pBlockId = CloneBlockFrom(DirectCast(DirectCast(entId.Obj, BlockReference).pBlockId.Obj, BlockTableRecord), mapping, cloning)
                    End If
                    If Not pLayerTable.Has(ent.Layer) Then
                        ' A missing layer is made from its name alone, so it keeps colour 7 and
                        ' the other defaults; AutoCAD copies the source layer's properties.
                        pLayerTable.Add(New LayerTableRecord() With {.Name = ent.Layer})
                    End If
                    dst.AppendEntity(ent)
                    If TypeOf ent Is BlockReference Then
                        For Each attId As ObjectId In DirectCast(entId.Obj, BlockReference).AttributeCollection
                            DirectCast(ent, BlockReference).AttributeCollection.AppendAttribute(DirectCast(attId.Obj.Clone(), AttributeReference))
                        Next
                    End If
                Next
                Return newId
            Finally
                pLoading = False
            End Try
        End Function

        ''' <summary>
        ''' Does nothing; in AutoCAD, disposing a database frees it, and its objects cannot be used
        ''' afterwards.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

#Region "Symbol tables"

    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable

        Friend pRecords As New List(Of ObjectId)

        Friend Overrides Function Copy() As DBObject
            Dim c As SymbolTable = DirectCast(MyBase.Copy(), SymbolTable)
            c.pRecords = New List(Of ObjectId)(pRecords)
            Return c
        End Function

        Private Function Find(name As String) As ObjectId
            For Each id As ObjectId In pRecords
                If Not id.IsErased AndAlso String.Equals(DirectCast(id.Obj, SymbolTableRecord).Name, name, StringComparison.OrdinalIgnoreCase) Then Return id
            Next
            Return ObjectId.Null
        End Function

        Public Function Has(name As String) As Boolean
            Return Find(name).IsValid
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim id As ObjectId = Find(name)
                If id.IsNull Then Throw New Runtime.Exception(Runtime.ErrorStatus.KeyNotFound, "No record '" & name & "'.")
                Return id
            End Get
        End Property

        Public Function Add(record As SymbolTableRecord) As ObjectId
            AssertWriteEnabled()
            If Has(record.Name) Then Throw New Runtime.Exception(Runtime.ErrorStatus.DuplicateKey, "'" & record.Name & "' exists.")
            pDb.AddObject(record, ObjectId, 0)
            pRecords.Add(record.ObjectId)
            Return record.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pRecords.Where(Function(id) Not id.IsErased).ToList().GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable

        Friend Overrides ReadOnly Property RxClass As RXClass = New RXClass("BLOCK_TABLE", "AcDbBlockTable")
    End Class

    Public Class LayerTable
        Inherits SymbolTable

        Friend Overrides ReadOnly Property RxClass As RXClass = New RXClass("LAYER_TABLE", "AcDbLayerTable")
    End Class

    Public Class TextStyleTable
        Inherits SymbolTable

        Friend Overrides ReadOnly Property RxClass As RXClass = New RXClass("STYLE_TABLE", "AcDbTextStyleTable")
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject

        Private pName As String = ""

        Public Property Name As String
            Get
                Return pName
            End Get
            Set(value As String)
                ' The name is not checked. AutoCAD throws eInvalidInput for a symbol name with
                ' characters such as < > / \ : ; ? * | , = or `.
                AssertWriteEnabled()
                pName = value
            End Set
        End Property
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord

        Private pColor As Color = Color.FromColorIndex(ColorMethod.ByAci, 7)

        Friend Overrides ReadOnly Property RxClass As RXClass = New RXClass("LAYER", "AcDbLayerTableRecord")

        Public Property Color As Color
            Get
                Return pColor
            End Get
            Set(value As Color)
                AssertWriteEnabled()
                pColor = value
            End Set
        End Property
    End Class

    Public Class TextStyleTableRecord
        Inherits SymbolTableRecord

        Friend Overrides ReadOnly Property RxClass As RXClass = New RXClass("STYLE", "AcDbTextStyleTableRecord")
    End Class

    ''' <summary>A block definition, or model or paper space: its entities in drawing order.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable

        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"

        Friend pEntities As New List(Of ObjectId)
        Private pOrigin As Point3d
        ''' <summary>The dynamic parameters of the definition, by name, with their default values.</summary>
        Friend pDynParams As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Overrides ReadOnly Property RxClass As RXClass = New RXClass("BLOCK_RECORD", "AcDbBlockTableRecord")

        Friend Overrides Function Copy() As DBObject
            Dim c As BlockTableRecord = DirectCast(MyBase.Copy(), BlockTableRecord)
            c.pEntities = New List(Of ObjectId)(pEntities)
            c.pDynParams = New Dictionary(Of String, Object)(pDynParams, StringComparer.OrdinalIgnoreCase)
            Return c
        End Function

        Public Overrides Function Clone() As Object
            Dim c As BlockTableRecord = DirectCast(MyBase.Clone(), BlockTableRecord)
            c.pEntities.Clear()
            Return c
        End Function

        Public Property Origin As Point3d
            Get
                Return pOrigin
            End Get
            Set(value As Point3d)
                AssertWriteEnabled()
                pOrigin = value
            End Set
        End Property

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Name.StartsWith("*Model_Space", StringComparison.OrdinalIgnoreCase) OrElse Name.StartsWith("*Paper_Space", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return pDynParams.Count > 0
            End Get
        End Property

        Public ReadOnly Property HasAttributeDefinitions As Boolean
            Get
                Return pEntities.Any(Function(id) Not id.IsErased AndAlso TypeOf id.Obj Is AttributeDefinition)
            End Get
        End Property

        Public Function AppendEntity(entity As Entity) As ObjectId
            AssertWriteEnabled()
            pDb.AddObject(entity, ObjectId, 0)
            pEntities.Add(entity.ObjectId)
            Return entity.ObjectId
        End Function

        ''' <summary>The ids of the entities that are not erased, taken when the loop starts.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pEntities.Where(Function(id) Not id.IsErased).ToList().GetEnumerator()
        End Function
    End Class

#End Region

#Region "Entities"

    Public MustInherit Class Entity
        Inherits DBObject

        Private pLayer As String = "0"
        Private pColor As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
        Private pLinetype As String = "ByLayer"
        Private pLineWeight As LineWeight = LineWeight.ByLayer
        Private pVisible As Boolean = True

        Public Property Layer As String
            Get
                Return pLayer
            End Get
            Set(value As String)
                ' The name is not checked against the layer table; AutoCAD throws eKeyNotFound
                ' when an entity of a database is given a layer that does not exist.
                AssertWriteEnabled()
                pLayer = value
            End Set
        End Property

        Public Property LayerId As ObjectId
            Get
                Dim lt As LayerTable = DirectCast(pDb?.LayerTableId.Obj, LayerTable)
                Return If(lt IsNot Nothing AndAlso lt.Has(pLayer), lt(pLayer), ObjectId.Null)
            End Get
            Set(value As ObjectId)
                Layer = DirectCast(value.Obj, LayerTableRecord).Name
            End Set
        End Property

        Public Property Color As Color
            Get
                Return pColor
            End Get
            Set(value As Color)
                AssertWriteEnabled()
                pColor = value
            End Set
        End Property

        Public ReadOnly Property ColorIndex As Integer
            Get
                Return pColor.ColorIndex
            End Get
        End Property

        Public Property Linetype As String
            Get
                Return pLinetype
            End Get
            Set(value As String)
                AssertWriteEnabled()
                pLinetype = value
            End Set
        End Property

        Public Property LineWeight As LineWeight
            Get
                Return pLineWeight
            End Get
            Set(value As LineWeight)
                AssertWriteEnabled()
                pLineWeight = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return pVisible
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                pVisible = value
            End Set
        End Property

        Public MustOverride ReadOnly Property GeometricExtents As Extents3d

        Public Sub TransformBy(transform As Matrix3d)
            AssertWriteEnabled()
            ApplyTransform(transform)
        End Sub

        Friend MustOverride Sub ApplyTransform(m As Matrix3d)

        Public Overridable Sub Explode(entitySet As DBObjectCollection)
            Throw New Runtime.Exception(Runtime.ErrorStatus.NotApplicable)
        End Sub

        ''' <summary>The extents this entity would have after the transformation m.</summary>
        Friend Function ExtentsUnder(m As Matrix3d) As Extents3d
            Dim c As Entity = DirectCast(Clone(), Entity)
            c.ApplyTransform(m)
            Return c.GeometricExtents
        End Function
    End Class

    Public Class Line
        Inherits Entity

        ''' <summary>
        ''' StartPoint and EndPoint have no write check. AutoCAD throws eNotOpenForWrite when either
        ''' is set on a line opened for read.
        ''' </summary>
        Public Property StartPoint As Point3d
        Public Property EndPoint As Point3d

        Friend Overrides ReadOnly Property RxClass As RXClass = New RXClass("LINE", "AcDbLine")

        Public Sub New()
        End Sub

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            StartPoint = pointer1
            EndPoint = pointer2
        End Sub

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.OfPoints({StartPoint, EndPoint})
            End Get
        End Property

        Friend Overrides Sub ApplyTransform(m As Matrix3d)
            StartPoint = StartPoint.TransformBy(m)
            EndPoint = EndPoint.TransformBy(m)
        End Sub
    End Class

    Public MustInherit Class DBText
        Inherits Entity

        Private pPosition As Point3d
        Private pTextString As String = ""
        Private pHeight As Double = 2.5
        Private pRotation As Double

        Public Property Position As Point3d
            Get
                Return pPosition
            End Get
            Set(value As Point3d)
                AssertWriteEnabled()
                pPosition = value
            End Set
        End Property

        Public Property TextString As String
            Get
                Return pTextString
            End Get
            Set(value As String)
                AssertWriteEnabled()
                pTextString = If(value, "")
            End Set
        End Property

        Public Property Height As Double
            Get
                Return pHeight
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                pHeight = value
            End Set
        End Property

        Public Property Rotation As Double
            Get
                Return pRotation
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                pRotation = value
            End Set
        End Property

        ''' <summary>
        ''' WidthFactor has no write check, unlike AutoCAD, which throws eNotOpenForWrite for a text
        ''' opened for read.
        ''' </summary>
        Public Property WidthFactor As Double = 1.0

        ''' <summary>Estimated: a box of Height by 0.8 x Height x WidthFactor per character, along Rotation.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                If pTextString.Length = 0 Then Throw New Runtime.Exception(Runtime.ErrorStatus.NullExtents)
                Dim w As Double = pTextString.Length * 0.8 * pHeight * WidthFactor
                Dim dx As New Vector3d(Math.Cos(pRotation), Math.Sin(pRotation), 0)
                Dim dy As New Vector3d(-Math.Sin(pRotation), Math.Cos(pRotation), 0)
                Dim p As Point3d = pPosition
                Dim pw As Point3d = p + New Vector3d(dx.X * w, dx.Y * w, 0)
                Dim ph As New Vector3d(dy.X * pHeight, dy.Y * pHeight, 0)
                Return Extents3d.OfPoints({p, pw, p + ph, pw + ph})
            End Get
        End Property

        Friend Overrides Sub ApplyTransform(m As Matrix3d)
            Dim xDir As Vector3d = New Vector3d(Math.Cos(pRotation), Math.Sin(pRotation), 0).TransformBy(m)
            Dim yDir As Vector3d = New Vector3d(-Math.Sin(pRotation), Math.Cos(pRotation), 0).TransformBy(m)
            pPosition = pPosition.TransformBy(m)
            pRotation = Math.Atan2(xDir.Y, xDir.X)
            pHeight *= yDir.Length
        End Sub
    End Class

    Public Class AttributeDefinition
        Inherits DBText

        ''' <summary>
        ''' These properties have no write check, unlike AutoCAD, which throws eNotOpenForWrite on
        ''' an attribute definition opened for read.
        ''' </summary>
        Public Property Tag As String = ""
        Public Property Prompt As String = ""
        Public Property Invisible As Boolean
        Public Property Constant As Boolean
        Public Property LockPositionInBlock As Boolean

        Friend Overrides ReadOnly Property RxClass As RXClass = New RXClass("ATTDEF", "AcDbAttributeDefinition")

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The style argument is ignored; AutoCAD uses it as the definition's text style.
        ''' </summary>
        Public Sub New(position As Point3d, text As String, tag As String, prompt As String, style As ObjectId)
            Me.Position = position
            TextString = text
            Me.Tag = tag
            Me.Prompt = prompt
        End Sub
    End Class

    Public Class AttributeReference
        Inherits DBText

        Private pTag As String = ""
        Private pInvisible As Boolean

        Friend Overrides ReadOnly Property RxClass As RXClass = New RXClass("ATTRIB", "AcDbAttribute")

        Public Property Tag As String
            Get
                Return pTag
            End Get
            Set(value As String)
                AssertWriteEnabled()
                pTag = value
            End Set
        End Property

        Public Property Invisible As Boolean
            Get
                Return pInvisible
            End Get
            Set(value As Boolean)
                AssertWriteEnabled()
                pInvisible = value
            End Set
        End Property

        ''' <summary>
        ''' LockPositionInBlock has no write check, unlike AutoCAD, which throws eNotOpenForWrite on
        ''' an attribute opened for read.
        ''' </summary>
        Public Property LockPositionInBlock As Boolean

        ''' <summary>Takes over tag, text, look and place of the definition, placed by the reference's transform.</summary>
        Public Sub SetAttributeFromBlock(attDef As AttributeDefinition, blockTransform As Matrix3d)
            AssertWriteEnabled()
            pTag = attDef.Tag
            pInvisible = attDef.Invisible
            LockPositionInBlock = attDef.LockPositionInBlock
            Layer = attDef.Layer
            Color = attDef.Color
            Height = attDef.Height
            Rotation = attDef.Rotation
            WidthFactor = attDef.WidthFactor
            Position = attDef.Position
            TextString = attDef.TextString
            ApplyTransform(blockTransform)
        End Sub
    End Class

    Public Class AttributeCollection
        Implements IEnumerable

        Private ReadOnly pOwner As BlockReference

        Friend Sub New(owner As BlockReference)
            pOwner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pOwner.pAttIds.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return pOwner.pAttIds(index)
            End Get
        End Property

        Public Function AppendAttribute(attr As AttributeReference) As ObjectId
            If pOwner.pDb Is Nothing Then Throw New Runtime.Exception(Runtime.ErrorStatus.NoDatabase)
            If Not pOwner.IsWriteEnabled Then Throw New Runtime.Exception(Runtime.ErrorStatus.NotOpenForWrite)
            pOwner.pDb.AddObject(attr, pOwner.ObjectId, 0)
            pOwner.pAttIds.Add(attr.ObjectId)
            Return attr.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pOwner.pAttIds.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>One parameter of a dynamic block reference: the definition's default until the reference sets its own value.</summary>
    Public Class DynamicBlockReferenceProperty
        Private ReadOnly pRef As BlockReference

        Public ReadOnly Property PropertyName As String
        ''' <summary>
        ''' Always False here; AutoCAD gives True for a parameter whose value cannot be set.
        ''' </summary>
        Public ReadOnly Property [ReadOnly] As Boolean

        Friend Sub New(ref As BlockReference, name As String)
            pRef = ref
            PropertyName = name
        End Sub

        Public Property Value As Object
            Get
                Dim v As Object = Nothing
                If pRef.pDynValues.TryGetValue(PropertyName, v) Then Return v
                Return pRef.Definition.pDynParams(PropertyName)
            End Get
            Set(value As Object)
                If Not pRef.IsWriteEnabled Then Throw New Runtime.Exception(Runtime.ErrorStatus.NotOpenForWrite)
                pRef.pDynValues(PropertyName) = value
            End Set
        End Property
    End Class

    Public Class DynamicBlockReferencePropertyCollection
        Implements IEnumerable

        Private ReadOnly pProps As New List(Of DynamicBlockReferenceProperty)

        Friend Sub New(ref As BlockReference)
            For Each name As String In ref.Definition.pDynParams.Keys
                pProps.Add(New DynamicBlockReferenceProperty(ref, name))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pProps.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As DynamicBlockReferenceProperty
            Get
                Return pProps(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pProps.GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity

        Friend pBlockId As ObjectId
        Private pPosition As Point3d
        Private pRotation As Double
        Private pScale As New Scale3d(1)
        Friend pAttIds As New List(Of ObjectId)
        ''' <summary>This reference's own values of the definition's dynamic parameters.</summary>
        Friend pDynValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Overrides ReadOnly Property RxClass As RXClass = New RXClass("INSERT", "AcDbBlockReference")

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            pPosition = position
            pBlockId = blockTableRecord
        End Sub

        Friend Overrides Function Copy() As DBObject
            Dim c As BlockReference = DirectCast(MyBase.Copy(), BlockReference)
            c.pAttIds = New List(Of ObjectId)(pAttIds)
            c.pDynValues = New Dictionary(Of String, Object)(pDynValues, StringComparer.OrdinalIgnoreCase)
            Return c
        End Function

        ''' <summary>As in AutoCAD, a clone carries no attribute references.</summary>
        Public Overrides Function Clone() As Object
            Dim c As BlockReference = DirectCast(MyBase.Clone(), BlockReference)
            c.pAttIds.Clear()
            Return c
        End Function

        Friend ReadOnly Property Definition As BlockTableRecord
            Get
                Return DirectCast(pBlockId.Obj, BlockTableRecord)
            End Get
        End Property

        Public Property Position As Point3d
            Get
                Return pPosition
            End Get
            Set(value As Point3d)
                AssertWriteEnabled()
                pPosition = value
            End Set
        End Property

        Public Property Rotation As Double
            Get
                Return pRotation
            End Get
            Set(value As Double)
                AssertWriteEnabled()
                pRotation = value
            End Set
        End Property

        Public Property ScaleFactors As Scale3d
            Get
                Return pScale
            End Get
            Set(value As Scale3d)
                AssertWriteEnabled()
                pScale = value
            End Set
        End Property

        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return pBlockId
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Definition.Name
            End Get
        End Property

        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return Definition.IsDynamicBlock
            End Get
        End Property

        ''' <summary>
        ''' Always the same block as BlockTableRecord here. In AutoCAD, a changed dynamic reference
        ''' points to an anonymous block, and only this property gives the original definition.
        ''' </summary>
        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                Return pBlockId
            End Get
        End Property

        Public ReadOnly Property DynamicBlockReferencePropertyCollection As DynamicBlockReferencePropertyCollection
            Get
                Return New DynamicBlockReferencePropertyCollection(Me)
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property

        ''' <summary>From block to drawing: base point to origin, scale, rotation, then to the position.</summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim o As Point3d = Definition.Origin
                Return Matrix3d.Displacement(New Vector3d(pPosition.X, pPosition.Y, pPosition.Z)) *
                       Matrix3d.Rotation(pRotation, Vector3d.ZAxis, Point3d.Origin) *
                       Matrix3d.Scaling(pScale, Point3d.Origin) *
                       Matrix3d.Displacement(New Vector3d(-o.X, -o.Y, -o.Z))
            End Get
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim r As Extents3d? = Nothing
                Dim m As Matrix3d = BlockTransform
                For Each id As ObjectId In Definition
                    Dim ent As Entity = DirectCast(id.Obj, Entity)
                    If Not ent.Visible OrElse TypeOf ent Is AttributeDefinition Then Continue For
                    Try
                        r = Extents3d.Union(r, ent.ExtentsUnder(m))
                    Catch ex As Runtime.Exception
                    End Try
                Next
                For Each id As ObjectId In pAttIds
                    Dim att As AttributeReference = DirectCast(id.Obj, AttributeReference)
                    If att.IsErased OrElse att.Invisible OrElse Not att.Visible OrElse att.TextString.Length = 0 Then Continue For
                    r = Extents3d.Union(r, att.GeometricExtents)
                Next
                If Not r.HasValue Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidExtents)
                Return r.Value
            End Get
        End Property

        ''' <summary>Moves, turns or scales the reference together with its attributes.</summary>
        Friend Overrides Sub ApplyTransform(m As Matrix3d)
            Dim xDir As Vector3d = New Vector3d(Math.Cos(pRotation), Math.Sin(pRotation), 0).TransformBy(m)
            Dim yDir As Vector3d = New Vector3d(-Math.Sin(pRotation), Math.Cos(pRotation), 0).TransformBy(m)
            pPosition = pPosition.TransformBy(m)
            pRotation = Math.Atan2(xDir.Y, xDir.X)
            pScale = New Scale3d(pScale.X * xDir.Length, pScale.Y * yDir.Length, pScale.Z)
            For Each id As ObjectId In pAttIds
                If pDb IsNot Nothing AndAlso Not IsWriteEnabled Then Continue For
                If Not id.Obj.IsWriteEnabled Then id.Obj.UpgradeOpen()
                DirectCast(id.Obj, AttributeReference).ApplyTransform(m)
            Next
        End Sub

        ''' <summary>Copies of the definition's entities (attribute definitions too), placed by BlockTransform.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            Dim m As Matrix3d = BlockTransform
            For Each id As ObjectId In Definition
                Dim ent As Entity = DirectCast(DirectCast(id.Obj, Entity).Clone(), Entity)
                ent.ApplyTransform(m)
                entitySet.Add(ent)
            Next
        End Sub
    End Class

#End Region

End Namespace
