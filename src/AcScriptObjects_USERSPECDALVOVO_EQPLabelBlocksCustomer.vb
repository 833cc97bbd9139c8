' Reads equipment data from the SYSARO_* sheets of an Excel workbook and places attribute label
' blocks for the equipment found inside drawing border inserts in model space. executeFunction
' loads each qualifying sheet into a DataSet table. Inside one document lock and transaction, it
' collects border inserts through the two filters, erases earlier label inserts named after a
' loaded sheet, and hands each equipment item to the first border that contains it. For every
' border, it then calls one of two layout routines of the nested myBorderBlockItem, chosen by
' BlockNameAndAttNameFromXLS. Both routines fill attributes through updateBlockFromTableColumns
' and read their distances and layer from the outer instance passed in as myBaseProperties.
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.CBox.CBoxToolsCAD
Imports TORTERIO.CBox.EQPLabelBlockGlobals
Imports System.ComponentModel
Imports OfficeOpenXml
Imports System.Drawing.Design


''' <summary>
''' The public properties below are the settings of this function. executeFunction reads them
''' directly, and the nested myBorderBlockItem reads the layout distances and layer name through the
''' instance handed to it as myBaseProperties.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_USERSPECDALVOVO_EQPLabelBlocksCustomer
    Inherits CBoxBase

    ''' <summary>
    ''' Configured workbook path. executeFunction uses it only when it is non-empty, exists and ends
    ''' in .xlsx; otherwise it falls back to a name built by getFileNameXLSX.
    ''' </summary>
    Private pEquipmentXLSXFileName As String = ""

    ''' <summary>
    ''' Sheet rows are 1-based, as EPPlus Cells(row, col) expects. With the defaults, row 11 holds
    ''' the attribute names, row 12 an optional unit, and data starts at row 14, so row 13 is never
    ''' read.
    ''' </summary>
    Private pXLSXSheetRow_AttNameLine1 As Integer = 11
    Private pXLSXSheetRow_AttNameLine2 As Integer = 12
    ''' <summary>
    ''' Joins header and unit into one column name; for example, header "FLOW" with unit "m3/h"
    ''' gives "FLOW|m3/h". updateBlockFromTableColumns matches an attribute tag against the part
    ''' before this separator.
    ''' </summary>
    Private Const cXLSXAttNameSeparator As String = "|"
    Private pXLSXSheetRow_DataStart As Integer = 14

    ''' <summary>
    ''' Layout distances are in drawing units and measured from the extents of the border insert.
    ''' With the defaults, the first label starts 20 right of the border's left edge and 5 below its
    ''' top edge.
    ''' </summary>
    Private pEQPLabelBlocks_DistFromLeft As Double = 20.0
    ''' <summary>
    ''' A label row wraps once a label's right edge passes the border's right edge minus this value.
    ''' When it is zero or negative, the first X is taken from the right edge instead of the left.
    ''' </summary>
    Private pEQPLabelBlocks_DistFromRight As Double = 185.0
    Private pEQPLabelBlocks_DistFromTop As Double = 5.0
    Private Const cEQPLabelBlocks_DistFromBottom As Double = 5.0
    ''' <summary>
    ''' The horizontal gap is added only once, when the first item of a new group is placed. The
    ''' vertical gap is added below the row height on every wrap.
    ''' </summary>
    Private pEQPLabelBlocks_DistBetweenGroupsX As Double = 10.0 'EQPLABELBLOCKS_DISTANCESX
    Private pEQPLabelBlocks_DistBetweenLinesY As Double = 10.0 'EQPLABELBLOCKS_DISTANCESY
    Private Const cEQPLabelBlocks_StartTop As Boolean = True
    ''' <summary>
    ''' Selects the layout: False inserts one block named exactly like the item's group per item,
    ''' and True inserts a &lt;group&gt;_HEADER block followed by &lt;group&gt;_VALUES blocks.
    ''' </summary>
    Private pBlockNameAndAttNameFromXLS As Boolean = False

    ''' <summary>
    ''' Passed unchanged to myEquipmentBlockItem.getEquipmentBlockItem while model space is scanned
    ''' for equipment.
    ''' </summary>
    Private pBlockNameStartsWithSYSARO As Boolean = True

    ''' <summary>
    ''' Every label block is inserted on this layer; its id comes from createLayer, which each
    ''' border's layout calls once before placing labels.
    ''' </summary>
    Private pEQPLabelBlock_LayerName As String = "RBEQAPMA-0E" 'EQPLABELBLOCKS_LAYER

    ''' <summary>
    ''' Both filters go through pValInList while border inserts are collected. The block filter is
    ''' compared with the upper-cased block name, and the layer filter with the layer name as it
    ''' stands.
    ''' </summary>
    Private pDWGBorderBlock_BlockNameFilter As String = ""
    Private pDWGBorderBlock_LayerNameFilter As String = ""



#Region "Script-Module-Base"

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            Return "EQPLabelBlocksCustomer"
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            Return AcScriptItemGroupName & ": " & _
                    vbNewLine & _
                    "EQPLabelBlocksCustomer: Creation of Label-Blocks for Equipment (use customer blocks: " & _
                        "BlockName = XLSX-SheetName, " & _
                        "AttributeNames = XLSXSheet-HeaderNames" & _
                        ")."
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxConstants.CBoxGroupName_USERSPECDALVOVO(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property


    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "DALVOVO,TORTERIO_*"
        End Get
    End Property

    ''' <summary>
    ''' Reports the module as loadable exactly when AcScriptItemEnabled is True; an exception while
    ''' reading it leaves the result False.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim RetVal As Boolean = False
        Try
            RetVal = AcScriptItemEnabled
        Catch ex As Exception
        End Try
        Return RetVal
    End Function

#End Region

#Region "Function-Specific Properties"

    ''' <summary>
    ''' This name also appears in the "module not activated" message that executeFunction writes
    ''' when activation fails.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "TORTERIO_DrawFunctions_DALVOVO01"

    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5903"


#End Region 'Function-Specific Properties


#Region "Property-Filters"

    ''' <summary>
    ''' Filter for BorderBlock-BlockNames (to find/select block-insertions representing borders), Wildchar allowed
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("Borderblock: BlockNameFilter")> _
    <Description("Filter for BorderBlock-BlockNames (to find/select block-insertions representing borders), Wildchar allowed, multiple different blocknames separated with comma (,).")> _
    <Category("Function-Details")> _
    Public Property DWGBorderBlock_BlockNameFilter() As String
        Get
            Return pDWGBorderBlock_BlockNameFilter
        End Get
        Set(ByVal value As String)
            ' A blank entry is turned into "*", so the stored filter is never empty; any other
            ' entry is stored trimmed.
            If value.Trim.Length = 0 Then value = "*"
            pDWGBorderBlock_BlockNameFilter = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' Filter for BorderBlock-LayerNames (to find/select block-insertions representing borders), Wildchar allowed
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("Borderblock: LayerNameFilter")> _
    <Description("Filter for BorderBlock-LayerNames (to find/select block-insertions representing borders), Wildchar allowed, multiple different layernames separated with comma (,).")> _
    <Category("Function-Details")> _
    Public Property DWGBorderBlock_LayerNameFilter() As String
        Get
            Return pDWGBorderBlock_LayerNameFilter
        End Get
        Set(ByVal value As String)
            ' Same rule as the block filter: a blank entry becomes "*", anything else is stored
            ' trimmed.
            If value.Trim.Length = 0 Then value = "*"
            pDWGBorderBlock_LayerNameFilter = value.Trim()
        End Set
    End Property

#End Region

#Region "Function-Property-Layer"

    ''' <summary>
    ''' Name of Layer to insert the label blocks
    ''' </summary>
    <Browsable(True)> _
    <DefaultValue("TEXT")> _
    <DisplayName("LayerName")> _
    <Description("Name of Layer to insert the label blocks.")> _
    <Category("Function-Details")> _
    Public Property EQPLabelBlock_LayerName() As String
        Get
            Return pEQPLabelBlock_LayerName
        End Get
        Set(ByVal value As String)
            ' A blank name, or one containing any of the disallowed characters, is refused with a
            ' message, and the previous layer name stays in place; only a passing name is stored,
            ' trimmed.
            If value.Trim.Length = 0 Then
                MsgBox("Layername entered is not valid (length of name = 0)")
            ElseIf Not (value.Trim.IndexOfAny(CBoxConstants.DisallowedCharForNAMES) < 0) Then
                MsgBox("Layername entered contains invalid characters (not allowed: '" & CBoxConstants.DisallowedCharForNAMES & "').")
            Else
                pEQPLabelBlock_LayerName = value.Trim()
            End If
        End Set
    End Property

#End Region 'Function-Property-Layer

#Region "Function-Properties-General"

    ''' <summary>
    ''' Distance of the first block from the left margin of the Drawing-Border
    ''' </summary>
    <Browsable(True)> _
    <DefaultValue(20.0)> _
    <DisplayName("Distance first Block: from LEFT")> _
    <Description("Distance of the first block from the left margin of the Drawing-Border.")> _
    <Category("Function-Details")> _
    Public Property EQPLabelBlocks_DistFromLeft() As Double
        Get
            Return pEQPLabelBlocks_DistFromLeft
        End Get
        Set(ByVal value As Double)
            pEQPLabelBlocks_DistFromLeft = value
        End Set
    End Property

    ''' <summary>
    ''' Distance of the first block from the top margin of the Drawing-Border
    ''' </summary>
    <Browsable(True)> _
    <DefaultValue(5.0)> _
    <DisplayName("Distance first Block: from TOP")> _
    <Description("Distance of the first block from the top margin of the Drawing-Border.")> _
    <Category("Function-Details")> _
    Public Property EQPLabelBlocks_DistFromTop() As Double
        Get
            Return pEQPLabelBlocks_DistFromTop
        End Get
        Set(ByVal value As Double)
            pEQPLabelBlocks_DistFromTop = value
        End Set
    End Property

    ''' <summary>
    ''' Minimal Distance between last block and the right margin of the Drawing-Border.
    ''' Otherwise a new line of label blocks will be started
    ''' </summary>
    <Browsable(True)> _
    <DefaultValue(185.0)> _
    <DisplayName("Distance last Block: from RIGHT")> _
    <Description("Minimal Distance between last block and the right margin of the Drawing-Border." & vbNewLine & _
                    "Otherwise a new line of label blocks will be started.")> _
    <Category("Function-Details")> _
    Public Property EQPLabelBlocks_DistFromRight() As Double
        Get
            Return pEQPLabelBlocks_DistFromRight
        End Get
        Set(ByVal value As Double)
            pEQPLabelBlocks_DistFromRight = value
        End Set
    End Property

    ''' <summary>
    ''' Distance between the label-blocks from one group to the other
    ''' Otherwise a new line of label blocks will be started
    ''' </summary>
    <Browsable(True)> _
    <DefaultValue(10.0)> _
    <DisplayName("Distance between Groups (horizontal)")> _
    <Description("Distance between the label-blocks from one group to the other." & vbNewLine & _
                    "Otherwise a new line of label blocks will be started.")> _
    <Category("Function-Details")> _
    Public Property EQPLabelBlocks_DistBetweenGroupsX() As Double  'EQPLABELBLOCKS_DISTANCESX
        Get
            Return pEQPLabelBlocks_DistBetweenGroupsX
        End Get
        Set(ByVal value As Double)
            pEQPLabelBlocks_DistBetweenGroupsX = value
        End Set
    End Property

    ''' <summary>
    ''' Distance between one row of label-blocks to the next one
    ''' </summary>
    <Browsable(True)> _
    <DefaultValue(10.0)> _
    <DisplayName("Distance between Rows (vertical)")> _
    <Description("Distance between one row of label-blocks to the next one.")> _
    <Category("Function-Details")> _
    Public Property EQPLabelBlocks_DistBetweenLinesY() As Double  'EQPLABELBLOCKS_DISTANCESY
        Get
            Return pEQPLabelBlocks_DistBetweenLinesY
        End Get
        Set(ByVal value As Double)
            pEQPLabelBlocks_DistBetweenLinesY = value
        End Set
    End Property

    <Browsable(True)> _
    <DisplayName("XLSXFile: FileName Equiment-Details")> _
    <Description("Name of an Excel file that hold the equipment details." & vbNewLine & _
                    "If file is not specified it will be requested during the function execution.")> _
    <Category("Function-Details")> _
    <Editor(GetType(Filtered_OpenFileNameEditor), GetType(UITypeEditor))> _
    Public Property TemplateFullName() As String
        Get
            Return Me.pEquipmentXLSXFileName
        End Get
        Set(ByVal value As String)
            ' The trimmed value is stored before the checks below run, and those checks only show
            ' messages. The missing-file message appears only while pIsActivated is set.
            ' executeFunction repeats the existence and extension tests before it opens anything.
            pEquipmentXLSXFileName = value.Trim()

            If pEquipmentXLSXFileName.Length = 0 Then
                'if name is empty, no further check is done    
            ElseIf Not pEquipmentXLSXFileName.ToUpper().EndsWith(".XLSX") Then
                MsgBox("File specified in 'XLSXFile: FileName Equiment-Details' is not a XLSX file.")
            ElseIf Not My.Computer.FileSystem.FileExists(value.Trim()) Then
                If pIsActivated Then
                    MsgBox("File specified in 'XLSXFile: FileName Equiment-Details' does not exist, filename is invalid.")
                Else
                End If
            Else
                pEquipmentXLSXFileName = value.Trim()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Values of zero or below are refused with a message and the stored row stays unchanged. The
    ''' unit row and the first data row follow the same rule.
    ''' </summary>
    <Browsable(True)> _
    <DefaultValue(11)> _
    <DisplayName("XLSXFile: SheetRow AttName")> _
    <Description("Row/Line in XLSX-Sheet which contains the header/attribute-name")> _
    <Category("Function-Details")> _
    Public Property XLSXSheetRow_AttNameLine1() As Integer 'XLSX_ATTNAMELINE1
        Get
            Return pXLSXSheetRow_AttNameLine1
        End Get
        Set(ByVal value As Integer)
            If value > 0 Then
                pXLSXSheetRow_AttNameLine1 = value
            Else
                MsgBox("Value of 'XLSXFile: SheetRow AttName' has to be > 0.")
            End If
        End Set
    End Property

    ''' <summary>
    ''' When the cell in this row is empty for a column, the column name is the header text alone;
    ''' otherwise it becomes header|unit.
    ''' </summary>
    <Browsable(True)> _
    <DefaultValue(12)> _
    <DisplayName("XLSXFile: SheetRow Unit")> _
    <Description("Row/Line in XLSX-Sheet which contains the unit for the value.")> _
    <Category("Function-Details")> _
    Public Property XLSXSheetRow_AttNameLine2() As Integer 'XLSX_ATTNAMELINE2
        Get
            Return pXLSXSheetRow_AttNameLine2
        End Get
        Set(ByVal value As Integer)
            If value > 0 Then
                pXLSXSheetRow_AttNameLine2 = value
            Else
                MsgBox("Value of 'XLSXFile: SheetRow Unit' has to be > 0.")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Data is read from this row downward and stops at the first row that is blank across all
    ''' header columns.
    ''' </summary>
    <Browsable(True)> _
    <DefaultValue(14)> _
    <DisplayName("XLSXFile: SheetRow 1stData")> _
    <Description("Row/Line in XLSX-Sheet where data values starts.")> _
    <Category("Function-Details")> _
    Public Property XLSXSheetRow_DataStart() As Integer 'XLSX_DATALINE
        Get
            Return pXLSXSheetRow_DataStart
        End Get
        Set(ByVal value As Integer)
            If value > 0 Then
                pXLSXSheetRow_DataStart = value
            Else
                MsgBox("Value of 'XLSXFile: SheetRow 1stData' has to be > 0.")
            End If
        End Set
    End Property

    ''' <summary>
    ''' When True, executeFunction calls createEquipmentDetailBlocks2 for every border; when False,
    ''' it calls createEquipmentDetailBlocks.
    ''' </summary>
    <Browsable(True)> _
    <DefaultValue(False)> _
    <DisplayName("Blockname and Attname from XLS (version 2 of that function)")> _
    <Description(".")> _
    <Category("Function-Details")> _
    Public Property BlockNameAndAttNameFromXLS() As Boolean
        Get
            Return pBlockNameAndAttNameFromXLS
        End Get
        Set(ByVal value As Boolean)
            pBlockNameAndAttNameFromXLS = value
        End Set
    End Property

    <Browsable(True)> _
    <DefaultValue(True)> _
    <DisplayName("Blockname starts with SYSARO_")> _
    <Description("If only blocks with name SYSARO_* should be scanned as equipments")> _
    <Category("Function-Details")> _
    Public Property BlockNameStartsWithSYSARO() As Boolean
        Get
            Return pBlockNameStartsWithSYSARO
        End Get
        Set(ByVal value As Boolean)
            pBlockNameStartsWithSYSARO = value
        End Set
    End Property

#End Region 'Function-Properties-General

#Region "Class-Border-Item-extension"

    ''' <summary>
    ''' Item for every borderblock, each item holds a collection with the equipment items in the current border
    ''' </summary>
    Friend Class myBorderBlockItem
        Inherits myBorderBlockItemBase

        ''' <summary>
        ''' These suffixes must match the block definitions in the drawing. They are also stripped
        ''' when old labels are erased.
        ''' </summary>
        Friend Const EquipmentDetailBlocks2_BlockSuffixHeader As String = "_HEADER"
        ''' <summary>
        ''' For a group named SYSARO_FAN, createEquipmentDetailBlocks2 looks up SYSARO_FAN_HEADER
        ''' and SYSARO_FAN_VALUES.
        ''' </summary>
        Friend Const EquipmentDetailBlocks2_BlockSuffixValues As String = "_VALUES"

        ''' <summary>
        ''' The layout methods later read pBorderBlRef and pBorderExtents, which belong to the base
        ''' class built from this reference.
        ''' </summary>
        Public Sub New(ByRef BlRef As BlockReference)
            MyBase.New(BlRef)
        End Sub

        ''' <summary>
        ''' The list is created on first use, so a border that receives no items keeps Nothing, and
        ''' both layout methods then place nothing. Items are appended in model-space scan order,
        ''' and duplicates are allowed here; they are only thinned out by key when sorting.
        ''' </summary>
        Public Sub addEquipmentBlRef(ByRef EQPItem As myEquipmentBlockItem)
            If Me.pEquipmentBlocksInBorder Is Nothing Then
                Me.pEquipmentBlocksInBorder = New Collection
            End If

            Me.pEquipmentBlocksInBorder.Add(EQPItem)
        End Sub

        ''' <summary>
        ''' Places one label per equipment item in this border, using the block whose name equals
        ''' the item's group. Items are sorted by key and then walked once for each entry of
        ''' EQPLabelGroupOrder, so groups follow sheet order and items within a group follow key
        ''' order. Labels run left to right from the start point with a gap between groups, wrap to
        ''' a new row when a label's right edge passes the right limit, and get their attributes
        ''' from the item's sheet row.
        ''' </summary>
        Friend Sub createEquipmentDetailBlocks(ByRef TrAct As Transaction, ByVal EQPLabelGroupOrder() As String, ByRef myBaseProperties As AcScriptObjects_USERSPECDALVOVO_EQPLabelBlocksCustomer)

            Dim SortedEQPLabelItems As SortedList(Of String, myEquipmentBlockItem)
            Dim EQPBlocks As BlockTableRecord
            Dim EQPLABELBL_LayerID As ObjectId
            Dim EQPLABELBL_Scale3d As Scale3d
            Dim EQPLABELBL_Rotation As Double
            Dim EQPLabelSequence_PosX As Double
            Dim EQPLabelSequence_PosY As Double
            Dim EQPLabelSequence_PosX_NextStart As Double
            Dim EQPLabelSequence_PosY_NextStart As Double
            Dim EQPLabelLineHeight As Double
            Dim PrevGroupname As String
            Dim EQPLabelGroupName As String

            If Not Me.pEquipmentBlocksInBorder Is Nothing Then
                If Me.pEquipmentBlocksInBorder.Count > 0 Then

                    'Sort Items Like in Sequence-String
                    SortedEQPLabelItems = New SortedList(Of String, myEquipmentBlockItem)
                    For Each itm As myEquipmentBlockItem In Me.pEquipmentBlocksInBorder
                        ' Only the first item for each key is kept; later items with the same key
                        ' get no label. Enumerating Values afterwards yields the items in
                        ' ascending key order.
                        If Not SortedEQPLabelItems.ContainsKey(itm.Key) Then
                            SortedEQPLabelItems.Add(itm.Key, itm)
                        End If
                    Next


                    ' Labels go into the block table record that owns the border insert, which is
                    ' model space for the borders executeFunction collects. It is opened for write
                    ' so the new inserts can be added to it.
                    EQPBlocks = TrAct.GetObject(Me.pBorderBlRef.OwnerId, OpenMode.ForWrite)
                    ' The layer id returned here for the configured name is reused for every label
                    ' in this border.
                    EQPLABELBL_LayerID = CBoxToolsCAD.createLayer(TrAct, Me.pBorderBlRef.Database(), myBaseProperties.EQPLabelBlock_LayerName, False)
                    EQPLABELBL_Scale3d = New Scale3d(1, 1, 1)
                    EQPLABELBL_Rotation = 0.0
                    ' Worked example: for a border extending from (0,0) to (420,297) with default
                    ' distances, the start point is (20, 292). If DistFromRight is -100 instead, X
                    ' starts at 420 - 100 = 320, and the wrap limit below becomes 520, which lies
                    ' beyond the border's right edge.
                    If myBaseProperties.EQPLabelBlocks_DistFromRight > 0.0 Then
                        'DistFromRight is > 0 / start from the left border
                        EQPLabelSequence_PosX = Me.pBorderExtents.MinPoint.X + myBaseProperties.EQPLabelBlocks_DistFromLeft
                        EQPLabelSequence_PosY = Me.pBorderExtents.MaxPoint.Y - myBaseProperties.EQPLabelBlocks_DistFromTop
                    Else
                        EQPLabelSequence_PosX = Me.pBorderExtents.MaxPoint.X + myBaseProperties.EQPLabelBlocks_DistFromRight
                        EQPLabelSequence_PosY = Me.pBorderExtents.MaxPoint.Y - myBaseProperties.EQPLabelBlocks_DistFromTop
                    End If
                    EQPLabelSequence_PosX_NextStart = EQPLabelSequence_PosX
                    EQPLabelSequence_PosY_NextStart = EQPLabelSequence_PosY

                    ' The row height grows only from labels already placed. PrevGroupname stays ""
                    ' until the first matching item, so the first group gets no leading gap.
                    EQPLabelLineHeight = 0.0
                    PrevGroupname = ""

                    'Place label blocks sorted by group
                    For Each EQPLabelGroupName In EQPLabelGroupOrder

                        For Each myeqpl As myEquipmentBlockItem In SortedEQPLabelItems.Values
                            ' Group is compared with the upper-cased sheet name, so it matches
                            ' only when Group is itself upper case. PrevGroupname carries over
                            ' between outer iterations, which lets a new group add
                            ' DistBetweenGroupsX exactly once, at its first item.
                            If myeqpl.Group = EQPLabelGroupName.ToUpper Then
                                If PrevGroupname = "" Then
                                    'ignore for first group
                                    EQPLabelSequence_PosX_NextStart = EQPLabelSequence_PosX
                                    PrevGroupname = myeqpl.Group
                                ElseIf PrevGroupname <> myeqpl.Group Then
                                    'Group Change -> add block for next group
                                    EQPLabelSequence_PosX_NextStart += myBaseProperties.EQPLabelBlocks_DistBetweenGroupsX
                                    PrevGroupname = myeqpl.Group
                                Else
                                    'nothing to add here
                                End If
                                Dim InsPoint As Point3d = New Point3d(EQPLabelSequence_PosX_NextStart, EQPLabelSequence_PosY_NextStart, 0)
                                Dim LabelBlockName As String = myeqpl.Group
                                Dim BlRefIns As BlockReference = Nothing
                                Dim BlRefExtents As Extents3d = New Extents3d
                                ' Looking up the definition first turns a missing block into a
                                ' warning that names the group; no insert is attempted for that
                                ' item.
                                If Not getBlockDef(TrAct, Me.pBorderBlRef.Database, LabelBlockName, OpenMode.ForRead) Is Nothing Then
                                    Dim BlRefIDIns As ObjectId = BlockRefInsert(TrAct, EQPBlocks, LabelBlockName, InsPoint, EQPLABELBL_LayerID, EQPLABELBL_Scale3d, EQPLABELBL_Rotation, True, CBoxToolsCAD.CBoxConstants.ACADMSG_STOP)
                                    If BlRefIDIns.IsValid Then
                                        BlRefIns = TrAct.GetObject(BlRefIDIns, OpenMode.ForRead)
                                        BlRefExtents = BlRefIns.GeometricExtents

                                        ' BlRefIns is open for read; the attribute references are
                                        ' opened for write inside updateBlockFromTableColumns.
                                        updateBlockFromTableColumns(TrAct, BlRefIns, myeqpl.XLSXRow)

                                    Else
                                        MessageAdd2("Error inserting Block (Name '" & LabelBlockName & "') / Fehler beim Einfügen des Blocks.", Nothing, CBoxToolsCAD.CBoxConstants.ACADMSG_WARNING, False, Nothing)
                                    End If
                                Else
                                    MessageAdd2("Blockname '" & LabelBlockName & "' for Group: '" & myeqpl.Group & "' not found." & vbNewLine & "Blockname '" & LabelBlockName & "' für Gruppe '" & myeqpl.Group & "' nicht gefunden.", Nothing, CBoxToolsCAD.CBoxConstants.ACADMSG_WARNING, False, Nothing)
                                End If
                                ' The wrap test runs after the label is placed, so an overflowing
                                ' label is moved rather than skipped. Example: a right edge of 420
                                ' and DistFromRight 185 give a limit of 235. Labels 50 wide placed
                                ' at 20, 70, 120 and 170 end at 220; the next one, placed at 220,
                                ' ends at 270, so it is moved back to X 20, one row lower.
                                If BlRefExtents.MaxPoint.X > (Me.pBorderExtents.MaxPoint.X - myBaseProperties.EQPLabelBlocks_DistFromRight) Then
                                    EQPLabelSequence_PosX_NextStart = EQPLabelSequence_PosX
                                    ' EQPLabelLineHeight still holds the tallest label of the
                                    ' finished row, because the current label's height is added
                                    ' only after this block. The step down is that height plus
                                    ' DistBetweenLinesY.
                                    EQPLabelSequence_PosY_NextStart -= EQPLabelLineHeight + myBaseProperties.pEQPLabelBlocks_DistBetweenLinesY

                                    BlockRefMove(TrAct, BlRefIns, New Point3d(EQPLabelSequence_PosX_NextStart, EQPLabelSequence_PosY_NextStart, 0.0))

                                    ' The reset happens before the height update below, so the
                                    ' moved label is the first one counted in the new row's
                                    ' height.
                                    EQPLabelLineHeight = 0
                                End If
                                ' This tracks the tallest label in the current row, after a
                                ' possible wrap, and is used as the row height on the next wrap.
                                If EQPLabelLineHeight < (BlRefExtents.MaxPoint.Y - BlRefExtents.MinPoint.Y) Then
                                    EQPLabelLineHeight = BlRefExtents.MaxPoint.Y - BlRefExtents.MinPoint.Y
                                End If
                                ' The next insertion X advances by the placed label's extents
                                ' width; in the example above, 20 becomes 70.
                                EQPLabelSequence_PosX_NextStart += (BlRefExtents.MaxPoint.X - BlRefExtents.MinPoint.X)
                            End If
                        Next
                    Next

                End If
            End If
        End Sub

        ''' <summary>
        ''' Copies one sheet row into the attributes of a placed label. For each attribute, the
        ''' first column whose upper-cased name equals the tag, or starts with the tag followed by
        ''' "|", supplies the value; for example, tag "Flow" matches column "FLOW|m3/h". An
        ''' attribute with no matching column keeps its current text.
        ''' </summary>
        Private Sub updateBlockFromTableColumns(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, ByRef Row As System.Data.DataRow)
            If Not BlRef.AttributeCollection Is Nothing Then
                For Each ObjID As ObjectId In BlRef.AttributeCollection
                    If ObjID.IsValid AndAlso Not ObjID.IsErased Then
                        Dim AttRef As AttributeReference = TrAct.GetObject(ObjID, OpenMode.ForWrite)
                        For Each column As System.Data.DataColumn In Row.Table.Columns
                            Dim ColumnName As String = column.ColumnName.ToUpper()
                            ' Both sides are upper-cased because Like compares case-sensitively
                            ' under Option Compare Binary. Any *, ?, # or [ inside a tag acts as a
                            ' Like pattern character.
                            If ColumnName Like AttRef.Tag.ToUpper & "|*" OrElse ColumnName = AttRef.Tag.ToUpper Then
                                Dim CellVal As Object = Row(column.ColumnName)
                                ' A cell left empty in the sheet was never assigned, so the row
                                ' holds DBNull there. Its ToString gives an empty string, so the
                                ' attribute is cleared rather than left alone.
                                If Not CellVal Is Nothing Then
                                    AttRef.TextString = CellVal.ToString()
                                End If
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
        End Sub


        ''' <summary>
        ''' Lays out labels as header-plus-values runs. For each group, a &lt;group&gt;_HEADER block
        ''' starts the run, followed by one &lt;group&gt;_VALUES block per item, each filled from
        ''' its sheet row. The next X is the right edge of the last placed block. On overflow, the
        ''' current values block moves to a new row that begins with a fresh header for the same
        ''' group. Sorting, group order, start point and the group gap are the same as in
        ''' createEquipmentDetailBlocks.
        ''' </summary>
        Friend Sub createEquipmentDetailBlocks2(ByRef TrAct As Transaction, ByVal EQPLabelGroupOrder() As String, ByRef myBaseProperties As AcScriptObjects_USERSPECDALVOVO_EQPLabelBlocksCustomer)
            Dim SortedEQPLabelItems As SortedList(Of String, myEquipmentBlockItem)
            Dim EQPBlocks As BlockTableRecord
            Dim EQPLABELBL_LayerID As ObjectId
            Dim EQPLABELBL_Scale3d As Scale3d
            Dim EQPLABELBL_Rotation As Double
            Dim EQPLabelSequence_PosX As Double
            Dim EQPLabelSequence_PosY As Double
            Dim EQPLabelSequence_PosX_NextStart As Double
            Dim EQPLabelSequence_PosY_NextStart As Double
            Dim EQPLabelLineHeight As Double
            Dim PrevGroupname As String
            Dim EQPLabelGroupName As String
            Dim BlockRefIDHeader As ObjectId

            ' The wrap height starts at Double.MinValue and only grows, so each wrap steps down by
            ' the tallest header or values block placed so far in this border, not only in the
            ' current row. Example: with headers 8 high and values blocks 12 high, every wrap
            ' after the first values block steps down 12 + DistBetweenLinesY.
            Dim PrevEQPLabelLineHeight As Double = Double.MinValue

            'make a "special" version of the above routine
            'EQPLabelLineHeight as max height in one row
            Dim EQPLabelBlocksPerLine As Integer = 0

            If Not Me.pEquipmentBlocksInBorder Is Nothing Then
                If Me.pEquipmentBlocksInBorder.Count > 0 Then

                    'Sort Items Like in Sequence-String
                    SortedEQPLabelItems = New SortedList(Of String, myEquipmentBlockItem)
                    For Each itm As myEquipmentBlockItem In Me.pEquipmentBlocksInBorder
                        If Not SortedEQPLabelItems.ContainsKey(itm.Key) Then
                            SortedEQPLabelItems.Add(itm.Key, itm)
                        End If
                    Next


                    ' Same target space, layer and start point as the first layout, so both
                    ' layouts begin at the same position for a given border.
                    EQPBlocks = TrAct.GetObject(Me.pBorderBlRef.OwnerId, OpenMode.ForWrite)
                    EQPLABELBL_LayerID = CBoxToolsCAD.createLayer(TrAct, Me.pBorderBlRef.Database(), myBaseProperties.EQPLabelBlock_LayerName, False)
                    EQPLABELBL_Scale3d = New Scale3d(1, 1, 1)
                    EQPLABELBL_Rotation = 0.0
                    If myBaseProperties.EQPLabelBlocks_DistFromRight > 0.0 Then
                        'DistFromRight is > 0 / start from the left border
                        EQPLabelSequence_PosX = Me.pBorderExtents.MinPoint.X + myBaseProperties.EQPLabelBlocks_DistFromLeft
                        EQPLabelSequence_PosY = Me.pBorderExtents.MaxPoint.Y - myBaseProperties.EQPLabelBlocks_DistFromTop
                    Else
                        EQPLabelSequence_PosX = Me.pBorderExtents.MaxPoint.X + myBaseProperties.EQPLabelBlocks_DistFromRight
                        EQPLabelSequence_PosY = Me.pBorderExtents.MaxPoint.Y - myBaseProperties.EQPLabelBlocks_DistFromTop
                    End If
                    EQPLabelSequence_PosX_NextStart = EQPLabelSequence_PosX
                    EQPLabelSequence_PosY_NextStart = EQPLabelSequence_PosY

                    EQPLabelLineHeight = 0.0
                    PrevGroupname = ""

                    'Place label blocks sorted by group
                    For Each EQPLabelGroupName In EQPLabelGroupOrder

                        ' Reset for each group, so each group begins with its own header. A group
                        ' with no items gets no header, since the header is placed only together
                        ' with that group's first item.
                        Dim BlHeaderWasInserted As Boolean = False
                        For Each myeqpl As myEquipmentBlockItem In SortedEQPLabelItems.Values
                            If myeqpl.Group = EQPLabelGroupName.ToUpper Then
                                If PrevGroupname = "" Then
                                    'ignore for first group
                                    EQPLabelSequence_PosX_NextStart = EQPLabelSequence_PosX
                                    PrevGroupname = myeqpl.Group
                                    BlHeaderWasInserted = False
                                ElseIf PrevGroupname <> myeqpl.Group Then
                                    'Group Change -> add block for next group
                                    EQPLabelSequence_PosX_NextStart += myBaseProperties.EQPLabelBlocks_DistBetweenGroupsX
                                    PrevGroupname = myeqpl.Group
                                    BlHeaderWasInserted = False
                                Else
                                    'nothing to add here
                                End If

                                Dim InsPoint As Point3d = New Point3d(EQPLabelSequence_PosX_NextStart, EQPLabelSequence_PosY_NextStart, 0)
                                If Not BlHeaderWasInserted Then
                                    Dim EQPLabelHeaderHeight As Double = 0
                                    ' The header goes at the current position. The helper moves
                                    ' EQPLabelSequence_PosX_NextStart to the header's right edge
                                    ' and returns its height, so the first values block sits
                                    ' directly to the right of the header; Y is left unchanged.
                                    BlockRefIDHeader = createEquipmentDetailBlocks2_HEADER(TrAct, EQPBlocks, myeqpl.Group, EQPLABELBL_LayerID, EQPLabelSequence_PosX_NextStart, EQPLabelSequence_PosY_NextStart, EQPLabelHeaderHeight, EQPLABELBL_Scale3d)
                                    InsPoint = New Point3d(EQPLabelSequence_PosX_NextStart, EQPLabelSequence_PosY_NextStart, 0)
                                    BlHeaderWasInserted = True

                                    ' A fresh header starts a new count of values blocks for the
                                    ' current row.
                                    EQPLabelBlocksPerLine = 0
                                    If EQPLabelHeaderHeight > PrevEQPLabelLineHeight Then PrevEQPLabelLineHeight = EQPLabelHeaderHeight 'update max-line-height
                                End If

                                Dim LabelBlockName As String = myeqpl.Group & EquipmentDetailBlocks2_BlockSuffixValues
                                Dim BlRefIns As BlockReference = Nothing
                                Dim BlRefExtents As Extents3d = New Extents3d
                                If Not getBlockDef(TrAct, Me.pBorderBlRef.Database, LabelBlockName, OpenMode.ForRead) Is Nothing Then
                                    Dim BlRefIDIns As ObjectId = BlockRefInsert(TrAct, EQPBlocks, LabelBlockName, InsPoint, EQPLABELBL_LayerID, EQPLABELBL_Scale3d, EQPLABELBL_Rotation, True, CBoxToolsCAD.CBoxConstants.ACADMSG_STOP)
                                    If BlRefIDIns.IsValid Then
                                        BlRefIns = TrAct.GetObject(BlRefIDIns, OpenMode.ForRead)
                                        EQPLabelBlocksPerLine += 1 'how much blocks of this line inserted?
                                        BlRefExtents = BlRefIns.GeometricExtents


                                        updateBlockFromTableColumns(TrAct, BlRefIns, myeqpl.XLSXRow)


                                        ' Unlike the first layout, the next X is the right edge of
                                        ' this block rather than the insertion X plus its width.
                                        EQPLabelSequence_PosX_NextStart = BlRefExtents.MaxPoint.X
                                        InsPoint = New Point3d(EQPLabelSequence_PosX_NextStart, EQPLabelSequence_PosY_NextStart, 0)


                                        If BlRefExtents.MaxPoint.Y - BlRefExtents.MinPoint.Y > PrevEQPLabelLineHeight Then PrevEQPLabelLineHeight = BlRefExtents.MaxPoint.Y - BlRefExtents.MinPoint.Y 'update max-line-height
                                        'new row needed?
                                        If EQPLabelSequence_PosX_NextStart > (Me.pBorderExtents.MaxPoint.X - myBaseProperties.EQPLabelBlocks_DistFromRight) Then

                                            ' Example: with a limit of 235, a values block ending
                                            ' at 260 triggers a wrap, and the counter drops back
                                            ' to the blocks that stay in the old row.
                                            EQPLabelBlocksPerLine -= 1 'so we know how much blocks of this line inserted



                                            EQPLabelSequence_PosX_NextStart = EQPLabelSequence_PosX
                                            EQPLabelSequence_PosY_NextStart -= PrevEQPLabelLineHeight + myBaseProperties.EQPLabelBlocks_DistBetweenLinesY
                                            InsPoint = New Point3d(EQPLabelSequence_PosX_NextStart, EQPLabelSequence_PosY_NextStart, 0)

                                            Dim EQPLabelHeaderHeight As Double = 0
                                            'delete old header object
                                            If BlockRefIDHeader.IsValid AndAlso Not BlockRefIDHeader.IsErased AndAlso EQPLabelBlocksPerLine = 0 Then
                                                Dim BlockRefHDR As BlockReference = TrAct.GetObject(BlockRefIDHeader, OpenMode.ForWrite)
                                                BlockRefHDR.Erase()
                                            End If
                                            ' The new row always starts with a repeated header for
                                            ' the same group, and the helper moves the next X to
                                            ' that header's right edge before the values block is
                                            ' moved there.
                                            BlockRefIDHeader = createEquipmentDetailBlocks2_HEADER(TrAct, EQPBlocks, myeqpl.Group, EQPLABELBL_LayerID, EQPLabelSequence_PosX_NextStart, EQPLabelSequence_PosY_NextStart, EQPLabelHeaderHeight, EQPLABELBL_Scale3d)
                                            EQPLabelBlocksPerLine = 0
                                            If EQPLabelHeaderHeight > PrevEQPLabelLineHeight Then PrevEQPLabelLineHeight = EQPLabelHeaderHeight 'update max-line-height
                                            InsPoint = New Point3d(EQPLabelSequence_PosX_NextStart, EQPLabelSequence_PosY_NextStart, 0)

                                            'Move actual block
                                            If Not BlRefIns.IsWriteEnabled Then BlRefIns.UpgradeOpen()
                                            BlockRefMove(TrAct, BlRefIns, InsPoint)
                                            ' After the move, X advances by the block's width, and
                                            ' the row count ends at 1, for the moved block.
                                            EQPLabelSequence_PosX_NextStart += (BlRefExtents.MaxPoint.X - BlRefExtents.MinPoint.X)
                                            InsPoint = New Point3d(EQPLabelSequence_PosX_NextStart, EQPLabelSequence_PosY_NextStart, 0)

                                            EQPLabelBlocksPerLine += 1 'so we know how much blocks of this line inserted
                                        End If

                                    Else
                                        MessageAdd2("Error inserting Block (Name '" & LabelBlockName & "') / Fehler beim Einfügen des Blocks.", Nothing, CBoxToolsCAD.CBoxConstants.ACADMSG_WARNING, False, Nothing)
                                    End If
                                Else
                                    MessageAdd2("Blockname '" & LabelBlockName & "' for Group: '" & myeqpl.Group & "' not found." & vbNewLine & "Blockname '" & LabelBlockName & "' für Gruppe '" & myeqpl.Group & "' nicht gefunden.", Nothing, CBoxToolsCAD.CBoxConstants.ACADMSG_WARNING, False, Nothing)
                                End If

                            End If
                        Next

                    Next

                End If
            End If
        End Sub

        ''' <summary>
        ''' Inserts the &lt;group&gt;_HEADER block at (RetNextX, RetNextY). On success, it writes
        ''' the header's right edge back into RetNextX and its height into RetHeight through ByRef.
        ''' If the definition is missing or the insert fails, it only warns and returns Nothing,
        ''' which for ObjectId is the null id. RetNextX and RetHeight then keep their incoming
        ''' values, so the values blocks start where the header would have been.
        ''' </summary>
        Private Function createEquipmentDetailBlocks2_HEADER(ByRef TrAct As Transaction,
                                                           ByRef InsSpace As BlockTableRecord,
                                                           ByVal GroupName As String,
                                                           ByRef LayID As ObjectId,
                                                           ByRef RetNextX As Double,
                                                           ByRef RetNextY As Double,
                                                           ByRef RetHeight As Double,
                                                           ByRef Scale As Scale3d) As ObjectId
            Dim LabelBlockName As String = GroupName & EquipmentDetailBlocks2_BlockSuffixHeader
            Dim BlRefIns As BlockReference = Nothing
            Dim BlRefExtents As Extents3d = New Extents3d
            If Not getBlockDef(TrAct, Me.pBorderBlRef.Database, LabelBlockName, OpenMode.ForRead) Is Nothing Then
                Dim InsPoint As Point3d = New Point3d(RetNextX, RetNextY, 0)
                Dim BlRefIDIns As ObjectId = BlockRefInsert(TrAct, InsSpace, LabelBlockName, InsPoint, LayID, Scale, 0.0, True, CBoxToolsCAD.CBoxConstants.ACADMSG_STOP)
                If BlRefIDIns.IsValid Then
                    BlRefIns = TrAct.GetObject(BlRefIDIns, OpenMode.ForRead)
                    BlRefExtents = BlRefIns.GeometricExtents

                    RetNextX = BlRefExtents.MaxPoint.X
                    RetHeight = BlRefExtents.MaxPoint.Y - BlRefExtents.MinPoint.Y

                    Return BlRefIns.ObjectId
                Else
                    MessageAdd2("Error inserting Block (Name '" & LabelBlockName & "') / Fehler beim Einfügen des Blocks.", Nothing, CBoxToolsCAD.CBoxConstants.ACADMSG_WARNING, False, Nothing)
                End If
            Else
                MessageAdd2("Blockname '" & LabelBlockName & "' for Group: '" & GroupName & "' not found." & vbNewLine & "Blockname '" & LabelBlockName & "' für Gruppe '" & GroupName & "' nicht gefunden.", Nothing, CBoxToolsCAD.CBoxConstants.ACADMSG_WARNING, False, Nothing)
            End If
            Return Nothing

        End Function

    End Class

#End Region 'Class-Border-Item-extension

#Region "executeFunction"

    ''' <summary>
    ''' Runs the whole job inside one document lock and one transaction: resolve and read the
    ''' workbook, collect border inserts, erase earlier labels, assign equipment blocks to borders,
    ''' then lay out labels for each border. LoopContinue takes the place of early returns, so every
    ''' failure path still reaches Finally. The transaction is committed only when LoopContinue is
    ''' still True at the end. Returns False after any reported failure or when the module is not
    ''' activated.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean

        'Check Condition for all module-functions (if module was activated by TORTERIO_MOD...)
        If Me.IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then

            'execute function minimal try/catch code
            Dim RetVal As Boolean = True

            Dim ExcelPackEQPXLSX As ExcelPackage = Nothing

            Dim AcDocLock As ApplicationServices.DocumentLock = Nothing
            Dim TrAct As Transaction = Nothing
            Dim EquipmentDetails As System.Data.DataSet = Nothing
            Try

                Dim EquipmentDetailsFilename As String = pEquipmentXLSXFileName
                Dim LoopContinue As Boolean = True
                If LoopContinue Then
                    ' The configured name is used only if it is non-empty, exists and ends in
                    ' .xlsx in any case. Otherwise a name is derived from it and the drawing's
                    ' file name by getFileNameXLSX and put through the same three checks.
                    If Not (EquipmentDetailsFilename.Trim.Length > 0 AndAlso _
                            My.Computer.FileSystem.FileExists(EquipmentDetailsFilename) AndAlso _
                            EquipmentDetailsFilename.ToUpper.EndsWith(".XLSX")) Then

                        Dim EquipmentDetailsFilename_DWGBase As String = getFileNameXLSX(pEquipmentXLSXFileName, AcadDoc.Name)

                        If EquipmentDetailsFilename_DWGBase.Length > 0 AndAlso _
                            My.Computer.FileSystem.FileExists(EquipmentDetailsFilename_DWGBase) AndAlso _
                            EquipmentDetailsFilename_DWGBase.ToUpper.EndsWith(".XLSX") Then

                            EquipmentDetailsFilename = EquipmentDetailsFilename_DWGBase 'set filename from CBOX default-filename def
                        Else

                            'msgbox no filename defined
                            MessageAdd2("No valid Filename specified for Equipment-Details / Kein gültiger Dateiname für Equipment-Details angegeben, function cancelled.", Nothing, CBoxToolsCAD.CBoxConstants.ACADMSG_STOP, False, Nothing)
                            RetVal = False
                            LoopContinue = False
                        End If
                    End If
                End If

                If LoopContinue Then
                    Try
                        ' EPPlus opens the file here. A file that cannot be read throws, and the
                        ' Catch below reports it as an access error, which ends the run before the
                        ' drawing is locked.
                        Dim fi As New System.IO.FileInfo(EquipmentDetailsFilename)
                        ExcelPackEQPXLSX = New ExcelPackage(fi)
                        EquipmentDetails = New System.Data.DataSet

                        ' Sheets are visited in workbook order; this becomes the table order and,
                        ' through EQPLabelGroup, the group order used for layout.
                        For Each wsh As ExcelWorksheet In ExcelPackEQPXLSX.Workbook.Worksheets
                            ' Only sheets whose name starts with SYSARO_ (any case) are read.
                            ' The sheet name becomes the table name and, through it, the label
                            ' block name and group.
                            If wsh.Name.ToUpper().StartsWith("SYSARO_") Then
                                'is sheet with "equipment"-data
                                Dim AttributValue As Object = wsh.Cells(XLSXSheetRow_AttNameLine1, 1).Value 'check if cell has any data (attribute-name in first col)
                                ' A sheet is loaded only when both the first header cell and the
                                ' first data cell in column A hold non-blank text; any other sheet
                                ' is reported and skipped.
                                Dim LineValue As Object = wsh.Cells(XLSXSheetRow_DataStart, 1).Value 'check if cell has any data (first data line, first col)
                                If Not AttributValue Is Nothing AndAlso AttributValue.ToString.Trim.Length > 0 AndAlso _
                                        Not LineValue Is Nothing AndAlso LineValue.ToString.Trim.Length > 0 Then


                                    ' The table takes the sheet's name exactly, keeping its case.
                                    Dim ETable As System.Data.DataTable = EquipmentDetails.Tables.Add(wsh.Name)
                                    'Fill columns and names
                                    Dim ColIdx As Integer = 1
                                    ' Columns are read left to right until the first header cell
                                    ' with no value, so a gap ends the header. Example: headers in
                                    ' A11:D11 with E11 empty give four columns. Two columns with
                                    ' the same final name make Columns.Add throw, and the Catch
                                    ' below reports that as a file access error.
                                    Do While Not (wsh.Cells(XLSXSheetRow_AttNameLine1, ColIdx).Value Is Nothing)
                                        Dim CName As String = wsh.Cells(XLSXSheetRow_AttNameLine1, ColIdx).Value.ToString.Trim
                                        Dim CNameUnit As Object = wsh.Cells(XLSXSheetRow_AttNameLine2, ColIdx).Value
                                        If Not CNameUnit Is Nothing Then
                                            CName = CName & cXLSXAttNameSeparator & CNameUnit.ToString.Trim
                                        End If
                                        ETable.Columns.Add(CName)
                                        ColIdx += 1
                                    Loop

                                    'Add Lines
                                    Dim RowIdx As Integer = XLSXSheetRow_DataStart
                                    ' Rows are read until the first one whose cells in the header
                                    ' columns are all blank; anything below that gap is ignored.
                                    ' Example: data in rows 14 to 19 followed by a blank row 20
                                    ' loads six rows. Values are stored as trimmed strings.
                                    Do
                                        Dim NewRow As System.Data.DataRow = ETable.NewRow
                                        Dim NewRowWithData As Boolean = False
                                        For CNr As Integer = 1 To ETable.Columns.Count
                                            Dim newCellValue As Object = wsh.Cells(RowIdx, CNr).Value
                                            If Not (newCellValue Is Nothing OrElse newCellValue.ToString.Trim.Length = 0) Then
                                                NewRow(CNr - 1) = newCellValue.ToString.Trim
                                                NewRowWithData = True
                                            End If
                                        Next
                                        If NewRowWithData Then
                                            ETable.Rows.Add(NewRow)
                                        Else
                                            Exit Do
                                        End If
                                        RowIdx += 1
                                    Loop

                                Else
                                    MessageAdd2("Sheet '" & wsh.Name & "' does not contain EQP-Data / Tabelle enthält keine EQP-Daten", Nothing, CBoxToolsCAD.CBoxConstants.ACADMSG_WARNING, False, Nothing)
                                End If
                            Else
                                MessageAdd2("Sheet-Name '" & wsh.Name & "' does not start with 'SYSARO_' / Tabellename startet nicht mit '_SYSARO'.", Nothing, CBoxToolsCAD.CBoxConstants.ACADMSG_WARNING, False, Nothing)
                            End If
                        Next

                        ' Reached when no sheet passed the checks; the run stops before the
                        ' document is locked.
                        If EquipmentDetails.Tables.Count = 0 Then
                            'nothing loaded into dataset
                            MessageAdd2("No valid data found within Equipement-Details file ('" & EquipmentDetailsFilename & "') / Keine gültigen Daten innerhalb der Equpment-Details-Datei gefunden, function cancelled.", Nothing, CBoxToolsCAD.CBoxConstants.ACADMSG_STOP, False, Nothing)
                            RetVal = False
                            LoopContinue = False
                        End If

                    Catch ex As Exception
                        MessageAdd2("Error accessing the Equipement-Details file ('" & EquipmentDetailsFilename & "') / Fehler beim Zugriff auf die Equipment-Datei, function cancelled.", ex, CBoxToolsCAD.CBoxConstants.ACADMSG_STOP, False, Nothing)
                        RetVal = False
                        LoopContinue = False
                    End Try
                End If
                'Declaring Border-Objects with BlockRefId and Label-Subblockrefs

                If LoopContinue Then

                    ' The document is locked before the transaction starts, and Finally disposes
                    ' the transaction before the lock, so the transaction always ends while the
                    ' document is still locked.
                    AcDocLock = AcadDoc.LockDocument()
                    TrAct = AcadDoc.Database.TransactionManager.StartTransaction()

                    Dim ModelSpace As BlockTableRecord = getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForRead)


                    Dim DWGBorderColl As New Collection
                    'check if any blockref with LayerName exists
                    For Each ObjID As ObjectId In ModelSpace
                        ' Only non-erased, non-proxy block inserts are considered as borders. Each
                        ' match gets its own myBorderBlockItem, kept in model-space order.
                        If ObjID.IsValid AndAlso Not ObjID.IsErased AndAlso ObjID.ObjectClass.DxfName = CBoxToolsCAD.CBoxConstants.DXFTYPE_INSERT Then
                            Dim BlRefIns As BlockReference = TrAct.GetObject(ObjID, OpenMode.ForRead)
                            If Not BlRefIns.IsAProxy Then
                                If pValInList(getBlockName(TrAct, BlRefIns, BlRefIns.IsDynamicBlock).ToUpper, Me.DWGBorderBlock_BlockNameFilter) Then
                                    If pValInList(BlRefIns.Layer, Me.DWGBorderBlock_LayerNameFilter) Then
                                        DWGBorderColl.Add(New myBorderBlockItem(BlRefIns))
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' Earlier labels are erased only when at least one border was found; without
                    ' borders, the drawing is left untouched.
                    If DWGBorderColl.Count > 0 Then
                        Debug.Print("BorderCollCount: " & DWGBorderColl.Count.ToString())


                        'Deleting all existing EQP-(sub)-Blocks
                        For Each ObjID As ObjectId In ModelSpace
                            If ObjID.IsValid AndAlso Not ObjID.IsErased AndAlso ObjID.ObjectClass.DxfName = CBoxToolsCAD.CBoxConstants.DXFTYPE_INSERT Then
                                ' Objects that do not cast to BlockReference are skipped.
                                Dim BlRefIns As BlockReference = TryCast(TrAct.GetObject(ObjID, OpenMode.ForRead), BlockReference)
                                If Not BlRefIns Is Nothing Then
                                    Dim BlockName As String = getBlockName(TrAct, BlRefIns, BlRefIns.IsDynamicBlock).ToUpper
                                    If BlockName.EndsWith(myBorderBlockItem.EquipmentDetailBlocks2_BlockSuffixHeader) Then BlockName = Left(BlockName, BlockName.Length - myBorderBlockItem.EquipmentDetailBlocks2_BlockSuffixHeader.Length)
                                    If BlockName.EndsWith(myBorderBlockItem.EquipmentDetailBlocks2_BlockSuffixValues) Then BlockName = Left(BlockName, BlockName.Length - myBorderBlockItem.EquipmentDetailBlocks2_BlockSuffixValues.Length)
                                    ' Every block insert anywhere in model space whose stripped
                                    ' name equals a loaded sheet name is erased, not only those
                                    ' inside borders. This is how earlier labels from both layouts
                                    ' are removed before new ones are placed. For example,
                                    ' "SYSARO_PUMP", "SYSARO_PUMP_HEADER" and
                                    ' "SYSARO_PUMP_VALUES" all reduce to "SYSARO_PUMP".
                                    If EquipmentDetails.Tables.Contains(BlockName) Then
                                        'EQP-Block in Label-Block-Def found
                                        BlRefIns.UpgradeOpen()
                                        ' Erasing happens inside the open transaction. If the run
                                        ' later ends with LoopContinue False, the transaction is
                                        ' disposed without Commit, which in AutoCAD aborts it and
                                        ' restores these blocks.
                                        BlRefIns.Erase()
                                    End If
                                End If
                            End If
                        Next


                        'search for EQP-blocks in model-space
                        Dim EQPBlocksCount As Integer = 0
                        ' Each insert is turned into an equipment item by getEquipmentBlockItem,
                        ' using the loaded tables and the SYSARO flag. Only items that come back
                        ' with a sheet row are assigned to a border.
                        For Each ObjID As ObjectId In ModelSpace
                            If ObjID.ObjectClass.DxfName = CBoxToolsCAD.CBoxConstants.DXFTYPE_INSERT Then
                                Dim BlRefIns As BlockReference = TrAct.GetObject(ObjID, OpenMode.ForRead)
                                Debug.Print(BlRefIns.Name & ": " & Hex(BlRefIns.Handle.Value))
                                Dim eqpBlckItem As myEquipmentBlockItem = myEquipmentBlockItem.getEquipmentBlockItem(BlRefIns, TrAct, EquipmentDetails, myEquipmentBlockItem.DescriptionSource.XLSXSheet, pBlockNameStartsWithSYSARO)
                                If Not eqpBlckItem Is Nothing AndAlso Not eqpBlckItem.XLSXRow Is Nothing Then
                                    'then check if it is within a border (and add to border blockref-array
                                    '                                           (--> formatting of blocks after ALL blocks are asigned to borders)

                                    For Each myDWGBorderBl As myBorderBlockItem In DWGBorderColl
                                        ' An item goes to the first border, in collection order,
                                        ' whose extents contain its insertion point. With
                                        ' overlapping borders, later borders never receive it, and
                                        ' an item outside every border is neither placed nor
                                        ' counted.
                                        If myDWGBorderBl.isPointInExtents(BlRefIns.Position) Then
                                            myDWGBorderBl.addEquipmentBlRef(eqpBlckItem)
                                            EQPBlocksCount += 1 'at least one eqp-block in border -> go on with formatting!
                                            Exit For
                                        End If
                                    Next

                                End If
                            End If
                        Next


                        ' Layout runs only if at least one item landed in a border; otherwise the
                        ' run stops without Commit, so the erasures above are rolled back.
                        If EQPBlocksCount > 0 Then

                            ' The group order has one entry per loaded table, in table order. For
                            ' example, sheets SYSARO_PUMP then SYSARO_FAN place all pump labels in
                            ' a border before any fan labels.
                            Dim EQPLabelGroup(EquipmentDetails.Tables.Count - 1) As String
                            Dim _tblpos As Integer = 0
                            For Each etbl As System.Data.DataTable In EquipmentDetails.Tables
                                EQPLabelGroup(_tblpos) = etbl.TableName
                                _tblpos += 1
                            Next

                            For Each myBorderBl As myBorderBlockItem In DWGBorderColl
                                ' A failure while placing one border's labels is reported and sets
                                ' RetVal False, but LoopContinue stays True. The next border is
                                ' still processed, and the transaction is committed with whatever
                                ' was placed.
                                Try

                                    'setting Blocknames by Excelsheets
                                    If BlockNameAndAttNameFromXLS Then
                                        myBorderBl.createEquipmentDetailBlocks2(TrAct, EQPLabelGroup, Me)
                                    Else
                                        myBorderBl.createEquipmentDetailBlocks(TrAct, EQPLabelGroup, Me)
                                    End If
                                Catch ex As Exception
                                    MessageAdd2("Error creating Equipment-Detail-Blocks / Fehler beim Erstellen der Equipment-Detail-Blöcke, function cancelled.", ex, CBoxToolsCAD.CBoxConstants.ACADMSG_STOP, False, Nothing)
                                    RetVal = False
                                End Try
                            Next
                        Else
                            MessageAdd2("No Equipment-Blocks found in modelspace (within borders) of current drawing / Keine Equipment-Blöcke im Modellbereich (innerhalb der Rahmen) gefunden, function cancelled.", Nothing, CBoxToolsCAD.CBoxConstants.ACADMSG_STOP, False, Nothing)
                            RetVal = False
                            LoopContinue = False
                        End If
                    Else
                        'MsgBox No borders with LayerName found
                        MessageAdd2("No Block-Insertion for BorderBlockFilter: '" & Me.DWGBorderBlock_BlockNameFilter & "' / LayerFilter: '" & Me.DWGBorderBlock_LayerNameFilter & "' found in current drawing." & vbNewLine & _
                                    "Keine Blockeinfügungen entsprechend des Filters gefunden." & vbNewLine & _
                                    "Function cancelled." _
                                    , Nothing, CBoxToolsCAD.CBoxConstants.ACADMSG_STOP, False, Nothing)
                        RetVal = False
                        LoopContinue = False
                    End If

                End If

                ' Commit happens only when every earlier stage succeeded; on any other path,
                ' Finally disposes the open transaction uncommitted.
                If LoopContinue Then TrAct.Commit()

            Catch ex As Exception
                MessageAdd2("Error running 'executeFunction' / Fehler bei Ausführung 'executeFunction'", ex, CBoxToolsCAD.CBoxConstants.ACADMSG_STOP, False, Nothing)
                RetVal = False
            Finally
                ' Cleanup runs on every path, including exceptions. Each object is released only
                ' if it was created, and the Excel package is released last, after the drawing
                ' objects.
                If (Not EquipmentDetails Is Nothing) Then
                    EquipmentDetails.Dispose()
                    EquipmentDetails = Nothing
                End If
                If Not TrAct Is Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If Not AcDocLock Is Nothing Then
                    AcDocLock.Dispose()
                    AcDocLock = Nothing
                End If
                If Not ExcelPackEQPXLSX Is Nothing Then
                    ExcelPackEQPXLSX.Dispose()
                    ExcelPackEQPXLSX = Nothing
                End If
            End Try

            Return RetVal
        Else

            ' The message language comes from the short language code; any code not starting with
            ' DE gets the English text.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Modul nicht aktiviert (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName().Name & ").", Nothing, CBoxToolsCAD.CBoxConstants.ACADMSG_STOP, False, Nothing)
            Else
                MessageAdd2("Module not activated (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName().Name & ").", Nothing, CBoxToolsCAD.CBoxConstants.ACADMSG_STOP, False, Nothing)
            End If

            Return False
        End If

    End Function

#End Region 'executeFunction

End Class
