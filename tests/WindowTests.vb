Imports System.Globalization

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

    ' J2: the boxes and the two G-code settings come back from config.ini after a restart; a
    ' sampling saved with a decimal comma reads back too, and so does the default under a comma
    ' culture.
    <Fact>
    Public Sub SettingsComeBackAfterRestart()
        Dim form = OpenWindow()
        form.txtTemperature.Text = "415"
        form.txtLeftkerf.Text = "0.3"
        form.txtBottomMargin.Text = "12"
        form.txtExitAngle.Text = "7"
        SetPrivate(form, "feedRateMode", "G93")
        CloseWindow()
        Call New IniFile(ConfigPath).Write("Settings", "GcodeSampling", "0,2")

        form = OpenWindow(keepConfig:=True)
        Try
            Assert.Equal("415", form.txtTemperature.Text)
            Assert.Equal("0.3", form.txtLeftkerf.Text)
            Assert.Equal("12", form.txtBottomMargin.Text)
            Assert.Equal("7", form.txtExitAngle.Text)
            Assert.Equal("G93", GetPrivate(form, "feedRateMode"))
            Assert.Equal(0.2, GetPrivate(form, "GcodeSampling"))
        Finally
            CloseWindow()
        End Try

        ' A first start where the decimal separator is a comma reads the default sampling.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("fr-FR")
        Try
            form = OpenWindow()
            Assert.Equal(0.15, GetPrivate(form, "GcodeSampling"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
            CloseWindow()
        End Try
    End Sub

    ' J18: Help > About shows the version; Cancel opens nothing.
    <Fact>
    Public Sub AboutShowsTheVersion()
        Dim form = OpenWindow()
        Try
            Dim shown = AnswerDialogs(Sub() form.About.PerformClick())
            Assert.Equal({"WihoWi: WihoWi v1.13 --> 4-axis hot-wire foam cutting of wings. OK opens the project page."}, shown.ToArray())
        Finally
            CloseWindow()
        End Try
    End Sub

    ' J19: Help > Language writes the system's language to config.ini; with FR the window comes up
    ' in French and its French pass list still picks the passes.
    <Fact>
    Public Sub LanguageIsSavedAndFrenchWindowSelectsPasses()
        Dim form = OpenWindow()
        AnswerDialogs(Sub() form.Language.PerformClick())
        Assert.Equal(CultureInfo.InstalledUICulture.TwoLetterISOLanguageName.ToUpper(), New IniFile(ConfigPath).Read("Settings", "Language", ""))
        CloseWindow()

        Call New IniFile(ConfigPath).Write("Settings", "Language", "FR")
        form = LoadWing(keepConfig:=True)
        Try
            Assert.Equal("Importer emplanture", form.btnImportRoot.Text)
            Assert.Contains("Saumon chargé", form.txtStats.Text)
            ' Top and cutouts, without the bottom: the cutouts come as a separate section.
            form.clistGcode.SetItemChecked(1, False)
            form.clistGcode.SetItemChecked(2, True)
            Application.DoEvents()
            Dim preview = File.ReadAllText(Path.Combine(Path.GetTempPath(), "wihowi_preview.nc"))
            Assert.Contains("(SECTION:CUTOUTS)", preview)
            Assert.Contains("(exit <)", preview)
        Finally
            CloseWindow()
        End Try
    End Sub

End Class
