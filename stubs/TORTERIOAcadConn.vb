' Stand-in for the maker's helper library TORTERIO.TORTERIOAcadConn (not available here): the drawing
' helpers that the functions call, each doing what its name says on the AutoCAD stand-in.

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace TORTERIO.TORTERIOAcadConn

    Public Class TORTERIOAcConn

        ''' <summary>The database of the active document; Nothing when no drawing is open.</summary>
        Public Shared ReadOnly Property AcadDocDatabase_Current As Database
            Get
                Return Application.DocumentManager.MdiActiveDocument?.Database
            End Get
        End Property

    End Class

    Public Class TORTERIOAcTools

        Public Shared Function getModelSpace(TrAct As Transaction, Db As Database, Mode As OpenMode) As BlockTableRecord
            Dim bt As BlockTable = TrAct.GetObject(Db.BlockTableId, OpenMode.ForRead)
            Return TrAct.GetObject(bt(BlockTableRecord.ModelSpace), Mode)
        End Function

        ''' <summary>The effective name: for a dynamic reference the name of its dynamic block definition.</summary>
        Public Shared Function getBlockName(TrAct As Transaction, BlRef As BlockReference, IsDynamic As Boolean) As String
            If IsDynamic Then
                Return DirectCast(TrAct.GetObject(BlRef.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord).Name
            End If
            Return BlRef.Name
        End Function

        ''' <summary>The id of the block definition of that name; ObjectId.Null when there is none.</summary>
        Public Shared Function BlockRecTableID(TrAct As Transaction, Db As Database, BlockName As String, IncludeErased As Boolean) As ObjectId
            Dim bt As BlockTable = TrAct.GetObject(Db.BlockTableId, OpenMode.ForRead)
            If bt.Has(BlockName) Then Return bt(BlockName)
            Return ObjectId.Null
        End Function

        Public Shared Function getBlockDef(TrAct As Transaction, Db As Database, BlockName As String, Mode As OpenMode) As BlockTableRecord
            Dim id As ObjectId = BlockRecTableID(TrAct, Db, BlockName, False)
            If id.IsNull Then Return Nothing
            Return TrAct.GetObject(id, Mode)
        End Function

        ''' <summary>
        ''' Inserts a reference of the named block into InsSpace, on the layer, with the definition's
        ''' attributes as attribute references when WithAttributes. Reports a failure with MsgType
        ''' and returns ObjectId.Null.
        ''' </summary>
        Public Shared Function BlockRefInsert(TrAct As Transaction, InsSpace As BlockTableRecord, BlockName As String, InsPoint As Point3d, LayerId As ObjectId, Scale As Scale3d, Rotation As Double, WithAttributes As Boolean, MsgType As MsgTypes) As ObjectId
            Try
                Dim def As BlockTableRecord = getBlockDef(TrAct, InsSpace.Database, BlockName, OpenMode.ForRead)
                If def Is Nothing Then
                    MessageAdd2("Block '" & BlockName & "' not found / Block nicht gefunden.", Nothing, MsgType)
                    Return ObjectId.Null
                End If
                Dim br As New BlockReference(InsPoint, def.ObjectId) With {.ScaleFactors = Scale, .Rotation = Rotation}
                If LayerId.IsValid Then br.LayerId = LayerId
                If Not InsSpace.IsWriteEnabled Then InsSpace.UpgradeOpen()
                InsSpace.AppendEntity(br)
                TrAct.AddNewlyCreatedDBObject(br, True)
                If WithAttributes Then
                    For Each id As ObjectId In def
                        Dim attDef As AttributeDefinition = TryCast(TrAct.GetObject(id, OpenMode.ForRead), AttributeDefinition)
                        If attDef IsNot Nothing AndAlso Not attDef.Constant Then
                            Dim attRef As New AttributeReference()
                            attRef.SetAttributeFromBlock(attDef, br.BlockTransform)
                            br.AttributeCollection.AppendAttribute(attRef)
                            TrAct.AddNewlyCreatedDBObject(attRef, True)
                        End If
                    Next
                End If
                Return br.ObjectId
            Catch ex As Exception
                MessageAdd2("Error inserting block '" & BlockName & "' / Fehler beim Einfügen des Blocks.", ex, MsgType)
                Return ObjectId.Null
            End Try
        End Function

        ''' <summary>Moves the reference to NewPosition by a displacement matrix, which moves its attributes too.</summary>
        Public Shared Sub BlockRefMove(TrAct As Transaction, BlRef As BlockReference, NewPosition As Point3d)
            If Not BlRef.IsWriteEnabled Then BlRef.UpgradeOpen()
            BlRef.TransformBy(Matrix3d.Displacement(BlRef.Position.GetVectorTo(NewPosition)))
        End Sub

        ''' <summary>Moves the reference to NewPosition by setting its position and each attribute's position.</summary>
        Public Shared Sub BlockRefMove_noMatrix(TrAct As Transaction, BlRef As BlockReference, NewPosition As Point3d)
            Dim delta As Vector3d = BlRef.Position.GetVectorTo(NewPosition)
            If Not BlRef.IsWriteEnabled Then BlRef.UpgradeOpen()
            BlRef.Position = NewPosition
            For Each id As ObjectId In BlRef.AttributeCollection
                Dim att As AttributeReference = TrAct.GetObject(id, OpenMode.ForWrite)
                att.Position = att.Position + delta
            Next
        End Sub

        Private Shared Function findAttRef(TrAct As Transaction, AttColl As AttributeCollection, Matches As Func(Of String, Boolean), Mode As OpenMode) As AttributeReference
            For Each id As ObjectId In AttColl
                If id.IsErased Then Continue For
                Dim att As AttributeReference = TrAct.GetObject(id, OpenMode.ForRead)
                If Matches(att.Tag.ToUpper()) Then
                    If Mode = OpenMode.ForWrite AndAlso Not att.IsWriteEnabled Then att.UpgradeOpen()
                    Return att
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>The attribute reference with that tag (any case); Nothing when there is none.</summary>
        Public Shared Function BlockRefGetAttRef(TrAct As Transaction, AttColl As AttributeCollection, Tag As String, Optional Mode As OpenMode = OpenMode.ForRead) As AttributeReference
            Return findAttRef(TrAct, AttColl, Function(t) t = Tag.ToUpper(), Mode)
        End Function

        ''' <summary>The first attribute reference whose tag matches the Like pattern (any case).</summary>
        Public Shared Function BlockRefGetAttRefLike(TrAct As Transaction, AttColl As AttributeCollection, TagPattern As String, Optional Mode As OpenMode = OpenMode.ForRead) As AttributeReference
            Return findAttRef(TrAct, AttColl, Function(t) t Like TagPattern.ToUpper(), Mode)
        End Function

        ''' <summary>Sets the value of the attribute with that tag; False when there is none. AsUpperCase writes the value in capitals, ReportMissing reports a missing tag.</summary>
        Public Shared Function BlockRefSetAttValue(TrAct As Transaction, AttColl As AttributeCollection, Tag As String, Value As String, AsUpperCase As Boolean, ReportMissing As Boolean) As Boolean
            Dim att As AttributeReference = BlockRefGetAttRef(TrAct, AttColl, Tag, OpenMode.ForWrite)
            If att Is Nothing Then
                If ReportMissing Then MessageAdd2("Attribute '" & Tag & "' not found / Attribut nicht gefunden.", Nothing, MsgTypes.Warning)
                Return False
            End If
            att.TextString = If(AsUpperCase, Value.ToUpper(), Value)
            Return True
        End Function

        Private Shared Function findDynProp(BlRef As BlockReference, PropName As String) As DynamicBlockReferenceProperty
            For Each prop As DynamicBlockReferenceProperty In BlRef.DynamicBlockReferencePropertyCollection
                If prop.PropertyName.ToUpper() = PropName.ToUpper() Then Return prop
            Next
            Return Nothing
        End Function

        ''' <summary>The value of the dynamic property of that name; Nothing when the reference has none.</summary>
        Public Shared Function BlockRefGetDynamicPropValue(BlRef As BlockReference, PropName As String) As Object
            Dim prop As DynamicBlockReferenceProperty = findDynProp(BlRef, PropName)
            Return If(prop Is Nothing, Nothing, prop.Value)
        End Function

        ''' <summary>Sets the dynamic property of that name; False (and IsReadOnly when so) when it can't be set.</summary>
        Public Shared Function BlockRefSetDynamicPropValue(BlRef As BlockReference, PropName As String, Value As Object, ByRef IsReadOnly As Boolean) As Boolean
            Dim prop As DynamicBlockReferenceProperty = findDynProp(BlRef, PropName)
            If prop Is Nothing Then Return False
            IsReadOnly = prop.ReadOnly
            If IsReadOnly Then Return False
            If Not BlRef.IsWriteEnabled Then BlRef.UpgradeOpen()
            prop.Value = Value
            Return True
        End Function

        ''' <summary>The point the text is placed by (the stand-in's texts are left-aligned: their position).</summary>
        Public Shared Function getTextPositionPoint(Txt As DBText) As Point3d
            Return Txt.Position
        End Function

        ''' <summary>
        ''' Asks the user to pick entities; Nothing when nothing was picked. Filter, when given, is a
        ''' comma-separated list of DXF names that the picked entities must have.
        ''' </summary>
        Public Shared Function getSelectionSet_byUser_asIDs(Ed As Editor, Prompt As String, SingleOnly As Boolean, Filter As String) As ObjectIdCollection
            Dim res As PromptSelectionResult = Ed.GetSelection(New PromptSelectionOptions With {.MessageForAdding = Prompt, .SingleOnly = SingleOnly})
            If res.Status <> PromptStatus.OK Then Return Nothing
            Dim ids As New ObjectIdCollection
            For Each id As ObjectId In res.Value.GetObjectIds()
                If Filter.Length = 0 OrElse Filter.ToUpper().Split(","c).Contains(id.ObjectClass.DxfName) Then ids.Add(id)
            Next
            Return ids
        End Function

    End Class

    Public Class TORTERIOAcadTools_BlockTools

        ''' <summary>
        ''' Lets the user place a reference of the block: asks for the insertion point and, when asked
        ''' for, the rotation (degrees) and the scale, then inserts it with the definition's attributes
        ''' on the layer in the current space. An empty answer, or no valid definition, inserts
        ''' nothing and returns ObjectId.Null. Keywords are not offered.
        ''' </summary>
        Public Shared Function insertBlockJig(Ed As Editor, TrAct As Transaction, BlockDefId As ObjectId, Rotation As Double, AskRotation As Boolean, Scale As Scale3d, AskScale As Boolean, LayerId As ObjectId, PromptPoint As String, PromptRotation As String, PromptScale As String, Keywords As String, KeywordDefault As String) As ObjectId
            If Not BlockDefId.IsValid OrElse BlockDefId.IsErased Then Return ObjectId.Null
            Dim pt As PromptPointResult = Ed.GetPoint(New PromptPointOptions(PromptPoint))
            If pt.Status <> PromptStatus.OK Then Return ObjectId.Null
            If AskRotation Then
                Dim rot As PromptDoubleResult = Ed.GetAngle(New PromptAngleOptions(PromptRotation))
                If rot.Status <> PromptStatus.OK Then Return ObjectId.Null
                Rotation = rot.Value
            End If
            If AskScale Then
                Dim sc As PromptDoubleResult = Ed.GetDouble(New PromptDoubleOptions(PromptScale))
                If sc.Status <> PromptStatus.OK Then Return ObjectId.Null
                Scale = New Scale3d(sc.Value)
            End If
            Dim def As BlockTableRecord = TrAct.GetObject(BlockDefId, OpenMode.ForRead)
            Dim space As BlockTableRecord = TrAct.GetObject(Ed.Document.Database.CurrentSpaceId, OpenMode.ForWrite)
            Return TORTERIOAcTools.BlockRefInsert(TrAct, space, def.Name, pt.Value, LayerId, Scale, Rotation, True, MsgTypes.Stop)
        End Function

    End Class

End Namespace
