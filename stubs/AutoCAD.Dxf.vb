Namespace Autodesk.AutoCAD.DatabaseServices
    Partial Public Class Database
        Public Sub ReadDwgFile(fileName As String, mode As System.IO.FileShare, allowCPConversion As Boolean, password As String)
            Throw New NotImplementedException()
        End Sub
        Public Sub SaveAs(fileName As String, version As DwgVersion)
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace
