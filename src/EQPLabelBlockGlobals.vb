' Links AutoCAD equipment block references to rows of a spreadsheet-backed DataSet and supplies
' helpers used around that. getEquipmentBlockItem reads a block's name and attributes, then builds
' a myEquipmentBlockItem through one of two constructors. Each constructor searches the DataSet
' for the row whose item number matches, stores itself in an added "EQPitem" column of that row,
' and marks itself valid, so the row and the block can reach each other. myBorderBlockItemBase
' wraps a border block and tests whether a point lies inside its extents, and a property-grid
' editor opens a file dialog to pick an .xlsx file.
Option Strict On

Friend Class EQPLabelBlockGlobals

  ''' <summary>
  ''' Joins the table key and item number in myEquipmentBlockItem.Key, so key "PUMPS" and item "12"
  ''' give "PUMPS|12".
  ''' </summary>
  Friend Const cXLSXAttNameSeparator As String = "|"

  Friend Class Filtered_OpenFileNameEditor
    Inherits System.Drawing.Design.UITypeEditor

    Public Overrides Function GetEditStyle(context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
      Return System.Drawing.Design.UITypeEditorEditStyle.Modal
    End Function

    Public Overrides Function EditValue(context As System.ComponentModel.ITypeDescriptorContext, provider As System.IServiceProvider, value As Object) As Object

      Dim DrawingName As String = ""
      ' When the current value is not an existing file, the dialog starts in the active drawing's
      ' folder instead; with no active drawing database the name stays empty.
      If My.Computer.FileSystem.FileExists(value.ToString()) = False Then
        If Not TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current Is Nothing Then
          DrawingName = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current.Filename
        End If
      End If
      Dim SelectedFileName As String = getFileNameXLSX(value.ToString().Trim(), DrawingName)
      ' A cancelled dialog returns an empty string, so the base editor's result is used and the
      ' property keeps its value.
      If SelectedFileName.Trim().Length > 0 Then
        Return SelectedFileName
      End If
      Return MyBase.EditValue(context, provider, value)
    End Function
  End Class

  ''' <summary>
  ''' Returns True if Str matches any entry of a comma- or semicolon-separated list,
  ''' case-insensitively, where entries with * or ? are treated as Like patterns. Str "pump1"
  ''' against "VALVE*;PUMP?" gives "PUMP1" Like "PUMP?", which is True, and the loop stops. An empty
  ''' Str or list gives False, and ListStr is only read.
  ''' </summary>
  Friend Shared Function pValInList(Str As String, ByRef ListStr As String) As Boolean

    pValInList = False
    If Str.Trim().Length > 0 AndAlso ListStr.Trim().Length > 0 Then
      Dim tmpStr As String = Str.Trim().ToUpper()
      ' Commas become semicolons so that both work as separators in one Split. Single entries are
      ' not trimmed, so a space after a separator stays in the entry.
      Dim tmpArr As String() = ListStr.Trim().ToUpper().Replace(",", ";").Split(";"c)
      For Each tmpA As String In tmpArr
        If tmpA.Contains("*") OrElse tmpA.Contains("?") Then
          'is a wildcard filter
          pValInList = (tmpStr Like tmpA)
        Else
          pValInList = (tmpStr = tmpA)
        End If
        If pValInList Then
          Exit For
        End If
      Next
    End If
  End Function

  ''' <summary>
  ''' Shows a modal .xlsx open dialog and returns the chosen full path, or an empty string when the
  ''' user cancels.
  ''' </summary>
  Public Shared Function getFileNameXLSX(ByVal CurrentFileName As String, ByVal CurrentDrawingName As String) As String

    Dim myRetStr As String = ""

    Dim myOFD As New System.Windows.Forms.OpenFileDialog
    Dim myCurrentPOExlsx As System.IO.FileInfo = Nothing 'Points out to bom excel
    Try
      ' GetFileInfo throws on a malformed path, and the handler then leaves the variable Nothing
      ' so that the drawing's folder is used. A well-formed path to a file that does not exist
      ' still gives a FileInfo, and its folder and name prefill the dialog.
      myCurrentPOExlsx = My.Computer.FileSystem.GetFileInfo(CurrentFileName.Trim())
    Catch ex As Exception
    End Try
    If myCurrentPOExlsx Is Nothing Then
      myOFD.InitialDirectory = My.Computer.FileSystem.GetFileInfo(CurrentDrawingName).DirectoryName()
      myOFD.FileName = ""
    Else
      myOFD.InitialDirectory = myCurrentPOExlsx.Directory.FullName
      myOFD.FileName = myCurrentPOExlsx.Name
    End If

    myOFD.Filter = "Excel File|*.xlsx"
    myOFD.CheckFileExists = True
    myOFD.CheckPathExists = True
    myOFD.DefaultExt = ".xlsx"
    myOFD.Multiselect = False

    If myOFD.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
      myRetStr = myOFD.FileName
    End If
    myOFD.Dispose()
    getFileNameXLSX = myRetStr
  End Function

  ''' <summary>
  ''' Wraps a border block reference. The extents are read once in the constructor, so if the block
  ''' moves afterwards, isPointInExtents still tests against the old box.
  ''' </summary>
  Friend Class myBorderBlockItemBase
    Friend pBorderBlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = Nothing
    Friend pBorderExtents As Autodesk.AutoCAD.DatabaseServices.Extents3d = Nothing
    Friend pEquipmentBlocksInBorder As Microsoft.VisualBasic.Collection = Nothing

    Sub New(ByRef BlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference)
      pBorderBlRef = BlRef
      pBorderExtents = BlRef.GeometricExtents
    End Sub

    ''' <summary>
    ''' Bounds are inclusive and Z is ignored. With extents (0,0)-(10,5), the point (10,5,3) is
    ''' inside.
    ''' </summary>
    Function isPointInExtents(ByVal Pnt As Autodesk.AutoCAD.Geometry.Point3d) As Boolean
      Dim ret As Boolean = False
      If Pnt.X >= pBorderExtents.MinPoint.X AndAlso Pnt.X <= pBorderExtents.MaxPoint.X Then
        If Pnt.Y >= pBorderExtents.MinPoint.Y AndAlso Pnt.Y <= pBorderExtents.MaxPoint.Y Then
          ret = True
        End If
      End If
      Return ret
    End Function

    Friend ReadOnly Property HandleHex() As String
      Get
        Dim ret As String = ""
        If Not pBorderBlRef Is Nothing Then
          ' Gives the handle's numeric value in hexadecimal, so a value of 255 becomes "FF". It is
          ' empty when no block is set.
          ret = Hex(pBorderBlRef.Handle.Value)
        End If
        Return ret
      End Get
    End Property
  End Class

  Friend Class myEquipmentBlockItem
    Friend Enum DescriptionSource
      XLSXSheet = 2 'type 2 of getEquipmentBlockItem: the key is the sheet where the row is found
    End Enum

    ''' <summary>
    ''' pIsValid is set only when a matching row was linked. getEquipmentBlockItem discards any item
    ''' that stays invalid.
    ''' </summary>
    Private pEquipmentBlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference
    Private pAttval_ITEMNR As String = ""
    Private pAttval_KEY As String = ""
    Private pAttval_BLNAME As String = ""
    Private pRow As System.Data.DataRow = Nothing
    Private pIsValid As Boolean = False

    Sub New(ByRef BlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference, ITEMNR As String, KEY As String, BLNAME As String, ByRef DS As System.Data.DataSet)
      pEquipmentBlRef = BlRef
      pAttval_ITEMNR = ITEMNR
      pAttval_KEY = KEY
      pAttval_BLNAME = BLNAME

      ' The KEY attribute names the table to search, and rows are matched on the "ITEM NO" column,
      ' which has a space, regardless of case. Only the first matching row is linked.
      If Not DS Is Nothing AndAlso DS.Tables.Count > 0 AndAlso DS.Tables.Contains(pAttval_KEY) Then
        Dim DT As System.Data.DataTable = DS.Tables(pAttval_KEY)
        For Each dRow As System.Data.DataRow In DT.Rows
          If dRow.Item("ITEM NO").ToString().ToUpper() = pAttval_ITEMNR.ToUpper() Then
            ' The typed column is added on the first match only, so tables with no match are left
            ' unchanged.
            If Not DT.Columns.Contains("EQPitem") Then
              DT.Columns.Add("EQPitem", GetType(EQPLabelBlockGlobals.myEquipmentBlockItem))
            End If
            dRow.Item("EQPitem") = Me
            pRow = dRow
            pIsValid = True
            Exit For
          End If
        Next
      End If
    End Sub

    ''' <summary>
    ''' Searches every table rather than one named table, and the key becomes the name of the table
    ''' where the row was found.
    ''' </summary>
    Sub New(ByRef BlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference, ITEMNR As String, ByRef DS As System.Data.DataSet)
      pEquipmentBlRef = BlRef
      pAttval_ITEMNR = ITEMNR

      'Try to find the Line that has this Component on the xslx
      If Not DS Is Nothing AndAlso DS.Tables.Count > 0 Then
        Dim foundRowAlready As Boolean = False
        For Each DT As System.Data.DataTable In DS.Tables
          For Each dRow As System.Data.DataRow In DT.Rows
            Dim rowITEMNR As String = ""
            ' ITEM_NO takes precedence over SYSARO_ITEM_NO when a table has both, matched regardless
            ' of case. Rows with an empty item number never match.
            If dRow.Table.Columns.Contains("ITEM_NO") Then
              rowITEMNR = dRow.Item("ITEM_NO").ToString().ToUpper()
            ElseIf dRow.Table.Columns.Contains("SYSARO_ITEM_NO") Then
              rowITEMNR = dRow.Item("SYSARO_ITEM_NO").ToString().ToUpper()
            End If
            ' The block's item number is upper-cased too, so "ab-1" matches a row holding "AB-1".
            If Not String.IsNullOrEmpty(rowITEMNR) AndAlso rowITEMNR = pAttval_ITEMNR.ToUpper() Then
              If Not foundRowAlready Then
                If Not DT.Columns.Contains("EQPitem") Then
                  DT.Columns.Add("EQPitem", GetType(EQPLabelBlockGlobals.myEquipmentBlockItem))
                End If
                dRow.Item("EQPitem") = Me
                pRow = dRow
                pAttval_KEY = pRow.Table.TableName
                pIsValid = True
                foundRowAlready = True
              Else
                ' A second match reports a message and invalidates the item. Exit For ends only
                ' the scan of the current table, so later tables are still scanned and each
                ' further match adds another message.
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("ITEM_NO: '" & ITEMNR & "' exists more than once in the XLSX file.")
                pIsValid = False
                Exit For
              End If
            End If
          Next
        Next
      End If
    End Sub

    ''' <summary>
    ''' Combines the table key and item number with the separator. It is not upper-cased, unlike
    ''' Group.
    ''' </summary>
    Friend ReadOnly Property Key() As String
      Get
        Return pAttval_KEY & cXLSXAttNameSeparator & pAttval_ITEMNR
      End Get
    End Property
    ''' <summary>
    ''' Upper-cased table key, so items from one sheet share a group whatever the case of the key.
    ''' </summary>
    Friend ReadOnly Property Group() As String
      Get
        Return pAttval_KEY.ToUpper()
      End Get
    End Property
    Friend ReadOnly Property XLSXRow() As System.Data.DataRow
      Get
        Return pRow
      End Get
    End Property
    ''' <summary>
    ''' Returns a valid item or Nothing. BlockType 1 uses the exact attribute tags and the named
    ''' table, while BlockType 2 (XLSXSheet) matches any tag ending in ITEM_NO and searches all
    ''' tables.
    ''' </summary>
    Friend Shared Function getEquipmentBlockItem(ByRef BlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference, ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef DS As System.Data.DataSet, BlockType As Integer, FilterByBlockNameSYSARO As Boolean) As myEquipmentBlockItem

      Dim ret As myEquipmentBlockItem = Nothing

      Dim BlNam As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBlockName(TrAct, BlRef, BlRef.IsDynamicBlock)
      ' For a name such as "XREF1|SYSARO_PUMP", only the part after the first bar is kept before
      ' the prefix test.
      If BlNam.Contains("|") Then
        BlNam = BlNam.Split("|"c)(1) 'The effective Name
      End If

      ' The name is upper-cased because Like is case-sensitive here, so "sysaro_pump" passes the
      ' filter. With the flag False every block name passes.
      If Not FilterByBlockNameSYSARO OrElse BlNam.ToUpper() Like "SYSARO_*" Then
        If Not BlRef.AttributeCollection Is Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then
          Dim AttRef_ITEMNR As Autodesk.AutoCAD.DatabaseServices.AttributeReference = Nothing
          ' Type 1 needs the exact SYSARO_ITEM_NO tag and type 2 any tag ending in ITEM_NO. Other
          ' types return Nothing.
          If BlockType = 1 Then
            'Static Block SYSARO
            AttRef_ITEMNR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, "SYSARO_ITEM_NO")
          ElseIf BlockType = DescriptionSource.XLSXSheet Then
            'Dynamic Block
            AttRef_ITEMNR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRefLike(TrAct, BlRef.AttributeCollection, "*ITEM_NO")
          End If
          Dim AttRef_KEY As Autodesk.AutoCAD.DatabaseServices.AttributeReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, "SYSARO_KEY")
          Dim AttRef_BLNAME As Autodesk.AutoCAD.DatabaseServices.AttributeReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, "SYSARO_BLNAME")
          ' All three attributes must exist for either type, even though type 2 does not use the
          ' KEY or BLNAME values.
          If Not AttRef_ITEMNR Is Nothing AndAlso Not AttRef_KEY Is Nothing AndAlso Not AttRef_BLNAME Is Nothing Then
            If BlockType = 1 Then
              'Static Block SYSARO
              Dim tmp_EquipmentBlockItem As New EQPLabelBlockGlobals.myEquipmentBlockItem(BlRef, AttRef_ITEMNR.TextString, AttRef_KEY.TextString, AttRef_BLNAME.TextString, DS)
              If Not tmp_EquipmentBlockItem Is Nothing AndAlso tmp_EquipmentBlockItem.pIsValid Then
                ret = tmp_EquipmentBlockItem
              End If
            ElseIf BlockType = DescriptionSource.XLSXSheet Then
              'Dynamic Block
              Dim tmp_EquipmentBlockItem As New EQPLabelBlockGlobals.myEquipmentBlockItem(BlRef, AttRef_ITEMNR.TextString, DS)
              If Not tmp_EquipmentBlockItem Is Nothing AndAlso tmp_EquipmentBlockItem.pIsValid Then
                ret = tmp_EquipmentBlockItem
              End If
            End If
          End If
        End If
      End If
      getEquipmentBlockItem = ret
    End Function

  End Class

End Class
