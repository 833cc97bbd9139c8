' Reads equipment details from an Excel workbook and places label blocks for the equipment found
' inside each drawing border in model space. executeFunction loads every sheet with the prefix
' into a DataSet, with one string column per header cell. It then locks the document, opens one
' transaction and passes the sheet order and the data to createEqpBlocks. That method collects the
' border references that pass the name and layer filters, erases earlier label blocks, and assigns
' each equipment block that has a data row to the first border containing its insertion point.
' Each myBorderBlockItem lays out group headers and detail blocks row by row, and
' updateBlockFromTableColumns fills their attributes and resizes them; the transaction is
' committed only when createEqpBlocks returns True.
#Region " Imports "

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports System.Drawing
Imports System.Data

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

#End Region

''' <summary>
''' Script item built on CBoxBase. Its public properties carry ComponentModel attributes so a
''' property grid can edit them, and the private fields behind them hold the start values used by
''' executeFunction and by the nested border class.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_USERSPECDALVOVO_EQPLabelBlocks
    Inherits CBoxBase

#Region " Variables / Declarations "

    ''' <summary>
    ''' When empty, or when it names a missing or non-XLSX file, executeFunction asks for a file
    ''' through getFileNameXLSX at run time.
    ''' </summary>
    Private pEquipmentXLSXFileName As String = "" ' file to check for equipment details
    ''' <summary>
    ''' Sheet names are upper-cased before StartsWith, so with this upper-case prefix the match
    ''' ignores case. Sheets without it are reported and skipped.
    ''' </summary>
    Private Const cXLSXSheetNamePrefix As String = "SYSARO_" 'prefix for all excel sheets to find

    ''' <summary>
    ''' One-based Excel row numbers; the setters reject values of zero or less. The text in this row
    ''' becomes part 0 of a DataTable column name, which later serves as the header text and as the
    ''' key for spotting paired columns.
    ''' </summary>
    Private pXLSXSheetRow_AttNameLine1 As Integer = 11 'Row/Line in XLSX-Sheet which contains the header/attribute-name
    ''' <summary>
    ''' The unit becomes part 1 of the column name, and detail blocks append it to the value after a
    ''' space, so a value "120" with unit "kW" shows as "120 kW".
    ''' </summary>
    Private pXLSXSheetRow_AttNameLine2 As Integer = 12 'Row/Line in XLSX-Sheet which contains the unit for the value.
    ''' <summary>
    ''' A non-empty cell here forces a three-part column name even when the unit is empty, so header
    ''' "TEMP" with side "SHELL SIDE" keeps an empty unit part between them, and part 2 ends up in
    ''' the HEADERSUB attributes.
    ''' </summary>
    Private pXLSXSheetRow_AttNameLine3 As Integer = 13 'Row/Line in XLSX-Sheet which contains 'SHELL SIDE' or 'TUBE SIDE' in case of exchanger(s).
    ''' <summary>
    ''' The sheet is accepted only if column 1 of this row holds a value, and reading stops at the
    ''' first row whose cells are all blank, so a gap row ends the data.
    ''' </summary>
    Private pXLSXSheetRow_DataStart As Integer = 14  'Row/Line in XLSX-Sheet where data values starts.

    ''' <summary>
    ''' Added to the border's MinPoint.X to give the X of the first block in every row, including
    ''' rows started after a wrap.
    ''' </summary>
    Private pEQPLabelBlocks_DistFromLeft As Double = 20.0 'Distance of the first block from the left margin of the Drawing-Border.
    ''' <summary>
    ''' A block whose right edge passes the border's MaxPoint.X minus this value is moved to a new
    ''' row. With the start value of 185, for example, the rightmost 185 units inside the border
    ''' stay free of labels.
    ''' </summary>
    Private pEQPLabelBlocks_DistFromRight As Double = 185.0 'Distance of the Drawing-Border-margin from the last block in line.
    ''' <summary>
    ''' Subtracted from the border's MaxPoint.Y to give the insertion Y of the first row.
    ''' </summary>
    Private pEQPLabelBlocks_DistFromTop As Double = 5.0 'Distance of the first block from the top margin of the Drawing-Border.

    Private Const cEQPLabelBlocks_DistFromBottom As Double = 5.0 'Distance of the first block from the bottom margin of the Drawing-Border.  '!! Not used
    ''' <summary>
    ''' Added to X before a new group's header only when X is not already back at the row start, so
    ''' a row never begins with a gap.
    ''' </summary>
    Private pEQPLabelBlocks_DistBetweenGroupsX As Double = 10.0 'Distance between the label-blocks from one group to the other.
    ''' <summary>
    ''' Gap added below the tallest header of the finished row when a wrap lowers Y.
    ''' </summary>
    Private pEQPLabelBlocks_DistBetweenLinesY As Double = 10.0 'Distance between one row of label-blocks to the next one.
    Private Const cEQPLabelBlocks_StartTop As Boolean = True  'Start blocks at upper left corner or down left corner?

    ''' <summary>
    ''' Used for group headers and for single-column detail blocks. The erase pass in
    ''' createEqpBlocks also matches this name, so changing it between runs leaves the earlier
    ''' labels in place.
    ''' </summary>
    Private pEQPLabelBlock_BlockName1 As String = "SYSARO_EQPDetails1" 'Name of block to be used for default EQP-Label-Blocks (header of group and 1-column details).
    ''' <summary>
    ''' Chosen for detail blocks when filling the group header found paired columns and set the
    ''' column count to 2.
    ''' </summary>
    Private pEQPLabelBlock_BlockName2 As String = "SYSARO_EQPDetails2" 'Name of block to be used for EQP-Label-Blocks having 2 columns.
    Private pEQPLabelBlock_BlockNameM2 As String = "SYSARO_EQPDetailsM2" 'Name of block to be used for EQP-Label-Blocks having 2 columns.

    ''' <summary>
    ''' Dynamic property read and rewritten by updateBlockFromTableColumns; the new width is rounded
    ''' up to the next multiple of 5.
    ''' </summary>
    Private Const cEQPLabelBlock_ParamWidth As String = "WIDTH" 'Name of dynamic width parameter for the new block.
    ''' <summary>
    ''' Dynamic property grown by the number of added attribute lines times the line step.
    ''' </summary>
    Private Const cEQPLabelBlock_ParamHeight As String = "HEIGHT" 'Name of dynamic height parameter for the new block.

    ''' <summary>
    ''' A header block writes the first column's header here and clears the CENTER attribute; a
    ''' detail block does the reverse and puts the first value in the center.
    ''' </summary>
    Private Const cEQPLabelBlock_AttHeaderLeft As String = "SYSARO_EQPDETAILS_HEADER_LEFT"
    Private Const cEQPLabelBlock_AttHeaderCenter As String = "SYSARO_EQPDETAILS_HEADER_CENTER"
    ''' <summary>
    ''' Holds column 1 and also serves as the template for the cloned single-column lines.
    ''' getAttRefNew replaces the tag's last character with the column index, so this tag must end
    ''' in one character that can be dropped.
    ''' </summary>
    Private Const cEQPLabelBlock_AttDetailValue1 As String = "SYSARO_EQPDETAILS_DATA1"
    ''' <summary>
    ''' In the two-column detail layout, column 2 goes here, and column 3 goes into DATA3 when the
    ''' multilingual option is on.
    ''' </summary>
    Private Const cEQPLabelBlock_AttDetailValue2 As String = "SYSARO_EQPDETAILS_DATA2"
    Private Const cEQPLabelBlock_AttDetailValue3 As String = "SYSARO_EQPDETAILS_DATA3"
    ''' <summary>
    ''' SUBA and SUBB receive part 2 (the side) of the first paired columns' names, labelling the
    ''' left and right columns of a two-column block.
    ''' </summary>
    Private Const cEQPLabelBlock_AttDetailValueHeaderSubA As String = "SYSARO_EQPDETAILS_HEADERSUBA"
    Private Const cEQPLabelBlock_AttDetailValueHeaderSubB As String = "SYSARO_EQPDETAILS_HEADERSUBB"
    ''' <summary>
    ''' A3 and B3 are the templates for the left and right columns of further value pairs. B3's tag
    ''' without its last character plus "*" forms the Like pattern used to realign the right column,
    ''' so "SYSARO_EQPDETAILS_DATAB*" matches B3 and clones such as "SYSARO_EQPDETAILS_DATAB6".
    ''' </summary>
    Private Const cEQPLabelBlock_AttDetailValueA3 As String = "SYSARO_EQPDETAILS_DATAA3"
    Private Const cEQPLabelBlock_AttDetailValueB3 As String = "SYSARO_EQPDETAILS_DATAB3"
    ''' <summary>
    ''' Negative so that extra lines go downward. A line cloned at tab 3 is shifted 3 × -5.5 = -16.5
    ''' from its template, and the height grows by the same step per line.
    ''' </summary>
    Private Const cEQPLabelBlock_AttDetailLineDeltaY As Double = -5.5

    ''' <summary>
    ''' Passed to createLayer when labels are placed; the setter rejects empty names and names with
    ''' characters from DisallowedCharForNAMES.
    ''' </summary>
    Private pEQPLabelBlock_LayerName As String = "RBEQAPMA-0E" 'Name of Layer to insert the label blocks.

    ''' <summary>
    ''' Tested with pValInList against the upper-cased effective block name, after the part before
    ''' "|" is dropped or, for a dynamic block, after it is replaced by getBlockName's result.
    ''' </summary>
    Private pDWGBorderBlock_BlockNameFilter As String = "SYSARO_PL_DRAWING_FRAME_VARIABLE" 'Filter for BorderBlock-BlockNames (to find/select block-insertions representing borders), Wildchar allowed, multiple different blocknames separated with comma (,).
    ''' <summary>
    ''' Tested against the reference's layer name after the part before the first "|" is dropped.
    ''' </summary>
    Private pDWGBorderBlock_LayerNameFilter As String = "??PLKOPFF--" 'Filter for BorderBlock-LayerNames (to find/select block-insertions representing borders), Wildchar allowed, multiple different layernames separated with comma (,).

    ''' <summary>
    ''' When True, column 3 fills DATA3 in two-column detail blocks, the pair columns shift one
    ''' index to the right, and headers and single-column blocks get an extra 0.5 of height.
    ''' </summary>
    Private pEQPLabelBlock_Multilingual As Boolean = False ' using a second language column for equipment names

#End Region

#Region "INIT / REGAPP"

    ''' <summary>
    ''' Returned by the overriding property and shown in the not-activated message together with the
    ''' assembly name.
    ''' </summary>
    Private Const _TORTERIORegAppName As String = "TORTERIO_DrawFunctions_DALVOVO01"
    Private Const _TORTERIORegAppID As String = "5903" 'RegAppId

#End Region

#Region "CBOX Base Overrides"

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            Return "EQPLabelBlocks"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            ' The description is prefixed with the language-dependent group name followed by a
            ' line break.
            Return AcScriptItemGroupName & ": " & vbNewLine & _
                                        "EQPLabelBlocks: Creation of Label-Blocks for Equipment."
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' Group label chosen from CBoxConstants by LanguageCodeAsInt, so it follows the user's
            ' language setting.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_USERSPECDALVOVO(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' The value is a comma-separated list in which one entry ends with a wildcard.
    ''' </summary>
    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "DALVOVO,TORTERIO_*" 'comma separated string list
        End Get
    End Property

    ''' <summary>
    ''' Returns AcScriptItemEnabled, which is True here; an exception while reading it leaves the
    ''' result False.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim dInit As Boolean = False

        Try
            dInit = AcScriptItemEnabled
        Catch ex As Exception

        End Try

        'Return value
        initAssembly = dInit
    End Function

    Public Overrides ReadOnly Property TORTERIORegAppName() As String
        Get
            Return _TORTERIORegAppName
        End Get
    End Property

    Public Overrides ReadOnly Property TORTERIORegAppID() As String
        Get
            Return _TORTERIORegAppID
        End Get
    End Property

#End Region

#Region "EXECUTE FUNCTION"

    ''' <summary>
    ''' Loads every sheet of the equipment Excel file whose name starts with cXLSXSheetNamePrefix
    ''' into a table of that name (columns "header|unit|side", see updateBlockFromTableColumns),
    ''' then creates the label blocks with createEqpBlocks in one transaction, which is committed
    ''' only when that succeeded.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean

        'Check Condition for all module-functions (if module was activated by TORTERIO_MOD...)
        If Me.IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then

            ' Only a failed createEqpBlocks or an exception sets this to False; the early Return
            ' statements bypass it, and Finally still runs for them.
            Dim dRetVal As Boolean = True
            ' Declared outside the Try so that Finally can dispose whichever of these objects were
            ' actually created.
            Dim dExcelPack As OfficeOpenXml.ExcelPackage = Nothing
            Dim dDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim TrAct As Transaction = Nothing
            Dim dEquipmentDetailsDS As DataSet = Nothing
            ' Trimmed text of a cell, "" for an empty one.
            Dim dCellText As Func(Of OfficeOpenXml.ExcelWorksheet, Integer, Integer, String) = _
                Function(wsh, row, col) If(wsh.Cells(row, col).Value Is Nothing, "", wsh.Cells(row, col).Value.ToString.Trim)

            Try
                '#Equipment-Details file: the property when valid, else asked from the user
                Dim dFileName As String = pEquipmentXLSXFileName
                ' The second check applies the same rules to the name getFileNameXLSX returns,
                ' which receives the current setting and the drawing name; that name is not
                ' trimmed before the check.
                If Not (dFileName.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(dFileName) AndAlso dFileName.ToUpper.EndsWith(".XLSX")) Then
                    dFileName = getFileNameXLSX(pEquipmentXLSXFileName, AcadDoc.Name)
                    If Not (dFileName.Length > 0 AndAlso My.Computer.FileSystem.FileExists(dFileName) AndAlso dFileName.ToUpper.EndsWith(".XLSX")) Then
                        ' Leaves before any lock or transaction exists, so Finally finds all
                        ' handles Nothing.
                        MessageAdd2("No valid Filename specified for Equipment-Details / Kein gültiger Dateiname für Equipment-Details angegeben, function cancelled.", Nothing, MsgTypes.Standard, False, Nothing)
                        Return False
                    End If
                End If

                '#One table per equipment sheet
                Try
                    ' Any error while opening or reading the workbook ends up in the inner Catch,
                    ' which reports the file name and returns False before the drawing is touched.
                    dExcelPack = New OfficeOpenXml.ExcelPackage(New System.IO.FileInfo(dFileName))
                    dEquipmentDetailsDS = New DataSet
                    ' Sheets are read in workbook order, and this order becomes the order of the
                    ' label groups in every border.
                    For Each dSheet As OfficeOpenXml.ExcelWorksheet In dExcelPack.Workbook.Worksheets
                        If dSheet.Name.ToUpper.StartsWith(cXLSXSheetNamePrefix) Then
                            ' A sheet needs a header and a data value in its first column.
                            If dCellText(dSheet, XLSXSheetRow_AttNameLine1, 1).Length > 0 AndAlso dCellText(dSheet, XLSXSheetRow_DataStart, 1).Length > 0 Then
                                ' Each table takes the sheet's name, and that name (prefix
                                ' included) is the group name that equipment items must match.
                                Dim dTable As DataTable = dEquipmentDetailsDS.Tables.Add(dSheet.Name)
                                ' Columns up to the first empty header cell. Names: "HEADER",
                                ' "HEADER|unit" or "HEADER|unit|side" (unit may be empty), so
                                ' part 0, 1 and 2 of the name are header, unit and side.
                                Dim dCol As Integer = 1
                                ' Columns stop at the first empty header cell, so headers in
                                ' columns A to D and F give four columns and F is ignored.
                                Do While dCellText(dSheet, XLSXSheetRow_AttNameLine1, dCol).Length > 0
                                    Dim dColName As String = dCellText(dSheet, XLSXSheetRow_AttNameLine1, dCol)
                                    Dim dUnit As String = dCellText(dSheet, XLSXSheetRow_AttNameLine2, dCol)
                                    Dim dSide As String = dCellText(dSheet, XLSXSheetRow_AttNameLine3, dCol)
                                    ' The side takes priority over the unit: when a side is
                                    ' present the name gets both separators even if the unit is
                                    ' empty, which keeps the side at part 2.
                                    If dSide.Length > 0 Then
                                        dColName &= EQPLabelBlockGlobals.cXLSXAttNameSeparator & dUnit & EQPLabelBlockGlobals.cXLSXAttNameSeparator & dSide
                                    ElseIf dUnit.Length > 0 Then
                                        dColName &= EQPLabelBlockGlobals.cXLSXAttNameSeparator & dUnit
                                    End If
                                    ' Every column is String, which updateBlockFromTableColumns
                                    ' requires before it maps columns beyond index 1.
                                    dTable.Columns.Add(dColName, GetType(String))
                                    dCol += 1
                                Loop
                                ' Rows from XLSXSheetRow_DataStart up to the first blank row;
                                ' empty cells stay DBNull.
                                Dim dRowIdx As Integer = XLSXSheetRow_DataStart
                                ' Runs at least once with the data start row, which is known to
                                ' hold a value in column 1.
                                Do
                                    Dim dNewRow As DataRow = dTable.NewRow
                                    Dim dRowWithData As Boolean = False
                                    For dC As Integer = 1 To dTable.Columns.Count
                                        Dim dVal As String = dCellText(dSheet, dRowIdx, dC)
                                        If dVal.Length > 0 Then
                                            ' Excel columns are 1-based and DataTable columns
                                            ' 0-based, so column dC goes to index dC - 1; cells
                                            ' left unset stay DBNull.
                                            dNewRow(dC - 1) = dVal
                                            dRowWithData = True
                                        End If
                                    Next
                                    ' A row with at least one filled cell is kept even if its
                                    ' first column is empty; only a completely blank row ends the
                                    ' table.
                                    If Not dRowWithData Then Exit Do
                                    dTable.Rows.Add(dNewRow)
                                    dRowIdx += 1
                                Loop
                            Else
                                MessageAdd2("Sheet '" & dSheet.Name & "' does not contain EQP-Data / Tabelle enthält keine EQP-Daten.", Nothing, MsgTypes.Standard, False, Nothing)
                            End If
                        Else
                            MessageAdd2("Sheet-Name '" & dSheet.Name & "' does not start with '" & cXLSXSheetNamePrefix & "' / Tabellenname beginnt nicht mit '" & cXLSXSheetNamePrefix & "'.", Nothing, MsgTypes.Standard, False, Nothing)
                        End If
                    Next
                Catch ex As Exception
                    MessageAdd2("Error accessing the Equipment-Details file ('" & dFileName & "') / Fehler beim Zugriff auf die Equipment-Details-Datei, function cancelled.", ex, MsgTypes.Standard, False, Nothing)
                    Return False
                End Try

                ' Reached when every sheet was skipped for its name or for missing header and data
                ' cells.
                If dEquipmentDetailsDS.Tables.Count = 0 Then
                    MessageAdd2("No valid data found within Equipment-Details file ('" & dFileName & "') / Keine gültigen Daten in der Equipment-Details-Datei gefunden, function cancelled.", Nothing, MsgTypes.Standard, False, Nothing)
                    Return False
                End If

                '#Group order = order of the tables (sheets)
                Dim dGroupOrder(dEquipmentDetailsDS.Tables.Count - 1) As String
                ' Group names are the table names as written in the sheets;
                ' createEquipmentDetailBlocks upper-cases them before comparing them with each
                ' item's group.
                For dI As Integer = 0 To dEquipmentDetailsDS.Tables.Count - 1
                    dGroupOrder(dI) = dEquipmentDetailsDS.Tables(dI).TableName
                Next

                ' The lock is held across the whole transaction and released in Finally only after
                ' the transaction has been disposed.
                dDocLock = AcadDoc.LockDocument()
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction()
                ' createEqpBlocks erases the old labels before it can fail, so the transaction is
                ' committed only on success.
                If createEqpBlocks(AcadDoc.Database, TrAct, dGroupOrder, dEquipmentDetailsDS) Then
                    ' Commit keeps the erasures and insertions; on failure the transaction is
                    ' disposed without Commit and everything it changed is rolled back.
                    TrAct.Commit()
                Else
                    dRetVal = False
                End If

            Catch ex As Exception
                MessageAdd2("Error during 'executeFunction' / Fehler bei Ausführung von 'executeFunction'.", ex, MsgTypes.Standard, False, Nothing)
                dRetVal = False
            Finally
                ' Disposing an uncommitted transaction aborts it, so a failure at any stage leaves
                ' the drawing unchanged.
                If Not TrAct Is Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                ' Released after the transaction so no open transaction outlives the document
                ' lock.
                If Not dDocLock Is Nothing Then
                    dDocLock.Dispose()
                    dDocLock = Nothing
                End If
                If Not dEquipmentDetailsDS Is Nothing Then
                    dEquipmentDetailsDS.Dispose()
                    dEquipmentDetailsDS = Nothing
                End If
                If Not dExcelPack Is Nothing Then
                    dExcelPack.Dispose()
                    dExcelPack = Nothing
                End If
            End Try

            Return dRetVal
        Else
            ' The German text is chosen when the language code starts with "DE"; every other
            ' language gets the English message.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName().Name & ").", Nothing, MsgTypes.Standard, False, Nothing)
            Else
                MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName().Name & ").", Nothing, MsgTypes.Standard, False, Nothing)
            End If
            Return False
        End If

    End Function

#End Region

#Region "FUNCTIONS "

    ''' <summary>
    ''' Makes three passes over model space: the first collects the borders, the second erases old
    ''' label blocks, and the third assigns equipment blocks to borders before each border creates
    ''' its labels. Returns False when no border or no equipment in a border is found, or when any
    ''' border's creation throws; the caller then rolls back the erasures.
    ''' </summary>
    Private Function createEqpBlocks(ByRef AcadDocDB As Autodesk.AutoCAD.DatabaseServices.Database, ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef EQPLabelGroupOrder As String(), ByRef EquipmentDetailsDS As System.Data.DataSet) As Boolean

        Dim statResult As Boolean = True

        Try
            Dim objCountAll As Integer = 0
            Dim objCountMatch As Integer = 0

            ' Model space is opened for read; entities are opened one by one through the same
            ' transaction and upgraded only when they must change.
            Dim dModSp_BLTblRec As BlockTableRecord = getModelSpace(TrAct, AcadDocDB, OpenMode.ForRead)
            Dim dBorderBlRefColl As New Collection

            For Each objId As ObjectId In dModSp_BLTblRec
                objCountAll += 1
                ' Only block references (DXF INSERT) can be borders; erased and invalid ids are
                ' skipped.
                If objId.IsValid AndAlso Not objId.IsErased AndAlso objId.ObjectClass.DxfName = CBoxToolsCAD.CBoxConstants.DXFTYPE_INSERT Then
                    objCountMatch += 1
                    Dim BlRefCurrent As BlockReference = CType(TrAct.GetObject(objId, OpenMode.ForRead), BlockReference)
                    ' Proxy references have no usable block data and are ignored.
                    If Not BlRefCurrent.IsAProxy Then
                        '#Go through all BorderInserts
                        Dim dBlName As String = BlRefCurrent.Name.ToUpper
                        ' Names of xref-dependent blocks contain "|"; only the part after the
                        ' first "|" is kept, so "PLAN|FRAME" is filtered as "FRAME".
                        If dBlName.Contains("|") Then
                            dBlName = dBlName.Split(New Char() {"|"c})(1)
                        End If
                        ' For a dynamic block the name from getBlockName replaces the reference's
                        ' own name, so the filter sees that name.
                        If BlRefCurrent.IsDynamicBlock Then
                            dBlName = getBlockName(TrAct, BlRefCurrent, BlRefCurrent.IsDynamicBlock).ToUpper
                        End If

                        ' A border must pass both the block name filter and the layer name filter.
                        If pValInList(dBlName, DWGBorderBlock_BlockNameFilter) Then
                            'Check if Layer of Borderblock could be of desired input-layer...
                            Dim strDrawLayerName As String = BlRefCurrent.Layer
                            If strDrawLayerName.Contains("|") Then
                                strDrawLayerName = strDrawLayerName.Split(New Char() {"|"c})(1)
                            End If
                            If pValInList(strDrawLayerName, DWGBorderBlock_LayerNameFilter) Then
                                '#Drawing-Rahmen found , add to dBorderBlRefColl
                                dBorderBlRefColl.Add(New myBorderBlockItem(BlRefCurrent))
                            End If
                        End If
                    Else
                        'BlRef is a AcadProxy_BlockReference
                    End If
                End If
            Next

            If dBorderBlRefColl.Count > 0 Then
                'Found different Borders, create individual collection of EQPLabel-Blockrefs for each Border...
                Debug.Print("BorderCollCount: " & dBorderBlRefColl.Count.ToString)

                objCountAll = 0
                objCountMatch = 0
                '#Erase existing EQP-Label-Blocks again in Modelspace!
                For Each ObjId As ObjectId In dModSp_BLTblRec
                    objCountAll += 1
                    If ObjId.IsValid AndAlso Not ObjId.IsErased AndAlso ObjId.ObjectClass.DxfName = CBoxToolsCAD.CBoxConstants.DXFTYPE_INSERT Then
                        objCountMatch += 1
                        'Check if direct or via dynamic block reference and get the effective block name 
                        Dim actBlRef As BlockReference = TryCast(TrAct.GetObject(ObjId, OpenMode.ForRead), BlockReference)
                        If actBlRef Is Nothing = False Then
                            Dim actBlName As String = actBlRef.Name
                            ' Dynamic references are matched through their
                            ' DynamicBlockTableRecord, so label blocks are found by their
                            ' definition name even after their dynamic width and height have been
                            ' changed.
                            If actBlRef.IsDynamicBlock Then
                                actBlName = DirectCast(TrAct.GetObject(actBlRef.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord).Name
                            End If
                            ' The comparison is case-insensitive; only the 1-column and 2-column
                            ' label names are matched.
                            If actBlName.ToUpper = EQPLabelBlock_BlockName1.ToUpper _
                                OrElse actBlName.ToUpper = EQPLabelBlock_BlockName2.ToUpper Then
                                actBlRef.UpgradeOpen()
                                actBlRef.Erase()
                            End If
                        End If
                    End If
                Next

                Dim objCountEqpMatch As Integer = 0
                ' Equipment pass: getEquipmentBlockItem decides which references are equipment,
                ' and only items that carry a data row (XLSXRow) are placed.
                For Each OBJId As ObjectId In dModSp_BLTblRec
                    If OBJId.ObjectClass.DxfName = CBoxToolsCAD.CBoxConstants.DXFTYPE_INSERT Then
                        Dim myBlRef As BlockReference = DirectCast(TrAct.GetObject(OBJId, OpenMode.ForRead), BlockReference)
                        Debug.Print(myBlRef.Name & ": " & Hex(myBlRef.Handle.Value))
                        Dim myEqpItem As myEquipmentBlockItem = myEquipmentBlockItem.getEquipmentBlockItem(myBlRef, TrAct, EquipmentDetailsDS, 1, True)
                        If myEqpItem Is Nothing = False Then
                            If myEqpItem.XLSXRow Is Nothing = False Then
                                For Each borderBlItem As myBorderBlockItem In dBorderBlRefColl
                                    'Are eqpblockrefs of this border?
                                    If borderBlItem.isPointInExtents(myBlRef.Position) Then
                                        borderBlItem.addEquipmentBlRef(myEqpItem)
                                        objCountEqpMatch += 1
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next

                If objCountEqpMatch > 0 Then
                    For Each borderBlItem As myBorderBlockItem In dBorderBlRefColl
                        ' Each border has its own Try, so an error in one border is reported and
                        ' the remaining borders are still processed, while the overall result
                        ' becomes False.
                        Try
                            borderBlItem.createEquipmentDetailBlocks(TrAct, EQPLabelGroupOrder, Me, pEQPLabelBlock_Multilingual)
                        Catch ex As Exception
                            MessageAdd2("Error creating Equipment-Detail-Blocks / Fehler beim Erstellen der Equipment-Detail-Blöcke, function cancelled.", ex, MsgTypes.Standard, False, Nothing)
                            statResult = False
                        End Try
                    Next
                Else
                    MessageAdd2("No Equipment-Blocks found in modelspace (within borders) of current drawing / Keine Equipment-Blöcke in Modellbereich (innerhalb der Rahmen) gefunden, function cancelled.", Nothing, MsgTypes.Standard, False, Nothing)
                    statResult = False
                End If

            Else
                '#Keine gültigen Drawing-Border gefunden...
                MessageAdd2("No Block-Insertion for BorderBlockFilter: '" & DWGBorderBlock_BlockNameFilter & "' / LayerFilter: '" & DWGBorderBlock_LayerNameFilter & "' found in current drawing, function cancelled.", Nothing, MsgTypes.Standard, False, Nothing)
                statResult = False
            End If

        Catch ex As Exception
            MessageAdd2("Error during 'executeFunction' / Fehler bei Ausführung von 'executeFunction'.", ex, MsgTypes.Standard, False, Nothing)
            statResult = False
        End Try

        Return statResult

    End Function

#End Region

#Region "PUBLIC PROPERTIES with CBOXPROPERTY Attributes"

    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DisplayName("Borderblock: BlockNameFilter"), _
     System.ComponentModel.Description("Filter for BorderBlock-BlockNames (to find/select block-insertions representing borders), Wildchar allowed, multiple different blocknames separated with comma (,)."), _
     System.ComponentModel.Category("Function-Details"), _
     System.ComponentModel.DefaultValue("SYSARO_PL_DRAWING_FRAME_VARIABLE")>
    Public Property DWGBorderBlock_BlockNameFilter() As String
        Get
            Return pDWGBorderBlock_BlockNameFilter
        End Get
        Set(ByVal Value As String)
            ' A blank entry is stored as "*", so the filter is never empty; with the wildcards the
            ' description allows, this matches every name.
            If Value.Trim.Length = 0 Then Value = "*"
            pDWGBorderBlock_BlockNameFilter = Value.Trim
        End Set
    End Property
    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DisplayName("Borderblock: LayerNameFilter"), _
     System.ComponentModel.Description("Filter for BorderBlock-LayerNames (to find/select block-insertions representing borders), Wildchar allowed, multiple different layernames separated with comma (,)."), _
     System.ComponentModel.Category("Function-Details"), _
     System.ComponentModel.DefaultValue("??PLKOPFF--")>
    Public Property DWGBorderBlock_LayerNameFilter() As String
        Get
            Return pDWGBorderBlock_LayerNameFilter
        End Get
        Set(ByVal Value As String)
            If Value.Trim.Length = 0 Then Value = "*"
            pDWGBorderBlock_LayerNameFilter = Value.Trim
        End Set
    End Property

    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DisplayName("BlockName: 1 Column"), _
     System.ComponentModel.Description("Name of block to be used for default EQP-Label-Blocks (header of group and 1-column details)."), _
     System.ComponentModel.Category("Function-Details"), _
     System.ComponentModel.DefaultValue("SYSARO_EQPDetails1")>
    Public Property EQPLabelBlock_BlockName1() As String
        Get
            Return pEQPLabelBlock_BlockName1
        End Get
        Set(ByVal Value As String)
            ' A blank name is rejected with a message and the previous name is kept.
            If Value.Trim.Length = 0 Then
                MsgBox("Value for 'BlockName: 1 Column' has to be defined.")
            Else
                pEQPLabelBlock_BlockName1 = Value.Trim
            End If
        End Set
    End Property
    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DisplayName("BlockName: 2 Columns"), _
     System.ComponentModel.Description("Name of block to be used for EQP-Label-Blocks having 2 columns."), _
     System.ComponentModel.Category("Function-Details"), _
     System.ComponentModel.DefaultValue("SYSARO_EQPDetails2")>
    Public Property EQPLabelBlock_BlockName2() As String
        Get
            Return pEQPLabelBlock_BlockName2
        End Get
        Set(ByVal Value As String)
            If Value.Trim.Length = 0 Then
                MsgBox("Value for 'BlockName: 2 Columns' has to be defined.")
            Else
                pEQPLabelBlock_BlockName2 = Value.Trim
            End If
        End Set
    End Property
    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DisplayName("Block Multilingual"), _
     System.ComponentModel.Description("If this is activated then from the Excel-Sheet a second column for name in 2nd language is used."), _
     System.ComponentModel.Category("Function-Details"), _
     System.ComponentModel.DefaultValue(False)>
    Public Property EQPLabel_Multilingual() As Boolean
        Get
            Return pEQPLabelBlock_Multilingual
        End Get
        Set(ByVal Value As Boolean)
            pEQPLabelBlock_Multilingual = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DisplayName("LayerName"), _
     System.ComponentModel.Description("Name of Layer to insert the label blocks."), _
     System.ComponentModel.Category("Function-Details"), _
     System.ComponentModel.DefaultValue("TEXT")>
    Public Property EQPLabelBlock_LayerName() As String
        Get
            Return pEQPLabelBlock_LayerName
        End Get
        Set(ByVal Value As String)
            ' Invalid names keep the previous layer name; only a trimmed, non-empty name without
            ' disallowed characters is stored.
            If Value.Trim.Length = 0 Then
                MsgBox("Layername entered is not valid (length of name = 0)")
            ElseIf Value.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                MsgBox("Layername entered contains invalid characters (not allowed: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
            Else
                pEQPLabelBlock_LayerName = Value.Trim
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DisplayName("Distance first Block: from LEFT"), _
     System.ComponentModel.Description("Distance of the first block from the left margin of the Drawing-Border."), _
     System.ComponentModel.Category("Function-Details"), _
     System.ComponentModel.DefaultValue(20.0)>
    Public Property EQPLabelBlocks_DistFromLeft() As Double
        Get
            Return pEQPLabelBlocks_DistFromLeft
        End Get
        Set(ByVal Value As Double)
            pEQPLabelBlocks_DistFromLeft = Value
        End Set
    End Property
    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DisplayName("Distance first Block: from TOP"), _
     System.ComponentModel.Description("Distance of the first block from the top margin of the Drawing-Border."), _
     System.ComponentModel.Category("Function-Details"), _
     System.ComponentModel.DefaultValue(5.0)>
    Public Property EQPLabelBlocks_DistFromTop() As Double
        Get
            Return pEQPLabelBlocks_DistFromTop
        End Get
        Set(ByVal Value As Double)
            pEQPLabelBlocks_DistFromTop = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DisplayName("Distance last Block: from RIGHT"), _
     System.ComponentModel.Description("Minimal Distance between last block and the right margin of the Drawing-Border." & vbNewLine & "Otherwise a new line of label blocks will be started."), _
     System.ComponentModel.Category("Function-Details"), _
     System.ComponentModel.DefaultValue(185.0)>
    Public Property EQPLabelBlocks_DistFromRight() As Double
        Get
            Return pEQPLabelBlocks_DistFromRight
        End Get
        Set(ByVal Value As Double)
            pEQPLabelBlocks_DistFromRight = Value
        End Set
    End Property
    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DisplayName("Distance between Groups (horizontal)"), _
     System.ComponentModel.Description("Distance between the label-blocks from one group to the other." & vbNewLine & "Otherwise a new line of label blocks will be started."), _
     System.ComponentModel.Category("Function-Details"), _
     System.ComponentModel.DefaultValue(10.0)>
    Public Property EQPLabelBlocks_DistBetweenGroupsX() As Double
        Get
            Return pEQPLabelBlocks_DistBetweenGroupsX
        End Get
        Set(ByVal Value As Double)
            pEQPLabelBlocks_DistBetweenGroupsX = Value
        End Set
    End Property
    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DisplayName("Distance between Rows (vertical)"), _
     System.ComponentModel.Description("Distance between one row of label-blocks to the next one."), _
     System.ComponentModel.Category("Function-Details"), _
     System.ComponentModel.DefaultValue(10.0)>
    Public Property EQPLabelBlocks_DistBetweenLinesY() As Double
        Get
            Return pEQPLabelBlocks_DistBetweenLinesY
        End Get
        Set(ByVal Value As Double)
            pEQPLabelBlocks_DistBetweenLinesY = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DisplayName("XLSXFile: FileName Equiment-Details"), _
     System.ComponentModel.Description("Name of an Excel file that hold the equipment details." & vbNewLine & "If file is not specified it will be requested during the function execution."), _
     System.ComponentModel.Category("Function-Details"), _
     System.ComponentModel.Editor(GetType(EQPLabelBlockGlobals.Filtered_OpenFileNameEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property TemplateFullName() As String
        Get
            Return pEquipmentXLSXFileName
        End Get
        Set(ByVal Value As String)
            ' The trimmed value is stored before the checks, so a name with another extension or a
            ' missing file stays set after the message; executeFunction then rejects it and asks
            ' for a file.
            pEquipmentXLSXFileName = Value.Trim
            If pEquipmentXLSXFileName.Length = 0 Then
            ElseIf Not pEquipmentXLSXFileName.ToUpper.EndsWith(".XLSX") Then
                MsgBox("File specified in 'XLSXFile: FileName Equiment-Details' is not a XLSX file.")
            ElseIf Not My.Computer.FileSystem.FileExists(Value.Trim) Then
                ' The missing-file message appears only when the module is activated; otherwise
                ' the name is kept without a warning, as the comment below says.
                If pIsActivated Then
                    MsgBox("File specified in 'XLSXFile: FileName Equiment-Details' does not exist, filename is invalid.")
                Else
                    'Just Dropped Onto Me, filename attached possibly not on user machine
                End If
            Else
                pEquipmentXLSXFileName = Value.Trim
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DisplayName("XLSXFile: SheetRow AttName"), _
     System.ComponentModel.Description("Row/Line in XLSX-Sheet which contains the header/attribute-name"), _
     System.ComponentModel.Category("Function-Details"), _
     System.ComponentModel.DefaultValue(11)>
    Public Property XLSXSheetRow_AttNameLine1() As Integer
        Get
            Return pXLSXSheetRow_AttNameLine1
        End Get
        Set(ByVal Value As Integer)
            ' Each row setter checks only for a positive value; nothing checks the order of the
            ' header, unit, side and data rows.
            If Value > 0 Then
                pXLSXSheetRow_AttNameLine1 = Value
            Else
                MsgBox("Value of 'XLSXFile: SheetRow AttName' has to be > 0.")
            End If
        End Set
    End Property
    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DisplayName("XLSXFile: SheetRow Unit"), _
     System.ComponentModel.Description("Row/Line in XLSX-Sheet which contains the unit for the value."), _
     System.ComponentModel.Category("Function-Details"), _
     System.ComponentModel.DefaultValue(12)>
    Public Property XLSXSheetRow_AttNameLine2() As Integer
        Get
            Return pXLSXSheetRow_AttNameLine2
        End Get
        Set(ByVal Value As Integer)
            If Value > 0 Then
                pXLSXSheetRow_AttNameLine2 = Value
            Else
                MsgBox("Value of 'XLSXFile: SheetRow Unit' has to be > 0.")
            End If
        End Set
    End Property
    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DisplayName("XSLXFile: SheetRow Shell/TubeSide"), _
     System.ComponentModel.Description("Row/Line in XLSX-Sheet which contains 'SHELL SIDE' or 'TUBE SIDE' in case of exchanger(s)."), _
     System.ComponentModel.Category("Function-Details"), _
     System.ComponentModel.DefaultValue(13)>
    Public Property XLSXSheetRow_AttNameLine3() As Integer
        Get
            Return pXLSXSheetRow_AttNameLine3
        End Get
        Set(ByVal Value As Integer)
            If Value > 0 Then
                pXLSXSheetRow_AttNameLine3 = Value
            Else
                MsgBox("Value of 'XSLXFile: SheetRow Shell/TubeSide' has to be > 0.")
            End If
        End Set
    End Property
    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DisplayName("XLSXFile: SheetRow 1stData"), _
     System.ComponentModel.Description("Row/Line in XLSX-Sheet where data values starts."), _
     System.ComponentModel.Category("Function-Details"), _
     System.ComponentModel.DefaultValue(14)>
    Public Property XLSXSheetRow_DataStart() As Integer
        Get
            Return pXLSXSheetRow_DataStart
        End Get
        Set(ByVal Value As Integer)
            If Value > 0 Then
                pXLSXSheetRow_DataStart = Value
            Else
                MsgBox("Value of 'XLSXFile: SheetRow 1stData' has to be > 0.")
            End If
        End Set
    End Property

    'ADD NEW FEATURES IN PARAGRAPH ABOVE
    <System.ComponentModel.Browsable(True), _
    System.ComponentModel.DisplayName("Include XRef's"), _
    System.ComponentModel.Description("In case XRef's exist in modelspace they will be scanned and updated too." & vbNewLine & "Wenn XRef's im Modellbereich vorhanden sind, dann mit durchsuchen und aktualisieren."), _
    System.ComponentModel.Category("Function-Details"), _
    System.ComponentModel.DefaultValue(False)>
    Public Property IncludeXRef() As Boolean
        Get
            Return pIncludeXRef
        End Get
        Set(ByVal Value As Boolean)
            pIncludeXRef = Value
        End Set
    End Property

    Private pIncludeXRef As Boolean = False

#End Region

#Region "SUB CLASSES"

    ''' <summary>
    ''' One drawing border: the base class supplies the border reference, its extents and the
    ''' collection of equipment items inside it, which this class fills and turns into label blocks.
    ''' </summary>
    Friend Class myBorderBlockItem
        Inherits myBorderBlockItemBase

        Public Sub New(ByRef BlRef As BlockReference)
            MyBase.New(BlRef)
        End Sub

        Public Sub addEquipmentBlRef(ByRef EQPItem As myEquipmentBlockItem)
            ' The collection is created on first use, so a border without equipment keeps Nothing
            ' and createEquipmentDetailBlocks does nothing for it.
            If pEquipmentBlocksInBorder Is Nothing Then pEquipmentBlocksInBorder = New Collection
            pEquipmentBlocksInBorder.Add(EQPItem)
        End Sub

        ''' <summary>
        ''' Places, for each group in sheet order, one header block followed by one detail block per
        ''' equipment item, left to right from the border's top-left margin. When a block passes the
        ''' right limit it starts a new row; for a detail block the group header is also copied to
        ''' the start of that row.
        ''' </summary>
        Friend Sub createEquipmentDetailBlocks(ByRef TrAct As Transaction, _
                                               ByVal EQPLabelGroupOrder() As String, _
                                               ByRef myBaseProperties As AcScriptObjects_USERSPECDALVOVO_EQPLabelBlocks, _
                                               ByVal MultiLingual As Boolean)
            If pEquipmentBlocksInBorder Is Nothing = False AndAlso pEquipmentBlocksInBorder.Count > 0 Then
                ' Sorting by Key fixes the order of detail blocks within a group; items with a Key
                ' already present are dropped, keeping the first one.
                Dim dEqpItemList As New SortedList(Of String, myEquipmentBlockItem)
                For Each EqpItem As myEquipmentBlockItem In pEquipmentBlocksInBorder
                    If dEqpItemList.ContainsKey(EqpItem.Key) = False Then
                        dEqpItemList.Add(EqpItem.Key, EqpItem)
                    End If
                Next

                ' New labels go into the block table record that owns the border, so they end up
                ' in the same space as the border.
                Dim DBtr As BlockTableRecord = TrAct.GetObject(Me.pBorderBlRef.OwnerId, OpenMode.ForWrite)

                'LayerID of new label-blocks...
                Dim dLayerId As ObjectId = CBoxToolsCAD.createLayer(TrAct, pBorderBlRef.Database, myBaseProperties.EQPLabelBlock_LayerName, False)

                Dim dLblBl_Scale As Scale3d = New Scale3d(1.0, 1.0, 1.0)

                Dim dLblBR_Rot As Double = 0.0
                ' The origin is the top-left corner of the border's extents moved inward by the
                ' left and top distances.
                Dim dLblBl_OrgnPos_X As Double = pBorderExtents.MinPoint.X + myBaseProperties.EQPLabelBlocks_DistFromLeft
                Dim dLblBl_OrgnPos_Y As Double = pBorderExtents.MaxPoint.Y - myBaseProperties.EQPLabelBlocks_DistFromTop
                'Only for start:
                Dim dLblBl_Pos_X As Double = dLblBl_OrgnPos_X
                Dim dLblBl_Pos_Y As Double = dLblBl_OrgnPos_Y
                ' Height of the tallest block in the current row; it decides how far the next row
                ' is lowered.
                Dim dLblBl_LastHeight As Double = 0.0

                Dim dLblBl_LastGroup As String = ""
                Dim dLblBR_Ref As BlockReference = Nothing

                ' The item list is scanned once per group; items whose group matches no sheet name
                ' get no label.
                For Each EQPLabelGroup As String In EQPLabelGroupOrder
                    ' Reset for every group; filling the header may raise it to 2 through its
                    ' ByRef argument, which then selects the 2-column block for the group's
                    ' details.
                    Dim dNumberColumn As Integer = 1
                    For Each EqpItem1 As myEquipmentBlockItem In dEqpItemList.Values
                        ' The item's Group is compared with the upper-cased sheet name, so only an
                        ' upper-case Group value can match.
                        If EqpItem1.Group = EQPLabelGroup.ToUpper Then
                            If dLblBl_LastGroup <> EqpItem1.Group Then
                                ' The X gap between groups is skipped when X is at the row start,
                                ' for example right after a wrap.
                                If dLblBl_Pos_X <> dLblBl_OrgnPos_X Then dLblBl_Pos_X += myBaseProperties.EQPLabelBlocks_DistBetweenGroupsX
                                dLblBl_LastGroup = EQPLabelGroup.ToUpper
                                'Create new Group-Header-Block
                                If myBaseProperties.EQPLabelBlock_BlockName1.Trim.Length > 0 Then
                                    Dim dPos As Point3d = New Point3d(dLblBl_Pos_X, dLblBl_Pos_Y, 0)

                                    ' Looked up in the border's database; when the definition is
                                    ' missing, no header is made and dLblBR_Ref keeps the previous
                                    ' group's header, which the wrap logic may then copy.
                                    Dim dBlObjId As ObjectId = BlockRecTableID(TrAct, pBorderBlRef.Database, myBaseProperties.EQPLabelBlock_BlockName1, False)
                                    If dBlObjId.IsValid AndAlso Not dBlObjId.IsErased Then
                                        'Block Found...
                                        Dim dNewRefId As ObjectId = CBoxToolsCAD.insertBlockRef(dBlObjId, DBtr, dPos, dLblBR_Rot, dLblBl_Scale, dLayerId, pBorderBlRef.Database, TrAct)

                                        dLblBR_Ref = DirectCast(TrAct.GetObject(dNewRefId, OpenMode.ForRead), BlockReference)

                                        ' Header mode writes column names instead of values and
                                        ' detects paired columns, setting dNumberColumn.
                                        updateBlockFromTableColumns(TrAct, dLblBR_Ref, EqpItem1.XLSXRow, True, dNumberColumn, MultiLingual)

                                        'Check new position of lblblref, if must be moved to be within border (Eck rechts oben - margin < b)
                                        dLblBl_Pos_X = dLblBR_Ref.GeometricExtents.MaxPoint.X
                                        ' Example: border MaxPoint.X 841 and right distance 185
                                        ' give a limit of 656; a header ending at 670 is moved to
                                        ' the row start, lowered by the last height plus the row
                                        ' gap.
                                        If dLblBl_Pos_X > pBorderExtents.MaxPoint.X - myBaseProperties.EQPLabelBlocks_DistFromRight Then
                                            dLblBl_Pos_X = dLblBl_OrgnPos_X
                                            'Neue Y Position ermitteln
                                            dLblBl_Pos_Y = dLblBl_Pos_Y - dLblBl_LastHeight - myBaseProperties.EQPLabelBlocks_DistBetweenLinesY
                                            If Not dLblBR_Ref.IsWriteEnabled Then dLblBR_Ref.UpgradeOpen()
                                            BlockRefMove_noMatrix(TrAct, dLblBR_Ref, New Point3d(dLblBl_Pos_X, dLblBl_Pos_Y, 0))
                                            dLblBl_Pos_X = dLblBR_Ref.GeometricExtents.MaxPoint.X
                                            dLblBl_LastHeight = 0
                                        End If
                                        ' Keeps the row height at the maximum of the header
                                        ' heights in the row; detail blocks do not change it.
                                        If dLblBl_LastHeight < Math.Abs(dLblBR_Ref.GeometricExtents.MaxPoint.Y - dLblBR_Ref.GeometricExtents.MinPoint.Y) Then
                                            dLblBl_LastHeight = Math.Abs(dLblBR_Ref.GeometricExtents.MaxPoint.Y - dLblBR_Ref.GeometricExtents.MinPoint.Y)
                                        End If

                                    Else
                                        'Block NOT Found
                                    End If
                                End If
                            Else
                                'Previous Group and new group are equal, so no RowHeader to create.
                            End If


                            'Create new Detail-Block using EqpItem1 (which is as content)
                            Dim dPos_Detail As Point3d = New Point3d(dLblBl_Pos_X, dLblBl_Pos_Y, 0)
                            ' The column count found in the header decides between the 1-column
                            ' and 2-column block for every detail in this group.
                            Dim dBlockName As String = If(dNumberColumn = 1, myBaseProperties.EQPLabelBlock_BlockName1, myBaseProperties.EQPLabelBlock_BlockName2)
                            Dim dBlObjId2 As ObjectId = BlockRecTableID(TrAct, pBorderBlRef.Database, dBlockName, False)
                            ' When the definition is missing the detail is skipped, and X and the
                            ' row stay unchanged.
                            If dBlObjId2.IsValid AndAlso Not dBlObjId2.IsErased Then
                                'Block Found...
                                Dim dNewRefId As ObjectId = CBoxToolsCAD.insertBlockRef(dBlObjId2, DBtr, dPos_Detail, dLblBR_Rot, dLblBl_Scale, dLayerId, pBorderBlRef.Database, TrAct)
                                Dim dDetailBR_Ref As BlockReference = DirectCast(TrAct.GetObject(dNewRefId, OpenMode.ForWrite), BlockReference)

                                updateBlockFromTableColumns(TrAct, dDetailBR_Ref, EqpItem1.XLSXRow, False, dNumberColumn, MultiLingual)

                                'Check new position of lblblref, if must be moved to be within border (Eck rechts oben - margin < b)
                                dLblBl_Pos_X = dDetailBR_Ref.GeometricExtents.MaxPoint.X
                                ' A detail block past the limit starts a new row, and the group
                                ' header is copied there first so that each row of a group begins
                                ' with its header.
                                If dLblBl_Pos_X > pBorderExtents.MaxPoint.X - myBaseProperties.EQPLabelBlocks_DistFromRight Then

                                    ' Cloning the reference does not bring its attribute
                                    ' references, which are separate objects owned by the
                                    ' reference, so each one is cloned, appended to the copy and
                                    ' added to the transaction.
                                    Dim dHeaderBR_Copy As BlockReference = DirectCast(dLblBR_Ref.Clone, BlockReference)
                                    Dim dBTR2 As BlockTableRecord = TrAct.GetObject(dLblBR_Ref.OwnerId, OpenMode.ForRead)
                                    dBTR2.AppendEntity(dHeaderBR_Copy)
                                    TrAct.AddNewlyCreatedDBObject(dHeaderBR_Copy, True)

                                    'Clone AttributeReferences
                                    For Each attId As ObjectId In dLblBR_Ref.AttributeCollection
                                        Dim attRefnew As AttributeReference = DirectCast(TrAct.GetObject(attId, OpenMode.ForRead).Clone, AttributeReference)
                                        dHeaderBR_Copy.AttributeCollection.AppendAttribute(attRefnew)
                                        TrAct.AddNewlyCreatedDBObject(attRefnew, True)
                                    Next

                                    ' New row: X returns to the origin, and Y drops by the last
                                    ' height plus the gap, so Y 585 with height 30 and gap 10
                                    ' becomes 545.
                                    dLblBl_Pos_X = dLblBl_OrgnPos_X
                                    'Neue Y Position ermitteln
                                    dLblBl_Pos_Y = dLblBl_Pos_Y - dLblBl_LastHeight - myBaseProperties.EQPLabelBlocks_DistBetweenLinesY
                                    If Not dHeaderBR_Copy.IsWriteEnabled Then dHeaderBR_Copy.UpgradeOpen()
                                    BlockRefMove_noMatrix(TrAct, dHeaderBR_Copy, New Point3d(dLblBl_Pos_X, dLblBl_Pos_Y, 0))
                                    dLblBl_Pos_X = dHeaderBR_Copy.GeometricExtents.MaxPoint.X
                                    dLblBl_LastHeight = Math.Abs(dHeaderBR_Copy.GeometricExtents.MaxPoint.Y - dHeaderBR_Copy.GeometricExtents.MinPoint.Y)
                                    ' Later wraps in this group copy this newer header, and the
                                    ' row height restarts from its height.
                                    dLblBR_Ref = dHeaderBR_Copy

                                    'Moving NEW Block to same position...
                                    If Not dDetailBR_Ref.IsWriteEnabled Then dDetailBR_Ref.UpgradeOpen()
                                    ' The detail block is placed directly right of the copied
                                    ' header at the new row's Y.
                                    BlockRefMove_noMatrix(TrAct, dDetailBR_Ref, New Point3d(dLblBl_Pos_X, dLblBl_Pos_Y, 0))
                                    dLblBl_Pos_X = dDetailBR_Ref.GeometricExtents.MaxPoint.X
                                End If
                            Else
                            End If
                        End If
                    Next
                Next
            End If
        End Sub

        ''' <summary>
        ''' Writes one data row into a label block. Header mode (fillColumNames) shows column names
        ''' and detects paired columns; detail mode shows values with units. dTab counts the
        ''' attribute lines so that cloned lines step down by the line delta and the HEIGHT
        ''' parameter grows to match. The block's WIDTH is then widened when the text reaches past
        ''' it.
        ''' </summary>
        Private Sub updateBlockFromTableColumns(ByRef TrAct As Transaction, _
                                                ByRef BlRef As BlockReference, _
                                                ByRef Row As DataRow, _
                                                ByVal fillColumNames As Boolean, _
                                                ByRef NumberColumns As Integer, _
                                                ByVal MultiLingual As Boolean)
            Dim dTab As Integer = 0
            Dim dsecColumActive As Boolean = False
            Dim dLastHeader As String = ""
            Dim dAttRefA As AttributeReference = Nothing
            ' Taken before any attribute is added, so the half-width and the 20-unit top band used
            ' later refer to the block as inserted.
            Dim dBlrefMinExtend As Extents3d = BlRef.GeometricExtents

            For colI As Integer = 0 To Row.Table.Columns.Count - 1
                ' Part 0 is the header, part 1 the unit and part 2 the side, matching how
                ' executeFunction built the column names.
                Dim dTempAr() As String = Split(Row.Table.Columns(colI).ColumnName, "|")
                Dim dHeaderValue As String = dTempAr(0)
                Dim dAttrRefValue As String = ""
                If fillColumNames Then
                    dAttrRefValue = dTempAr(0)
                Else
                    ' Empty cells are DBNull, whose ToString gives "", so they leave the attribute
                    ' value empty and no unit is appended.
                    If Row.Item(colI).ToString.Length > 0 Then
                        dAttrRefValue = Row.Item(colI).ToString
                        If dTempAr.GetUpperBound(0) >= 1 Then
                            ' A three-part name with an empty unit still adds the space, so "120"
                            ' becomes "120 " with a trailing blank.
                            dAttrRefValue &= " " & dTempAr(1)
                        End If
                    End If
                End If


                ' Columns 0 and 1 always go to fixed attributes; from column 2 on, lines are added
                ' according to the mode and the column count.
                If colI = 0 Then
                    'Name in Colum01 is for header.
                    If fillColumNames Then
                        BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, cEQPLabelBlock_AttHeaderLeft, dAttrRefValue, False, False)
                        BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, cEQPLabelBlock_AttHeaderCenter, "", False, False)
                    Else
                        BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, cEQPLabelBlock_AttHeaderLeft, "", False, False)
                        BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, cEQPLabelBlock_AttHeaderCenter, dAttrRefValue, False, False)
                    End If
                    dTab = 0
                ElseIf colI = 1 Then
                    'Name in Colum02 is for Header SubA
                    BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, cEQPLabelBlock_AttDetailValue1, dAttrRefValue, False, False)
                    dTab = 1
                Else
                    ' All columns created by executeFunction are String; columns of other types
                    ' would be skipped without adding a line.
                    If Row.Table.Columns(colI).DataType.Equals(GetType(String)) Then
                        If fillColumNames Then
                            'Figure out if there is a sub header 
                            If dLastHeader = dHeaderValue Then
                                ' Two consecutive columns with the same header, such as "TEMP"
                                ' with SHELL SIDE and "TEMP" with TUBE SIDE, mark the group as
                                ' two-column; the caller sees this through the ByRef argument.
                                NumberColumns = 2
                                ' Only at the first pair: dTab advances one step and the line
                                ' cloned for the previous column is moved one more step down.
                                If dsecColumActive = False Then
                                    dsecColumActive = True
                                    dTab += 1
                                    If dAttRefA Is Nothing = False Then
                                        Dim dMatrix As Matrix3d = New Matrix3d
                                        ' In multilingual mode, from tab 5 on, the extra shift is
                                        ' -6.0 instead of the -5.5 line step.
                                        If MultiLingual AndAlso dTab >= 5 Then
                                            dMatrix = Matrix3d.Displacement(New Vector3d(0, -6.0, 0))
                                        Else
                                            dMatrix = Matrix3d.Displacement(New Vector3d(0, cEQPLabelBlock_AttDetailLineDeltaY, 0))
                                        End If
                                        dAttRefA.TransformBy(dMatrix)
                                    End If
                                End If
                            Else
                                'only for single column
                                dAttRefA = getAttRefNew(TrAct, BlRef, cEQPLabelBlock_AttDetailValue1, colI, dAttrRefValue, cEQPLabelBlock_AttDetailLineDeltaY * dTab)
                                dTab += 1
                            End If
                        Else
                            ' Single-column details: every column from index 2 gets its own cloned
                            ' DATA line, one step lower each time.
                            If NumberColumns = 1 Then
                                dAttRefA = getAttRefNew(TrAct, BlRef, cEQPLabelBlock_AttDetailValue1, colI, dAttrRefValue, cEQPLabelBlock_AttDetailLineDeltaY * dTab)
                                dTab += 1
                            Else
                                ' Two-column mapping without multilingual: column 2 to DATA2,
                                ' column 3 to SUBA and A3, column 4 to SUBB and B3, then odd
                                ' columns to A3 clones and even columns to B3 clones. With
                                ' multilingual on, column 3 fills DATA3 and the rest shift one
                                ' index right.
                                If colI = 2 Then
                                    'Name in Colum03 is for Value 1
                                    BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, cEQPLabelBlock_AttDetailValue2, dAttrRefValue, False, False)
                                    dTab = 1
                                ElseIf colI = 3 AndAlso MultiLingual Then
                                    'Name in Colum04 is for Value 2
                                    BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, cEQPLabelBlock_AttDetailValue3, dAttrRefValue, False, False)
                                    dTab = 1
                                ElseIf (colI = 3 AndAlso Not MultiLingual) OrElse (colI = 4 AndAlso MultiLingual) Then
                                    ' The side labels and first pair values are written only when
                                    ' the column name has a side part.
                                    If dTempAr.GetUpperBound(0) >= 2 Then
                                        BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, cEQPLabelBlock_AttDetailValueHeaderSubA, dTempAr(2), False, False)
                                        BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, cEQPLabelBlock_AttDetailValueA3, dAttrRefValue, False, False)
                                    End If
                                ElseIf (colI = 4 AndAlso Not MultiLingual) OrElse (colI = 5 AndAlso MultiLingual) Then
                                    If dTempAr.GetUpperBound(0) >= 2 Then
                                        BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, cEQPLabelBlock_AttDetailValueHeaderSubB, dTempAr(2), False, False)
                                        BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, cEQPLabelBlock_AttDetailValueB3, dAttrRefValue, False, False)
                                    End If
                                    ' After the first pair the tab restarts at 1, so with
                                    ' multilingual off column 5 (A3 clone) and column 6 (B3 clone)
                                    ' sit at -5.5, and column 6 then advances the tab to 2.
                                    dTab = 1
                                ElseIf (colI > 4 AndAlso Not MultiLingual) OrElse colI > 5 Then
                                    ' The parity test pairs each left-column index with the next
                                    ' index on the right; only the right column advances the line.
                                    If (colI Mod 2 <> 0 AndAlso Not MultiLingual) OrElse (colI Mod 2 = 0 AndAlso MultiLingual) Then
                                        dAttRefA = getAttRefNew(TrAct, BlRef, cEQPLabelBlock_AttDetailValueA3, colI, dAttrRefValue, cEQPLabelBlock_AttDetailLineDeltaY * dTab)
                                    Else
                                        dAttRefA = getAttRefNew(TrAct, BlRef, cEQPLabelBlock_AttDetailValueB3, colI, dAttrRefValue, cEQPLabelBlock_AttDetailLineDeltaY * dTab)
                                        dTab += 1
                                    End If
                                Else
                                    'Wrong Column Index...
                                End If
                            End If
                        End If
                    Else

                    End If
                End If
                ' Stored after every column so the next column can detect a repeated header.
                dLastHeader = dHeaderValue
            Next

            Dim dSetLocked As Boolean = False
            ' Val gives 0 when the property value is not numeric, so a block without HEIGHT is
            ' treated as having height 0.
            Dim dLblBL_Height As Double = Val(BlockRefGetDynamicPropValue(BlRef, cEQPLabelBlock_ParamHeight))
            ' AndAlso binds tighter than OrElse, so this reads as multilingual and (header mode or
            ' one column); only then is 0.5 added to the growth.
            If MultiLingual = True AndAlso fillColumNames = True OrElse (MultiLingual AndAlso NumberColumns = 1) Then
                BlockRefSetDynamicPropValue(BlRef, cEQPLabelBlock_ParamHeight, dLblBL_Height + Math.Abs((dTab - 1) * cEQPLabelBlock_AttDetailLineDeltaY - 0.5), dSetLocked)
            Else
                ' Growth is (dTab - 1) × 5.5, so dTab 4 adds 16.5 (17.0 in the multilingual case
                ' above). When dTab is 0 the absolute value still adds 5.5.
                BlockRefSetDynamicPropValue(BlRef, cEQPLabelBlock_ParamHeight, dLblBL_Height + Math.Abs((dTab - 1) * cEQPLabelBlock_AttDetailLineDeltaY), dSetLocked)
            End If
            Dim dLblBL_Width As Double = Val(BlockRefGetDynamicPropValue(BlRef, cEQPLabelBlock_ParamWidth))

            Dim dBloRefExtend As Extents3d = BlRef.GeometricExtents
            ' The width changes only when the extents, now including the added attributes, reach
            ' further right of the insertion point than the current WIDTH.
            If Math.Abs(dBloRefExtend.MaxPoint.X - BlRef.Position.X) > dLblBL_Width Then
                'Check if AttValues are sorted normally or ODD column sorting due multilingual
                If NumberColumns = 1 OrElse fillColumNames Then
                    'fill column...
                    Dim dWidth As Double = Math.Abs(dBloRefExtend.MaxPoint.X - BlRef.Position.X) - dLblBL_Width
                    If dWidth > 0 AndAlso Not fillColumNames Then
                        dWidth *= NumberColumns
                    End If
                    ' Current width plus the part of the text that sticks out past it.
                    Dim dPredictedWidth As Double = dLblBL_Width + dWidth
                    ' Rounds up to the next multiple of 5, adding a full 5 when the value is
                    ' already a multiple, so 42.3 becomes 45 and 40 becomes 45.
                    dPredictedWidth += 5.0 - (dPredictedWidth Mod 5.0)
                    BlockRefSetDynamicPropValue(BlRef, cEQPLabelBlock_ParamWidth, dPredictedWidth, dSetLocked)
                Else
                    'Check if 2 main coloumns
                    Dim dHalfWidth As Double = (dBlrefMinExtend.MaxPoint.X + dBlrefMinExtend.MinPoint.X) / 2.0
                    ' Widest attribute texts in the left and right halves of the original block;
                    ' attributes whose top lies within 20 units of the block's top are left out of
                    ' the measurement.
                    Dim dColA_MaxWitdh As Double = 0.0
                    Dim dColB_MaxWitdh As Double = 0.0
                    ' Empty attributes are skipped, so unused template attributes do not affect
                    ' the width.
                    For Each objID As ObjectId In BlRef.AttributeCollection
                        Dim dAttRef As AttributeReference = TrAct.GetObject(objID, OpenMode.ForRead)
                        If dAttRef.TextString.Trim.Length > 0 Then
                            Dim dAttRefExtend As Extents3d = dAttRef.GeometricExtents
                            If dAttRefExtend.MaxPoint.Y < (dBlrefMinExtend.MaxPoint.Y - 20) Then
                                If dAttRefExtend.MinPoint.X < dHalfWidth Then
                                    If dColA_MaxWitdh < (dAttRefExtend.MaxPoint.X - dAttRefExtend.MinPoint.X) Then dColA_MaxWitdh = (dAttRefExtend.MaxPoint.X - dAttRefExtend.MinPoint.X)
                                Else
                                    If dColB_MaxWitdh < (dAttRefExtend.MaxPoint.X - dAttRefExtend.MinPoint.X) Then dColB_MaxWitdh = (dAttRefExtend.MaxPoint.X - dAttRefExtend.MinPoint.X)
                                End If
                            End If
                        End If
                    Next
                    'Must be Width of block the MAXIMUM WIDTH of both columns ... 
                    Dim dMaxWidth As Double = dColA_MaxWitdh
                    If dColB_MaxWitdh > dColA_MaxWitdh Then
                        dMaxWidth = dColB_MaxWitdh
                    End If
                    ' Twice the wider column plus 5, rounded up like the single-column width, so a
                    ' widest text of 18.2 gives 41.4 and then 45.
                    Dim dNewWidth As Double = dMaxWidth * 2.0 + 5.0
                    dNewWidth += 5.0 - (dNewWidth Mod 5.0)
                    BlockRefSetDynamicPropValue(BlRef, cEQPLabelBlock_ParamWidth, dNewWidth, dSetLocked)

                    ' After the width changes, all right-column lines are aligned on B3's left
                    ' edge. When B3 is missing no alignment is done.
                    Dim dAttRefLast As AttributeReference = BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, cEQPLabelBlock_AttDetailValueB3, OpenMode.ForRead)
                    If dAttRefLast Is Nothing = False Then
                        ' Replaces the tag's last character with "*", so the B3 tag matches every
                        ' clone that getAttRefNew made from it, including two-digit ones such as
                        ' DATAB10.
                        Dim dTagIdent As String = Left(dAttRefLast.Tag, dAttRefLast.Tag.Length - 1) & "*"
                        Dim dMinX_Ref As Double = getAttRef_ExtentsMinX(dAttRefLast)
                        For Each objID As ObjectId In BlRef.AttributeCollection
                            Dim dAttrefCurrent As AttributeReference = TrAct.GetObject(objID, OpenMode.ForRead)
                            If dAttrefCurrent.Tag Like dTagIdent AndAlso dAttrefCurrent.Tag <> dAttRefLast.Tag Then
                                'Same group, move to correct position...
                                If Not dAttrefCurrent.IsWriteEnabled Then dAttrefCurrent.UpgradeOpen()
                                ' Horizontal shift only, equal to the difference between the left
                                ' edges of B3 and the current line, so the lines keep their
                                ' vertical steps.
                                Dim dMatrix As Matrix3d = Matrix3d.Displacement(New Vector3d(dMinX_Ref - getAttRef_ExtentsMinX(dAttrefCurrent), 0, 0))
                                dAttrefCurrent.TransformBy(dMatrix)
                            Else
                                'different group do not correct...
                            End If
                        Next
                    End If

                End If
            Else
                '#Obiger Kalkulationswert für Breite ist kleiner als aktuelle Breite (nicht verändern)
            End If
        End Sub

        ''' <summary>
        ''' Clones the template attribute SourceAttName into a new line. The new tag is the source
        ''' tag with its last character replaced by the column index; for example,
        ''' "SYSARO_EQPDETAILS_DATA1" with index 7 becomes "SYSARO_EQPDETAILS_DATA7". The clone is
        ''' unlocked so it can sit at its own offset inside the block.
        ''' </summary>
        Private Function getAttRefNew(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, ByRef SourceAttName As String, ByVal NewAttNameIndex As Integer, ByVal AttValue As String, ByVal MoveDeltaY As Double) As AttributeReference
            ' When BlockRefGetAttRef returns Nothing, the Clone call raises an exception, which
            ' the per-border Try in createEqpBlocks reports.
            Dim dAttRefNew As AttributeReference = BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, SourceAttName, OpenMode.ForRead).Clone
            dAttRefNew.Tag = Left(SourceAttName, SourceAttName.Length - 1) & NewAttNameIndex.ToString
            dAttRefNew.TextString = AttValue
            dAttRefNew.LockPositionInBlock = False
            'Moving to right position...
            Dim dMatrix As Matrix3d = Matrix3d.Displacement(New Vector3d(0, MoveDeltaY, 0))
            dAttRefNew.TransformBy(dMatrix)

            ' The clone is appended to the reference first and then registered with the
            ' transaction, so it is saved or rolled back with the rest of the run.
            BlRef.AttributeCollection.AppendAttribute(dAttRefNew)
            TrAct.AddNewlyCreatedDBObject(dAttRefNew, True)
            getAttRefNew = dAttRefNew
        End Function

        <System.Diagnostics.DebuggerHidden()> _
        Private Function getAttRef_ExtentsMinX(ByRef AttRef As AttributeReference) As Double
            Dim dExtentMinX As Double = 0.0
            ' The extents of the attribute itself are tried first; the fallbacks below are used
            ' only when that call throws.
            Try
                dExtentMinX = AttRef.GeometricExtents.MinPoint.X
            Catch ex As Exception
                Try
                    ' Measures a clone carrying the one-character text "X" at the same position
                    ' and alignment; the clone is never added to the database, so it is disposed
                    ' directly.
                    Dim dTempAttRef As AttributeReference = AttRef.Clone
                    dTempAttRef.TextString = "X"
                    dExtentMinX = dTempAttRef.GeometricExtents.MinPoint.X
                    dTempAttRef.Dispose()
                Catch ex2 As Exception
                    ' Last fallback: the X of the text position point that getTextPositionPoint
                    ' returns for the attribute.
                    dExtentMinX = getTextPositionPoint(AttRef).X
                End Try
            End Try
            getAttRef_ExtentsMinX = dExtentMinX
        End Function

    End Class

#End Region

End Class
