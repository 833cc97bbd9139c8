''' <summary>
''' Type converters and editors for the modules' properties in the property grid.
''' </summary>
Public Class CBoxTypeConverters

    ''' <summary>
    ''' File picker for a drawing file (*.dwg). The dialog starts in the current value's folder, or
    ''' else in the current drawing's folder. A cancelled dialog keeps the value.
    ''' </summary>
    Public Class FileSelectTypeEditor_DWG_OPEN
        Inherits System.Drawing.Design.UITypeEditor

        Public Overrides Function GetEditStyle(context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return System.Drawing.Design.UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(context As System.ComponentModel.ITypeDescriptorContext, provider As System.IServiceProvider, value As Object) As Object
            Dim CurrentName As String = If(value Is Nothing, "", value.ToString.Trim)
            Using myOFD As New System.Windows.Forms.OpenFileDialog
                myOFD.Filter = "Drawing File|*.dwg"
                myOFD.DefaultExt = ".dwg"
                myOFD.CheckFileExists = True
                myOFD.CheckPathExists = True
                myOFD.Multiselect = False
                Try
                    If CurrentName.Length > 0 AndAlso My.Computer.FileSystem.DirectoryExists(System.IO.Path.GetDirectoryName(CurrentName)) Then
                        myOFD.InitialDirectory = System.IO.Path.GetDirectoryName(CurrentName)
                        If My.Computer.FileSystem.FileExists(CurrentName) Then myOFD.FileName = System.IO.Path.GetFileName(CurrentName)
                    ElseIf Not TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current Is Nothing AndAlso _
                            Not String.IsNullOrEmpty(TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current.Filename) Then
                        myOFD.InitialDirectory = System.IO.Path.GetDirectoryName(TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current.Filename)
                    End If
                Catch ex As Exception
                    ' An unusable path leaves the dialog's default folder.
                End Try
                If myOFD.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    Return myOFD.FileName
                End If
            End Using
            Return MyBase.EditValue(context, provider, value)
        End Function
    End Class

End Class
