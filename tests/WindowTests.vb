Public Class WindowTests

    ' J1: the window as the program starts it, with its controls, menus and default settings.
    <Fact>
    Public Sub StartShowsEveryControlMenusAndDefaults()
        Dim form = OpenWindow()
        Try
            Assert.Equal({"File", "Tools", "Help"}, form.MenuStrip1.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text).ToArray())
            Assert.Equal("Import Root", form.btnImportRoot.Text)
            Assert.Equal(3, form.clistGcode.Items.Count)
            Assert.True(form.picVisu3d.Width > 100 AndAlso form.picProfiles.Height > 100)
            Assert.Equal("380", form.txtTemperature.Text)
            Assert.Equal("810", form.txtWireLength.Text)
            Assert.Equal("Wire length (mm)", form.Label15.Text)
        Finally
            CloseWindow()
        End Try
    End Sub

End Class
