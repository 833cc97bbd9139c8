' The start: a short console program that does the host palette's part and no more.
'   list                                             the modules, as the palette lists them
'   run <drawing> <result> <module> [Property=Value …]  runs a module on the drawing, saves the result
'   properties <drawing> <module>                      a window with the module's property grid

Imports System.ComponentModel
Imports Autodesk.AutoCAD.ApplicationServices

Public Module Program

    Public Function Main(args As String()) As Integer
        Select Case If(args.Length > 0, args(0), "")
            Case "list"
                ListModules(Console.Out)
                Return 0
            Case "run"
                If args.Length >= 4 Then Return If(RunModule(args(1), args(2), args(3), args.Skip(4).ToArray()), 0, 1)
            Case "properties"
                If args.Length = 3 Then
                    Dim doc As Document = Application.DocumentManager.Open(args(1), False)
                    Dim grid As New System.Windows.Forms.PropertyGrid With {.Dock = System.Windows.Forms.DockStyle.Fill, .SelectedObject = CreateModule(args(2))}
                    Dim form As New System.Windows.Forms.Form With {.Text = args(2) & " - " & doc.Name, .Width = 600, .Height = 700}
                    form.Controls.Add(grid)
                    System.Windows.Forms.Application.Run(form)
                    Return 0
                End If
        End Select
        Console.Error.WriteLine("usage: list | run <drawing> <result> <module> [Property=Value ...] | properties <drawing> <module>")
        Return 2
    End Function

    ''' <summary>Every module of the TORTERIOCBox assembly, created and initialised as the host does.</summary>
    Public Function Modules() As List(Of CBoxBase)
        Dim asm As Reflection.Assembly = GetType(CBoxBase).Assembly
        Dim list As New List(Of CBoxBase)
        For Each t As Type In asm.GetTypes().OrderBy(Function(x) x.Name)
            If t.IsSubclassOf(GetType(CBoxBase)) AndAlso Not t.IsAbstract Then
                Dim m As CBoxBase = CType(Activator.CreateInstance(t), CBoxBase)
                If m.initAssembly(asm.Location) Then list.Add(m)
            End If
        Next
        Return list
    End Function

    Public Sub ListModules(output As IO.TextWriter)
        For Each m As CBoxBase In Modules()
            output.WriteLine("[" & m.AcScriptItemGroupName & "] " & m.AcScriptItemName_DISPLAY & " (" & m.GetType().Name & ")")
            output.WriteLine("  " & m.AcScriptItemDescription.Replace(vbNewLine, vbNewLine & "  "))
            output.WriteLine("  " & m.AcScriptItemDescriptionsLong().Replace(vbNewLine, vbNewLine & "  "))
            output.WriteLine("  " & m.DateFunctionIntroduction & " / " & m.DateFunctionLastUpdate)
        Next
    End Sub

    ''' <summary>The module whose class name or item name is given.</summary>
    Public Function CreateModule(name As String) As CBoxBase
        Return Modules().First(Function(m) m.GetType().Name = name OrElse m.AcScriptItemName = name)
    End Function

    ''' <summary>Sets a property from its text through its type converter, as the property grid does.</summary>
    Public Sub SetProperty(target As Object, assignment As String)
        Dim parts As String() = assignment.Split(New Char() {"="c}, 2)
        Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(target)(parts(0))
        prop.SetValue(target, prop.Converter.ConvertFromInvariantString(parts(1)))
    End Sub

    Public Function RunModule(drawing As String, result As String, moduleName As String, assignments As String()) As Boolean
        Dim doc As Document = Application.DocumentManager.Open(IO.Path.GetFullPath(drawing), False)
        Dim m As CBoxBase = CreateModule(moduleName)
        For Each a As String In assignments
            SetProperty(m, a)
        Next
        m.initAssembly(GetType(CBoxBase).Assembly.Location)
        Dim ok As Boolean = m.executeFunction(doc)
        Console.WriteLine(m.AcScriptItemName & ": " & If(ok, "done", "not done"))
        doc.Database.SaveAs(result, Autodesk.AutoCAD.DatabaseServices.DwgVersion.Current)
        Return ok
    End Function

End Module
