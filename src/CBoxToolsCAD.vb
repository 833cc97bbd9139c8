Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' Drawing tools shared by the CBox modules.
''' </summary>
Public Class CBoxToolsCAD

    ''' <summary>
    ''' Constants shared by the CBox modules. Name arrays hold English at index 0 and German at
    ''' index 1 (see CBoxBase.LanguageCodeAsInt).
    ''' </summary>
    Public Class CBoxConstants
        Public Shared ReadOnly CBoxGroupName_USERSPECDALVOVO As String() = {"User specific: DALVOVO", "Benutzerspezifisch: DALVOVO"}

        ''' <summary>
        ''' Characters AutoCAD refuses in a symbol name (layer, block, ...).
        ''' </summary>
        Public Shared ReadOnly DisallowedCharForNAMES As Char() = {"<"c, ">"c, "/"c, "\"c, """"c, ":"c, ";"c, "?"c, "*"c, "|"c, ","c, "="c, "`"c}

        Public Const ACADMSG_STOP As TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes = TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Stop
        Public Const ACADMSG_WARNING As TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes = TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning

        ''' <summary>
        ''' DXF name of a block reference (ObjectId.ObjectClass.DxfName).
        ''' </summary>
        Public Const DXFTYPE_INSERT As String = "INSERT"
    End Class

    ''' <summary>
    ''' Returns the id of the layer LayerName, created (colour 7) when missing. With SetCurrent the
    ''' layer becomes the drawing's current layer.
    ''' </summary>
    Public Shared Function createLayer(ByRef TrAct As Transaction, ByRef Db As Database, ByVal LayerName As String, ByVal SetCurrent As Boolean) As ObjectId
        Dim LayTbl As LayerTable = CType(TrAct.GetObject(Db.LayerTableId, OpenMode.ForRead), LayerTable)
        Dim LayId As ObjectId
        If LayTbl.Has(LayerName) Then
            LayId = LayTbl.Item(LayerName)
        Else
            Dim LayRec As New LayerTableRecord()
            LayRec.Name = LayerName
            LayRec.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, 7)
            LayTbl.UpgradeOpen()
            LayId = LayTbl.Add(LayRec)
            TrAct.AddNewlyCreatedDBObject(LayRec, True)
        End If
        If SetCurrent Then Db.Clayer = LayId
        Return LayId
    End Function

    ''' <summary>
    ''' Inserts a reference of the block definition BlockDefId, with the definition's attributes,
    ''' into InsSpace on the layer LayerId. Returns ObjectId.Null on failure.
    ''' </summary>
    Public Shared Function insertBlockRef(ByVal BlockDefId As ObjectId, ByRef InsSpace As BlockTableRecord, ByVal Pos As Point3d, ByVal Rotation As Double, ByVal Scale As Scale3d, ByVal LayerId As ObjectId, ByRef Db As Database, ByRef TrAct As Transaction) As ObjectId
        Dim BlDef As BlockTableRecord = CType(TrAct.GetObject(BlockDefId, OpenMode.ForRead), BlockTableRecord)
        Return TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(TrAct, InsSpace, BlDef.Name, Pos, LayerId, Scale, Rotation, True, CBoxConstants.ACADMSG_STOP)
    End Function

    ''' <summary>
    ''' Returns the id of the block definition BlockName, ObjectId.Null when missing. With
    ''' IncludeErased an erased definition may be returned (the caller checks IsErased); with
    ''' CaseSensitive the definition's name must match in case too.
    ''' </summary>
    Public Shared Function getBlockDefByBlockName(ByVal BlockName As String, ByVal IncludeErased As Boolean, ByVal CaseSensitive As Boolean, ByRef Db As Database, ByRef TrAct As Transaction) As ObjectId
        Dim BlId As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRecTableID(TrAct, Db, BlockName, IncludeErased)
        If CaseSensitive AndAlso BlId.IsValid AndAlso Not BlId.IsErased Then
            If CType(TrAct.GetObject(BlId, OpenMode.ForRead), BlockTableRecord).Name <> BlockName Then
                BlId = ObjectId.Null
            End If
        End If
        Return BlId
    End Function

    ''' <summary>
    ''' Copies the record SymbName of the symbol table SymbTableName ("BlockTableID" = block table)
    ''' from the drawing DwgFileName into Db. Returns the new record's id, ObjectId.Null on failure.
    ''' A record of that name already in Db is kept (DuplicateRecordCloning.Ignore).
    ''' </summary>
    Public Shared Function importSymbTableFromDWG(ByVal SymbName As String, ByVal DwgFileName As String, ByVal SymbTableName As String, ByRef Db As Database, ByRef TrAct As Transaction) As ObjectId
        Dim RetId As ObjectId = ObjectId.Null
        If SymbTableName.ToUpper <> "BLOCKTABLEID" Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Symbol table '" & SymbTableName & "' not supported / Symboltabelle nicht unterstützt.", Nothing, CBoxConstants.ACADMSG_WARNING)
            Return RetId
        End If
        Dim SideDb As New Database(False, True)
        Try
            SideDb.ReadDwgFile(DwgFileName, System.IO.FileShare.Read, True, "")
            Using SideTr As Transaction = SideDb.TransactionManager.StartTransaction()
                Dim SideBlTbl As BlockTable = CType(SideTr.GetObject(SideDb.BlockTableId, OpenMode.ForRead), BlockTable)
                If SideBlTbl.Has(SymbName) Then
                    Dim SideId As ObjectId = SideBlTbl.Item(SymbName)
                    Dim Ids As New ObjectIdCollection()
                    Ids.Add(SideId)
                    Dim Mapping As New IdMapping()
                    SideDb.WblockCloneObjects(Ids, Db.BlockTableId, Mapping, DuplicateRecordCloning.Ignore, False)
                    RetId = Mapping(SideId).Value
                End If
                SideTr.Commit()
            End Using
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error importing '" & SymbName & "' from '" & DwgFileName & "' / Fehler beim Import aus Vorlage.", ex, CBoxConstants.ACADMSG_WARNING)
            RetId = ObjectId.Null
        Finally
            SideDb.Dispose()
        End Try
        Return RetId
    End Function

End Class
