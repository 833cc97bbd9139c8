Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' Information about template drawings (drawings from which symbols are imported).
''' </summary>
Public Class TemplateDrawingInfo

    ''' <summary>
    ''' Returns the number of block definitions named BlockName in the drawing DwgFileName (names
    ''' are unique in a drawing, so 0 or 1): 0 when there is none or the file cannot be read.
    ''' </summary>
    Public Shared Function findBlockNameInTemplate(ByVal DwgFileName As String, ByVal BlockName As String) As Integer
        Dim Count As Integer = 0
        If String.IsNullOrEmpty(DwgFileName) OrElse Not My.Computer.FileSystem.FileExists(DwgFileName) Then Return 0
        Dim SideDb As New Database(False, True)
        Try
            SideDb.ReadDwgFile(DwgFileName, System.IO.FileShare.Read, True, "")
            Using SideTr As Transaction = SideDb.TransactionManager.StartTransaction()
                Dim BlTbl As BlockTable = CType(SideTr.GetObject(SideDb.BlockTableId, OpenMode.ForRead), BlockTable)
                If BlTbl.Has(BlockName) Then Count = 1
                SideTr.Commit()
            End Using
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error reading template drawing '" & DwgFileName & "' / Fehler beim Lesen der Vorlagenzeichnung.", ex, CBoxToolsCAD.CBoxConstants.ACADMSG_WARNING)
            Count = 0
        Finally
            SideDb.Dispose()
        End Try
        Return Count
    End Function

End Class
