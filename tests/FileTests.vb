Public Class FileTests

    ' J13: File > Save writes settings, profiles, cutouts and sync points; File > Open reads them
    ' back into the same view.
    <Fact>
    Public Sub ProjectSavesAndOpensBack()
        Dim file = Path.Combine(NewFolder(), "wing.whw")
        Dim form = LoadWing()
        Try
            form.txtBackSweep.Text = "30"
            form.txtTipWashout.Text = "3"
            Dim root = Points(form, "rootPointsOriginal").ToList()
            Dim tipExtrados = Points(form, "tipExtrados").ToList()
            Dim preview = PreviewLines()
            AnswerDialogs(Sub() form.SAVE.PerformClick(), file)
            Assert.Contains("BackSweep=30", IO.File.ReadAllLines(file))

            form.ClearProfiles.PerformClick()
            AnswerDialogs(Sub() form.Open.PerformClick(), file)
            Assert.Equal("30", form.txtBackSweep.Text)
            Assert.Equal(root.Count, Points(form, "rootPointsOriginal").Count)
            Assert.Equal(root(5).X, Points(form, "rootPointsOriginal")(5).X, 6)
            Assert.Single(DirectCast(GetPrivate(form, "tipDxfData"), WingDxfData).SyncPointsIntrados)
            Assert.Single(Cutouts(form, "rootCutoutsExtradosOriginal"))
            Assert.Equal(tipExtrados.Count, Points(form, "tipExtrados").Count)
            Assert.Equal(tipExtrados(5).Y, Points(form, "tipExtrados")(5).Y, 6)
            Assert.Equal(preview, PreviewLines())

            ' A blank washout box is saved as an empty value and opens as 0.
            Dim blank = Path.Combine(Path.GetDirectoryName(file), "blank.whw")
            form.txtTipWashout.Text = ""
            AnswerDialogs(Sub() form.SAVE.PerformClick(), blank)
            form.ClearProfiles.PerformClick()
            AnswerDialogs(Sub() form.Open.PerformClick(), blank)
            Assert.Equal("0", form.txtTipWashout.Text)
            Assert.Equal(root.Count, Points(form, "rootPointsOriginal").Count)
        Finally
            CloseWindow()
        End Try
    End Sub

    ' J14: File > Clear profiles empties every profile, cutout and sync point, resets the boxes
    ' and unlocks the imports.
    <Fact>
    Public Sub ClearEmptiesEverythingAndUnlocks()
        Dim form = LoadWing()
        Try
            form.btLockStock.PerformClick()
            form.ClearProfiles.PerformClick()
            For Each name In {"rootPointsOriginal", "tipPointsOriginal", "syncRootExt", "syncTipInt"}
                Assert.Empty(Points(form, name))
            Next
            Assert.Empty(Cutouts(form, "tipCutoutsExtradosOriginal"))
            Assert.Empty(DirectCast(GetPrivate(form, "rootDxfData"), WingDxfData).MainProfile)
            Assert.Equal("0", form.txtRootChord.Text)
            Assert.False(form.txtRootChord.ReadOnly)
            Assert.False(CBool(GetPrivate(form, "isStockLocked")))
            Assert.Empty(Points(form, "tipExtrados"))
            Assert.Null(form.picVisu3d.Image)
            Assert.Equal("0.00", form.txtStockWidth.Text)
            Dim shown = AnswerDialogs(Sub() form.btnExportGcode.PerformClick(), Path.Combine(NewFolder(), "cleared.nc"))
            Assert.Contains(shown, Function(m) m.Contains("Please select an export mode"))
        Finally
            CloseWindow()
        End Try
    End Sub

    ' J15: the Tools conversions write their files beside the .dat, and the DXF import reads the
    ' DXF files back.
    <Fact>
    Public Sub DatConversionsWriteReadableFiles()
        Dim dir = NewFolder()
        Dim dat = Path.Combine(dir, "naca.dat")
        WriteDat(dat, 0.12)
        Dim form = OpenWindow()
        Try
            For Each item In {form.DatToDxfPoly, form.DatToDxfPolyHD, form.DatToDxfSpline, form.DatToDatHD}
                AnswerDialogs(Sub() item.PerformClick(), dat)
            Next
            For Each dxf In {"naca.dxf", "naca_HD.dxf", "naca._spline.dxf"}
                Assert.True(DxfReader.ExtractProfiles(Path.Combine(dir, dxf)).MainProfile.Count > 60, dxf)
            Next
            Dim hd = File.ReadAllLines(Path.Combine(dir, "naca_HD.dat"))
            Assert.Equal("naca_HD", hd(0))
            Assert.True(hd.Length > 100)
        Finally
            CloseWindow()
        End Try
    End Sub

    ' J16: Tools > Calibrate kerf saves a 50 x 10 mm rectangle; a blank wing length or feed counts
    ' as its default.
    <Fact>
    Public Sub CalibrationSavesTheRectangle()
        Dim file = Path.Combine(NewFolder(), "calib.nc")
        Dim form = OpenWindow()
        Try
            form.txtWingLength.Text = "500"
            AnswerDialogs(Sub() form.calibrateKerf.PerformClick(), file)
            Dim lines = IO.File.ReadAllLines(file)
            Assert.Contains("G1 X10.000 Y10.000 A10.000 Z10.000 F131", lines)
            Assert.Contains("G1 X60.000 Y20.000 A60.000 Z20.000", lines)
            Assert.Contains("G1 X60.000 Y10.000 A60.000 Z10.000", lines)

            form.txtWingLength.Text = ""
            AnswerDialogs(Sub() form.calibrateKerf.PerformClick(), file & "2")
            Assert.Contains("G1 X10.000 Y10.000 A10.000 Z10.000 F131", IO.File.ReadAllLines(file & "2"))

            ' A blank feed counts as the default feed, 1000.
            form.txtFeedRate.Text = ""
            AnswerDialogs(Sub() form.calibrateKerf.PerformClick(), file & "3")
            Assert.Contains("G1 X10.000 Y10.000 A10.000 Z10.000 F1310", IO.File.ReadAllLines(file & "3"))
        Finally
            CloseWindow()
        End Try
    End Sub

    ' J17: Tools > Delta wing from LE writes the projected root and tip as .dat and .dxf, and a
    ' readme.
    <Fact>
    Public Sub DeltaWingWritesItsFiles()
        Dim dir = NewFolder()
        Dim form = LoadWing()
        Try
            form.txtBackSweep.Text = "12.5"
            AnswerDialogs(Sub() form.DeltaWingFromLE.PerformClick(), Path.Combine(dir, "Delta.dat"))
            For Each name In {"Delta_Root.dat", "Delta_Tip.dat", "Delta_Readme.txt", "Delta_Root.dxf", "Delta_Tip.dxf"}
                Assert.True(File.Exists(Path.Combine(dir, name)), name)
            Next
            Assert.True(DxfReader.ExtractProfiles(Path.Combine(dir, "Delta_Tip.dxf")).MainProfile.Count > 50)
            ' The leading edge angle is atan(12.5 / 600).
            Assert.Contains("back sweep angle             : 1.19 °", File.ReadAllLines(Path.Combine(dir, "Delta_Readme.txt")))
        Finally
            CloseWindow()
        End Try
    End Sub

End Class
