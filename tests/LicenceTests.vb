Imports Xunit

''' <summary>Module activation: the licence check stays in force for every module.</summary>
Public Class LicenceTests

    ''' <summary>
    ''' Each module is the plain class, without the tests' IsActivated override, so executeFunction
    ''' must return False and log the not-activated message; clearing messages per module keeps one
    ''' module's message from satisfying the next check.
    ''' </summary>
    <Fact>
    Public Sub EveryModuleRefusesToRunWhenNotActivated()
        Dim drawing As New TestDrawing()
        Dim doc = drawing.Open()
        For Each m As CBoxBase In {New AcScriptObjects_USERSPECDALVOVO_EQPLabelBlocks(), New AcScriptObjects_USERSPECDALVOVO_EQPLabelBlocksCustomer(), New AcScriptObjects_USERSPECDALVOVO_CustSymb_to_SysaroSymb()}
            TORTERIO.TORTERIOTools.TORTERIOMessaging.Messages.Clear()
            Assert.False(m.executeFunction(doc))
            Assert.Contains("Module not activated (TORTERIO_DrawFunctions_DALVOVO01/TORTERIOCBox)", TestDrawing.Messages())
        Next
    End Sub

End Class
