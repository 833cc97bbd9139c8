Imports System.Globalization
Imports System.Threading
Imports TORTERIO.CBox.Example
Imports Xunit

''' <summary>The host's part: the palette listing and the property grid's way of setting values.</summary>
Public Class HostTests

    ''' <summary>
    ''' Lists the modules first with the thread's UI culture unchanged, then set to German, and
    ''' checks that each listing shows the module descriptions in that language.
    ''' </summary>
    <Fact>
    Public Sub ListingShowsEveryModuleInTheUiLanguage()
        ' The UI culture belongs to the thread, so it is restored in Finally for the tests that
        ' run after this one.
        Dim saved As CultureInfo = Thread.CurrentThread.CurrentUICulture
        Try
            Dim english As New IO.StringWriter()
            Program.ListModules(english)
            Thread.CurrentThread.CurrentUICulture = New CultureInfo("de-DE")
            Dim german As New IO.StringWriter()
            Program.ListModules(german)
            Assert.Equal(3, Program.Modules().Count)
            Assert.Contains("Converts Customer- to SYSARO-Symbols", english.ToString())
            Assert.Contains("EQPLabelBlocksCustomer: Creation of Label-Blocks", english.ToString())
            Assert.Contains("2019-03-28", english.ToString())
            Assert.Contains("Konvertiert Kunden- zu SYSARO-Symbole", german.ToString())
            Assert.Contains("[" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_USERSPECDALVOVO(1) & "]", german.ToString())
        Finally
            Thread.CurrentThread.CurrentUICulture = saved
        End Try
    End Sub

    ''' <summary>
    ''' Values are set from "Name=Value" text as the host does; a blank border-block filter is
    ''' turned into "*", and "12.5" and "True" arrive as a Double and a Boolean.
    ''' </summary>
    <Fact>
    Public Sub PropertyValuesPassThroughTheirConvertersAndSetters()
        Dim m As CBoxBase = Program.CreateModule("EQPLabelBlocksCustomer")
        Program.SetProperty(m, "DWGBorderBlock_BlockNameFilter=  ")
        Program.SetProperty(m, "EQPLabelBlocks_DistFromLeft=12.5")
        Program.SetProperty(m, "BlockNameAndAttNameFromXLS=True")
        Dim c As AcScriptObjects_USERSPECDALVOVO_EQPLabelBlocksCustomer = m
        Assert.Equal("*", c.DWGBorderBlock_BlockNameFilter)
        Assert.Equal(12.5, c.EQPLabelBlocks_DistFromLeft)
        Assert.True(c.BlockNameAndAttNameFromXLS)
        ' Only browsable properties count: each must sit in the Function-Details category, and
        ' SourceDwgName must carry its display name and the DWG file-open editor.
        Dim props = ComponentModel.TypeDescriptor.GetProperties(New AcScriptObjects_USERSPECDALVOVO_CustSymb_to_SysaroSymb(), {ComponentModel.BrowsableAttribute.Yes})
        Assert.Equal("Symbol - DwgFileName", props("SourceDwgName").DisplayName)
        Assert.IsType(Of CBoxTypeConverters.FileSelectTypeEditor_DWG_OPEN)(props("SourceDwgName").GetEditor(GetType(Drawing.Design.UITypeEditor)))
        Assert.All(props.Cast(Of ComponentModel.PropertyDescriptor)(), Sub(p) Assert.Equal("Function-Details", p.Category))
    End Sub

End Class
