' Turns an existing customer symbol in an AutoCAD drawing into a configured replacement block. The
' public properties choose the replacement block and an optional DWG to import it from. They also
' decide whether the result takes the layer of the replaced geometry, and whether copied geometry
' switches color, linetype and lineweight to ByBlock. executeFunction runs in one document lock
' and one transaction: it finds or imports the definition, lets the user place a reference with a
' jig, asks for the geometry to adopt, rewrites the definition with that geometry and tags the
' result through addAttForBlockName with the old block name. Each stage runs only after the
' previous one succeeded, and the commit happens only when all did, so a stopped run disposes the
' transaction uncommitted and its database changes are aborted.
Imports TORTERIO.CBox.CBoxToolsCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.CBox.Constants
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Serializable script item whose browsable properties carry Category, DisplayName and Description
''' attributes for a property grid, and whose overrides supply names, descriptions, group and
''' registration data to the base class.
''' </summary>
<Serializable()> Public Class AcScriptObjects_USERSPECDALVOVO_CustSymb_to_SysaroSymb
    Inherits CBoxBase

    ''' <summary>
    ''' Prefix put before the tag of each attribute definition taken over from an exploded customer
    ''' block, so a tag POS becomes CUS_POS; the fixed tag written by addAttForBlockName uses the
    ''' same prefix.
    ''' </summary>
    Private Const AttDefPrefix_CUS As String = "CUS_"

    ''' <summary>
    ''' Property for function
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>name of block that should be inserted</remarks>
    <System.ComponentModel.Browsable(True), _
    System.ComponentModel.DefaultValue(""), _
    System.ComponentModel.Category("Function-Details"), _
    System.ComponentModel.DisplayName("Symbol - BlockName"), _
    System.ComponentModel.Description("Name of SYSARO-Symbol, that should be inserted above the customer symbol." & vbNewLine & _
                                      "Name des SYSARO-Symbols, das über Kundenblock zu setzen ist.")> _
    Public Property SourceBlName As String
        Get
            Return pSourceBlName
        End Get
        Set(value As String)
            ' Whitespace is trimmed, so "  A1 " is stored as "A1"; a value that is empty after
            ' trimming is rejected with a message box and the previous name stays in place.
            If (value.Trim.Length > 0) Then
                pSourceBlName = value.Trim
            Else
                MsgBox("Wert für 'Sourceblock - Name' darf nicht leer sein.")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backing field read directly by executeFunction for the lookup and the import; it starts
    ''' empty until a name is set.
    ''' </summary>
    Private pSourceBlName As String = ""
    ''' <summary>
    ''' Property for function
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>name of drawing file, from which the block should be inserted</remarks>
    <System.ComponentModel.Browsable(True), _
   System.ComponentModel.DefaultValue(""), _
   System.ComponentModel.Category("Function-Details"), _
   System.ComponentModel.DisplayName("Symbol - DwgFileName"), _
   System.ComponentModel.Description("Name of drawing file, from which the SYSARO-symbole should be inserted from" & vbNewLine & _
                                     "Name der DWG-Datei, aus welcher das SYSARO-Symbol zu importieren ist."), _
   System.ComponentModel.Editor(GetType(CBoxTypeConverters.FileSelectTypeEditor_DWG_OPEN), _
                                GetType(System.Drawing.Design.UITypeEditor))> _
  Public Property SourceDwgName As String
        Get
            Return pSourceDwgName
        End Get
        Set(value As String)
            ' Trimmed on every set; when the stored value is empty, executeFunction skips the
            ' template lookup and reports the block as missing.
            pSourceDwgName = value.Trim
        End Set
    End Property
    Private pSourceDwgName As String = ""
    ''' <summary>
    ''' Property for function
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>insert the replacement block on layer of selected block (instead of current layer)</remarks>
    <System.ComponentModel.Browsable(True), _
    System.ComponentModel.Category("Function-Details"), _
    System.ComponentModel.DisplayName("Symbol - Layer"), _
    System.ComponentModel.Description("If checked the new block will be inserted at the layer of the selected/replaced block (instead of the current layer)." & vbNewLine & _
                                      "Wenn aktiviert, wird das neue Symbol auf den Layer des bestehenden zu ersetzenden Blocks gesetzt (statt auf den aktuellen Layer).")> _
    Public Property ToDestLayer As Boolean
        Get
            Return pToDestLayer
        End Get
        Set(value As Boolean)
            pToDestLayer = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True, so unless unchecked the new reference ends up on the layer of the exploded
    ''' block or of the first selected entity.
    ''' </summary>
    Private pToDestLayer As Boolean = True

#Region "geometry color, linetype, lineweight to Byblock"
    ''' <summary>
    ''' Property for function
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>customer geometry color to ByBlock</remarks>
    <System.ComponentModel.Browsable(True), _
    System.ComponentModel.Category("Function-Details"), _
    System.ComponentModel.DisplayName("Geometry - Color to byBlock"), _
    System.ComponentModel.Description("Customer geometry - set color to byBlock" & vbNewLine & _
                                      "Kundengeometrie - Farbe auf vonBlock setzen.")> _
    Public Property ToByblock_Color As Boolean
        Get
            Return pToByblock_Color
        End Get
        Set(value As Boolean)
            pToByblock_Color = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to False; when set, each copied non-attribute entity gets ByBlock color and so
    ''' shows the color of the reference it sits in.
    ''' </summary>
    Private pToByblock_Color As Boolean = False
    ''' <summary>
    ''' Property for function
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>customer geometry linetype to ByBlock</remarks>
    <System.ComponentModel.Browsable(True), _
    System.ComponentModel.Category("Function-Details"), _
    System.ComponentModel.DisplayName("Geometry - Linetype to byBlock"), _
    System.ComponentModel.Description("Customer geometry - set linetype to byBlock" & vbNewLine & _
                                      "Kundengeometrie - Linientyp auf vonBlock setzen.")> _
    Public Property ToByblock_Linetype As Boolean
        Get
            Return pToByblock_Linetype
        End Get
        Set(value As Boolean)
            pToByblock_Linetype = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to False; when set, each copied non-attribute entity gets the linetype name
    ''' byBlock.
    ''' </summary>
    Private pToByblock_Linetype As Boolean = False
    ''' <summary>
    ''' Property for function
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>customer geometry lineweight to ByBlock</remarks>
    <System.ComponentModel.Browsable(True), _
    System.ComponentModel.Category("Function-Details"), _
    System.ComponentModel.DisplayName("Geometry - Lineweight to byBlock"), _
    System.ComponentModel.Description("Customer geometry - set lineweight to byBlock" & vbNewLine & _
                                      "Kundengeometrie - Linienstärke auf vonBlock setzen.")> _
    Public Property ToByblock_Lineweight As Boolean
        Get
            Return pToByblock_Lineweight
        End Get
        Set(value As Boolean)
            pToByblock_Lineweight = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to False; when set, each copied non-attribute entity gets lineweight ByBlock.
    ''' </summary>
    Private pToByblock_Lineweight As Boolean = False
#End Region


    'Function Descriptions
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' Language choice used throughout the class: the short language code is upper-cased
            ' and tested for the prefix DE, so any code beginning with "de" yields German text and
            ' every other code yields English.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Konvertiert Kunden- zu SYSARO-Symbole"
            Else
                Return "Converts Customer- to SYSARO-Symbols"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' Built on AcScriptItemGroupName, so the text reads group name, colon, line break,
                ' then the short title.
                Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Konvertiert Kunden- zu SYSARO-Symbole"
            Else
                Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Converts Customer- to SYSARO-Symbols"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' Group name is picked from a constants table by the integer language code.
            Return CBoxConstants.CBoxGroupName_USERSPECDALVOVO(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            ' Always True, which is also what initAssembly hands back.
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Konvertiert Kunden- zu SYSARO-Symbole"
            Else
                Return "Converts Customer- to SYSARO-Symbols"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim rVal As String = ""
        ' The German branch adds two usage lines after a blank line; the English branch returns
        ' only the title followed by one line break.
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            rVal = "Konvertiert Kunden- zu SYSARO-Symbole."
            rVal &= vbNewLine
            rVal &= vbNewLine & "Diesen hier definierten Block in die Kundenzeichnung über dessen bestehenden Block (gleichen Typs) drüberziehen und einfügen."
            rVal &= vbNewLine & "Es wird dann in dem SYSARO-Block die Kundengraphik übernommen, weitestgehend SYSARO-Attribute angepasst (gleiche Größe, gleicher Stil wie Kundenattribute."
        Else
            rVal = "Converts Customer- to SYSARO-Symbols."
            rVal &= vbNewLine
        End If
        Return rVal
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            ' Fixed comma-separated string handed to the base class; nothing in this class reads
            ' it.
            Return "DALVOVO,TORTERIO_*"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-03-28"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2019-03-28"
        End Get
    End Property

    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        ' Result mirrors AcScriptItemEnabled, which is always True here; should reading it throw,
        ' the initial False is returned.
        Dim doinit As Boolean = False
        Try
            doinit = Me.AcScriptItemEnabled
        Catch ex As Exception

        End Try
        Return doinit
    End Function

#Region "TORTERIORegApp handling"
    ''' <summary>
    ''' Registration name and ID are kept in private fields and exposed read-only through the
    ''' overrides; the name also appears in the not-activated message of executeFunction.
    ''' </summary>
    Private _TORTERIORegAppName As String = "TORTERIO_DrawFunctions_DALVOVO01"
    Public Overrides ReadOnly Property TORTERIORegAppName As String
        Get
            Return _TORTERIORegAppName
        End Get
    End Property

    Private _TORTERIORegAppID As String = "5903"
    Public Overrides ReadOnly Property TORTERIORegAppID As String
        Get
            Return _TORTERIORegAppID
        End Get
    End Property
#End Region

#Region "Function execution"
    ''' <summary>
    ''' Execute Workaround: 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        ' Returns False only when the module is not activated or an exception reaches the outer
        ' Catch. A stage that stops because doit turned False only adds a message, and the run
        ' still returns True. doit carries the outcome through the stages: block lookup, jig
        ' insertion, user selection, rebuild of the definition, and finally the commit.
        Dim rVal As Boolean = True
        'shortcut for current assembly
        Dim ThisAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        'This function is an Autocad-ONLY function.. check for running application
        If Me.IsActivated(ThisAssembly) Then
            'get lock on current document
            Dim Doclock As DocumentLock = Nothing
            'function-wide transaction
            Dim Tr As Transaction = Nothing
            ' Lock and transaction are created inside this Try, so the Finally disposes both on
            ' every path, including an exception.
            Try
                'run only if really needed..
                Dim doit As Boolean = True
                If doit Then
                    ' Lock is taken before the transaction starts and is released after the
                    ' transaction is disposed, in the Finally below.
                    Doclock = AcadDoc.LockDocument
                    'get transaction
                    Tr = AcadDoc.Database.TransactionManager.StartTransaction
                    '>> get source block definition
                    Dim SourceBlDefId As ObjectId = ObjectId.Null
                    If (doit) Then
                        ' The current drawing is searched first; only a valid, non-erased id
                        ' counts as found.
                        SourceBlDefId = getBlockDefByBlockName(pSourceBlName, True, False, AcadDoc.Database, Tr)
                        If SourceBlDefId.IsValid AndAlso Not (SourceBlDefId.IsErased) Then
                            doit = True
                        Else
                            'check in template!
                            If Not String.IsNullOrEmpty(pSourceDwgName) Then
                                ' A result of 0 means the template does not contain the block name.
                                If TemplateDrawingInfo.findBlockNameInTemplate(pSourceDwgName, pSourceBlName) <> 0 Then
                                    ' Import runs with the open transaction passed along; its
                                    ' result counts only if the returned id is valid and not
                                    ' erased.
                                    Dim impBlock As ObjectId = importSymbTableFromDWG(pSourceBlName, pSourceDwgName, "BlockTableID", AcadDoc.Database, Tr)
                                    If impBlock.IsValid AndAlso Not impBlock.IsErased Then
                                        SourceBlDefId = impBlock
                                        doit = True
                                    Else
                                        ' Import gave no usable id, so the run stops here with a
                                        ' message.
                                        doit = False
                                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                            TORTERIOMessaging.MessageAdd2("Keine Blockdefinition '" + SourceBlName & "' in aktueller DWG oder angegebener Vorlagendatei gefunden.")
                                        Else
                                            TORTERIOMessaging.MessageAdd2("No block-definition '" & SourceBlName & "' found (in current dwg-file and also not template file defined)´.")
                                        End If
                                    End If
                                Else
                                    ' Template is named but does not list the block; same message
                                    ' as a failed import.
                                    doit = False
                                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        TORTERIOMessaging.MessageAdd2("Keine Blockdefinition '" + SourceBlName & "' in aktueller DWG oder angegebener Vorlagendatei gefunden.")
                                    Else
                                        TORTERIOMessaging.MessageAdd2("No block-definition '" & SourceBlName & "' found (in current dwg-file and also not template file defined)´.")
                                    End If
                                End If
                            Else
                                ' No template file is configured, so the message only says the
                                ' block was found neither in the drawing nor in a template.
                                doit = False
                                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                    TORTERIOMessaging.MessageAdd2("Keine Blockdefinition '" + SourceBlName & "' in aktueller DWG oder CBox-Vorlagendatei gefunden.")
                                Else
                                    TORTERIOMessaging.MessageAdd2("No block-definition '" & SourceBlName & "' found (in current dwg-file and also not in CBox-template)")
                                End If
                            End If
                        End If
                    End If
                    Dim BlRefNew As ObjectId = ObjectId.Null
                    If (doit) Then
                        ' Jig places a reference of the found definition interactively, starting
                        ' at unit scale and on the current layer, with German prompts for
                        ' insertion point, rotation and scale; an invalid or erased id counts as
                        ' no insertion.
                        BlRefNew = TORTERIOAcadConn.TORTERIOAcadTools_BlockTools.insertBlockJig(AcadDoc.Editor, Tr, SourceBlDefId, 0, True, _
                                                                               New Scale3d(1, 1, 1), False, AcadDoc.Database.Clayer, "Einfügepunkt: ", _
                                                                               "Drehung: ", "Skalierung: ", "", "")
                        If BlRefNew.IsValid AndAlso Not (BlRefNew.IsErased) Then
                            doit = True
                        Else
                            doit = False
                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIOMessaging.MessageAdd2("Kein Ersatzblock eingefügt.")
                            Else
                                TORTERIOMessaging.MessageAdd2("No replacement block inserted.")
                            End If
                        End If
                    End If


                    '>> Get selection by user for new block
                    Dim SelCollIds As ObjectIdCollection = Nothing
                    If doit Then
                        '>> Set new blockreference to invisible (else it would also be part of ss.. and as it's similar to the current user-selected source block)
                        Dim InvisiblNewBlock As BlockReference = Tr.GetObject(BlRefNew, OpenMode.ForWrite)
                        InvisiblNewBlock.Visible = False
                        ' Prompt text is German only; a Nothing or empty result stops the run.
                        SelCollIds = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_byUser_asIDs(AcadDoc.Editor, "Elemente wählen, wie der SYSARO-Block geometrisch auszusehen hat: ", False, "")
                        If Not (SelCollIds Is Nothing) AndAlso SelCollIds.Count > 0 Then
                            doit = True
                        Else
                            doit = False
                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIOMessaging.MessageAdd2("Keine Elemente für Blockgestaltung gewählt.")
                            Else
                                TORTERIOMessaging.MessageAdd2("No objects selected for block-replacement.")
                            End If
                        End If
                        'reset invisibility
                        If Not InvisiblNewBlock.Visible Then
                            InvisiblNewBlock.Visible = True
                        End If
                    End If

                    '>> Modif of new block graphic, attributes, layer
                    If doit Then
                        '>> get shortcuts to objects
                        Dim BlRefNewBlRef As BlockReference = Tr.GetObject(BlRefNew, OpenMode.ForWrite)
                        ' The shared definition itself is opened for write, so every change below
                        ' shows in each reference of this block in the drawing, not only in the
                        ' new one.
                        Dim BlDefNewBlRef As BlockTableRecord = Tr.GetObject(SourceBlDefId, OpenMode.ForWrite)
                        '>> remove contents
                        For Each ItId As ObjectId In BlDefNewBlRef
                            ' Every entity except attribute definitions is erased, so the
                            ' definition keeps its attribute tags but loses all its graphics; the
                            ' adopted geometry then becomes its only graphics.
                            If ItId.IsValid AndAlso Not ItId.IsErased AndAlso Not (ItId.ObjectClass.DxfName = "ATTDEF") Then
                                Dim itDbObj As DBObject = Tr.GetObject(ItId, OpenMode.ForWrite)
                                itDbObj.Erase()
                            End If
                        Next
                        ' Layer for the new reference: taken from the exploded customer block, or
                        ' else from the first valid selected entity; if it stays Null, the
                        ' reference keeps the layer it was placed on.
                        Dim BlRefLaId As ObjectId = ObjectId.Null
                        ' Only a selection of exactly one object that is a block reference is
                        ' treated as a customer symbol and exploded; anything else, including a
                        ' block picked together with other objects, goes to the Else branch and is
                        ' copied entity by entity.
                        If (SelCollIds.Count = 1) AndAlso SelCollIds(0).ObjectClass.DxfName = CBoxConstants.DXFTYPE_INSERT Then
                            Dim SelObj_As_blRef As BlockReference = Tr.GetObject(SelCollIds.Item(0), OpenMode.ForWrite)
                            '>> Insert geometry from customersymbol, exploded
                            Try
                                ' Read before exploding so the layer is still known after the
                                ' reference is erased at the end of this Try.
                                BlRefLaId = SelObj_As_blRef.LayerId
                                '>> add graphic elements
                                Dim colObjs As New DBObjectCollection
                                Dim En As Entity
                                ' Explode fills colObjs with new entities that are not yet in the
                                ' database, placed where the reference shows them; the reference
                                ' itself is left as it is until the explicit Erase below.
                                SelObj_As_blRef.Explode(colObjs)
                                For Each En In colObjs
                                    'Check for Attribute - in case, modify a little
                                    If En.GetType.Equals(GetType(AttributeDefinition)) Then
                                        Dim ATB_s As AttributeDefinition = CType(En, AttributeDefinition)
                                        ' Tag gets the prefix, e.g. POS becomes CUS_POS; attribute
                                        ' definitions keep their own color, linetype and
                                        ' lineweight because the ByBlock switches sit in the Else
                                        ' branch only.
                                        ATB_s.Tag = AttDefPrefix_CUS & ATB_s.Tag
                                    Else
                                        ' ByBlock color method with index 0 makes the piece take
                                        ' the color of the reference it is shown through.
                                        If pToByblock_Color Then En.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByBlock, 0)
                                        If pToByblock_Linetype Then En.Linetype = "byBlock"
                                        If pToByblock_Lineweight Then En.LineWeight = Autodesk.AutoCAD.DatabaseServices.LineWeight.ByBlock
                                    End If
                                    '>> Transform graphic from doc to blockdefinition
                                    En.TransformBy(BlRefNewBlRef.BlockTransform.Inverse)
                                    'add to tables
                                    BlDefNewBlRef.AppendEntity(En)
                                    ' The TransformBy with the inverse block transform above moves
                                    ' world geometry into definition coordinates: with the new
                                    ' reference at (10,5,0), no rotation and scale 1, a world
                                    ' point (12,5,0) lands at (2,0,0) in the definition and so
                                    ' shows again at (12,5,0) through the reference. Appending and
                                    ' then registering with the transaction make the entity belong
                                    ' to the definition and be saved on commit.
                                    Tr.AddNewlyCreatedDBObject(En, True)
                                    'in case of new or existing attdefs: add to ATTREFS
                                    If En.GetType.Equals(GetType(AttributeDefinition)) Then
                                        ' A definition added to a block does not give existing
                                        ' references that attribute, so a matching attribute
                                        ' reference is built on the new reference from each copied
                                        ' definition, positioned by its block transform.
                                        Dim ATTDEF_n As AttributeDefinition = CType(En, AttributeDefinition)
                                        Dim AttRef As New AttributeReference()
                                        'Atribut-Objekt aus der Definition hinzufügen
                                        AttRef.SetAttributeFromBlock(ATTDEF_n, BlRefNewBlRef.BlockTransform)
                                        BlRefNewBlRef.AttributeCollection.AppendAttribute(AttRef)
                                        Tr.AddNewlyCreatedDBObject(AttRef, True)
                                    End If
                                Next
                                '>> Add Attr for old blockname
                                addAttForBlockName(Tr, BlDefNewBlRef, BlRefNewBlRef, SelObj_As_blRef.Name)

                                'now erase old object
                                SelObj_As_blRef.Erase()
                            Catch ex As Exception
                                ' Any failure while exploding or copying stops the run; the
                                ' transaction is then never committed, so the erasures and
                                ' additions made to the definition are aborted with it.
                                doit = False
                                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                    TORTERIOMessaging.MessageAdd2("Kein Zugriff auf Blockelemente des Kundenblocks (URSPRUNG nicht möglich).")
                                Else
                                    TORTERIOMessaging.MessageAdd2("No access to block entities of customer-block (EXPLODE fails)")
                                End If
                            End Try

                        Else
                            ' Free selection: each valid entity is cloned, the clone goes into the
                            ' definition, and the original is erased from the drawing, so the
                            ' geometry moves rather than being duplicated.
                            For Each ItId As ObjectId In SelCollIds
                                If ItId.IsValid AndAlso Not ItId.IsErased Then
                                    Dim ent As Entity = CType(Tr.GetObject(ItId, OpenMode.ForWrite), Entity)
                                    ' Only the first valid entity reached sets the layer; later
                                    ' entities do not change it.
                                    If Not BlRefLaId.IsValid Then BlRefLaId = ent.LayerId
                                    '>> Clone for manip (color change or such)
                                    Dim entClone As Entity = CType(ent.Clone, Entity)
                                    ' Same ByBlock switches as in the explode branch, applied to
                                    ' the clone so only the copy inside the definition changes
                                    ' before the original is erased.
                                    If pToByblock_Color Then entClone.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByBlock, 0)
                                    If pToByblock_Linetype Then entClone.Linetype = "byBlock"
                                    If pToByblock_Lineweight Then entClone.LineWeight = Autodesk.AutoCAD.DatabaseServices.LineWeight.ByBlock
                                    '>> Transform graphic from doc to blockdefinition
                                    entClone.TransformBy(BlRefNewBlRef.BlockTransform.Inverse)
                                    'Einfügen in Block-Table
                                    BlDefNewBlRef.AppendEntity(entClone)
                                    ' Clone is registered like the exploded pieces; after the
                                    ' loop, addAttForBlockName is given an empty name because no
                                    ' block was replaced, so CUS_BLNAME holds empty text.
                                    Tr.AddNewlyCreatedDBObject(entClone, True)
                                    'important: erase as object gras from doc
                                    ent.Erase()
                                End If
                            Next
                            '>> Add Attr for old blockname
                            addAttForBlockName(Tr, BlDefNewBlRef, BlRefNewBlRef, "")
                        End If
                        '>> Set to layer
                        If BlRefLaId.IsValid AndAlso pToDestLayer Then
                            ' Only the reference moves to that layer; entities inside the
                            ' definition keep their own layers.
                            BlRefNewBlRef.LayerId = BlRefLaId
                        End If
                    End If

                    '>> only commit if doit = true!!
                    If doit Then Tr.Commit()
                End If

            Catch ex As Exception
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Fehler in 'executeFunction'.", ex)
                Else
                    TORTERIOMessaging.MessageAdd2("Error during 'executeFunction'.", ex)
                End If
                ' Error is reported together with the exception and the run returns False; the
                ' uncommitted transaction is disposed in the Finally.
                rVal = False
            Finally
                'Dispose of transaction, doclock if necessary
                If Not (Tr Is Nothing) Then
                    ' Disposing a transaction that was never committed aborts it, which is what
                    ' undoes a stopped run; the transaction goes before the lock it was opened
                    ' under.
                    Tr.Dispose()
                    Tr = Nothing
                End If
                If Not (Doclock Is Nothing) Then
                    Doclock.Dispose()
                    Doclock = Nothing
                End If
            End Try
        Else
            ' Not activated: the drawing is not touched, and the message names the registration
            ' name and the assembly name.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly().GetName.Name & ").")
            Else
                TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly().GetName.Name & ").")
            End If
            rVal = False
        End If
        Return rVal
    End Function

    ''' <summary>
    ''' Stores the name of the replaced block on the new symbol. It adds a hidden attribute
    ''' definition with tag CUS_BLNAME to BlDef and a matching attribute reference to BlRef.
    ''' executeFunction calls it once per successful rebuild, with the exploded block's name or an
    ''' empty string.
    ''' </summary>
    Private Sub addAttForBlockName(ByRef TrAct As Transaction, ByRef BlDef As BlockTableRecord, ByRef BlRef As BlockReference, ByVal OldBlockName As String)
        '>> Add Attr for old blockname
        Dim Ins As Point3d = Point3d.Origin
        ' Definition sits at the origin of the block, uses the database's current text style, and
        ' has CUS_BLNAME as both tag and prompt.
        Dim TA_CUSTBLNAME As New AttributeDefinition(Ins, OldBlockName, "CUS_BLNAME", "CUS_BLNAME", BlDef.Database.Textstyle)
        TA_CUSTBLNAME.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByBlock, 0)
        ' Height is 0.1 in definition units, on layer 0 with ByBlock color; Invisible keeps the
        ' text from showing in the drawing.
        TA_CUSTBLNAME.Height = 0.1
        TA_CUSTBLNAME.LayerId = BlDef.Database.LayerZero
        TA_CUSTBLNAME.TextString = OldBlockName
        TA_CUSTBLNAME.Invisible = True
        ' Upgraded only when not already open for write; executeFunction passes both objects
        ' already opened for write.
        If Not BlDef.IsWriteEnabled Then BlDef.UpgradeOpen()
        BlDef.AppendEntity(TA_CUSTBLNAME)
        TrAct.AddNewlyCreatedDBObject(TA_CUSTBLNAME, True)
        'Referenzierenden Attribute-Block-Referenz auf anderer geom erstellen
        Dim AttRef As New AttributeReference()
        'Atribut-Objekt aus der Definition hinzufügen
        AttRef.SetAttributeFromBlock(TA_CUSTBLNAME, BlRef.BlockTransform)
        If Not BlRef.IsWriteEnabled Then BlRef.UpgradeOpen()
        ' SetAttributeFromBlock placed the attribute with BlRef's transform, so it sits at the
        ' reference's insertion point like the other attributes added in executeFunction.
        BlRef.AttributeCollection.AppendAttribute(AttRef)
        TrAct.AddNewlyCreatedDBObject(AttRef, True)
    End Sub
#End Region

End Class
