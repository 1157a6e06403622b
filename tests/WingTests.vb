Imports System.Globalization
Imports System.Text.RegularExpressions

Public Class WingTests

    Private Shared ReadOnly PreviewPath As String = Path.Combine(Path.GetTempPath(), "wihowi_preview.nc")

    ' J7: sweep moves the tip back, dihedral raises it and the stock grows with it; the left kerf
    ' widens the root by half the kerf on each side.
    <Fact>
    Public Sub EditingTheWingRecomputesProfilesAndStock()
        Dim form = LoadWing()
        Try
            Dim tipLeadingEdge = Points(form, "tipExtrados").Min(Function(p) p.X)
            Dim height = Double.Parse(form.txtStockHeight.Text, CultureInfo.InvariantCulture)
            form.txtBackSweep.Text = "30"
            form.txtDihedral.Text = "5"
            Assert.Equal(tipLeadingEdge + 30, Points(form, "tipExtrados").Min(Function(p) p.X), 3)
            Assert.True(Double.Parse(form.txtStockHeight.Text, CultureInfo.InvariantCulture) > height)
            Assert.Contains("(Backsweep: 30 mm) (Dihedral: 5 deg)", File.ReadAllText(PreviewPath))
            Dim rootWidth = Function() Points(form, "rootExtrados").Max(Function(p) p.X) - Points(form, "rootExtrados").Min(Function(p) p.X)
            Dim unkerfed = rootWidth()
            form.txtLeftkerf.Text = "1"
            Assert.Equal(unkerfed + 1, rootWidth(), 1)
        Finally
            CloseWindow()
        End Try
    End Sub

    ' J8: Flip Y mirrors the paths in the stock height, Flip X in its width.
    <Fact>
    Public Sub FlipsMirrorPathsInTheStock()
        Dim form = LoadWing()
        Try
            Dim before = Points(form, "pathRoot").ToList()
            Dim height = Double.Parse(form.txtStockHeight.Text, CultureInfo.InvariantCulture)
            Dim width = Double.Parse(form.txtStockWidth.Text, CultureInfo.InvariantCulture)
            form.btnFlipY.PerformClick()
            Dim flipped = Points(form, "pathRoot")
            Assert.Equal(height - before.Max(Function(p) p.Y), flipped.Min(Function(p) p.Y), 3)
            form.btnFlipX.PerformClick()
            Assert.Equal(width - before.Max(Function(p) p.X), Points(form, "pathRoot").Min(Function(p) p.X), 3)
            ' A change while flipped mirrors about the new stock width at once, in the program too.
            form.txtBackSweep.Text = "80"
            Dim preview = PreviewLines()
            CallPrivate(form, "UpdateFinalPaths")
            Assert.Equal(preview, PreviewLines())
        Finally
            CloseWindow()
        End Try
    End Sub

    ' J9: the preview written to the temp folder is what Export saves; with no preview, a warning.
    <Fact>
    Public Sub PreviewIsExportedAndMissingPreviewIsWarned()
        Dim dir = NewFolder()
        Dim form = LoadWing()
        Try
            form.clistGcode.SetItemChecked(2, True)
            Application.DoEvents()
            Dim preview = File.ReadAllText(PreviewPath)
            Assert.Contains("M3 S380", preview)
            Assert.True(Points(form, "gcodePathG").Count > 100)

            Dim shown = AnswerDialogs(Sub() form.btnExportGcode.PerformClick(), Path.Combine(dir, "wing.nc"))
            Assert.Equal(preview, File.ReadAllText(Path.Combine(dir, "wing.nc")))
            Assert.Equal({"Export Ok: G-code exported."}, shown.ToArray())

            File.Delete(PreviewPath)
            shown = AnswerDialogs(Sub() form.btnExportGcode.PerformClick(), Path.Combine(dir, "none.nc"))
            Assert.Contains(shown, Function(m) m.Contains("Please select an export mode"))
            Assert.False(File.Exists(Path.Combine(dir, "none.nc")))

            ' The program built in memory keeps finite numbers with a blank wing length.
            form.clistGcode.SetItemChecked(2, False)
            form.txtWingLength.Text = ""
            AnswerDialogs(Sub() CallPrivate(form, "OLDbtnExportGcode_ClickOLD", Nothing, EventArgs.Empty), Path.Combine(dir, "old.nc"))
            Assert.DoesNotMatch("NaN|Infinity|∞", File.ReadAllText(Path.Combine(dir, "old.nc")))
        Finally
            CloseWindow()
        End Try
    End Sub

    ' The feed words: G94 moves carry none; in G93 each move that follows another feed move carries
    ' the feed over its length on the four axes, in the profile pass and in the cutouts alike.
    <Fact>
    Public Sub FeedWordsFollowTheFeedRateMode()
        Dim form = LoadWing()
        Try
            Assert.DoesNotContain(File.ReadAllLines(PreviewPath), Function(l) l.StartsWith("X") AndAlso l.Contains(" F"))

            SetPrivate(form, "feedRateMode", "G93")
            form.clistGcode.SetItemChecked(1, False)
            form.clistGcode.SetItemChecked(2, True)
            Application.DoEvents()
            Dim lines = File.ReadAllLines(PreviewPath)
            Dim feed = Double.Parse(lines.First(Function(l) l.StartsWith("G1 F")).Substring(4), CultureInfo.InvariantCulture)
            Dim position = New Double() {0, 0, 0, 0}
            Dim checkedMoves = 0
            Dim followsFeedMove = False
            For Each line In lines.Select(Function(l) l.Split("("c)(0))
                Dim words = Regex.Matches(line, "([XYAZF])(-?[0-9.]+)").Cast(Of Match)().ToDictionary(Function(m) m.Groups(1).Value, Function(m) Double.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture))
                Dim target = "XYAZ".Select(Function(axis, k) If(words.ContainsKey(axis), words(axis), position(k))).ToArray()
                Dim length = Math.Sqrt(Enumerable.Range(0, 4).Sum(Function(k) (target(k) - position(k)) ^ 2))
                Dim isFeedMove = line.StartsWith("X") AndAlso words.ContainsKey("F")
                If isFeedMove AndAlso followsFeedMove AndAlso length > 0.1 Then
                    Assert.InRange(words("F") * length, feed * 0.97, feed * 1.03)
                    checkedMoves += 1
                End If
                followsFeedMove = isFeedMove
                position = target
            Next
            Assert.True(checkedMoves > 100)
            Assert.Contains("(SECTION:CUTOUTS)", lines)
        Finally
            CloseWindow()
        End Try
    End Sub

    ' The cutout program pairs root and tip points by index, also when the root cutout has more
    ' points and its top lies past the tip's last index, and in G93 every move of a closed cutout
    ' carries a feed.
    <Fact>
    Public Sub CutoutProgramPairsPointsAndFeedsEveryMove()
        Dim form = OpenWindow()
        Try
            Dim ring = Function(n As Integer) New List(Of List(Of Point3D)) From {
                Enumerable.Range(0, n + 1).Select(Function(i) New Point3D(50 + 5 * Math.Cos(Math.PI * (1 + 2 * i / n)), 20 + 5 * Math.Sin(Math.PI * (1 + 2 * i / n)), 0)).ToList()}
            Dim program = CStr(CallPrivate(form, "GenerateCutoutsGCode", ring(32), ring(16), 50.0, 300.0, 380.0, 0.3))
            Assert.Contains("(--- START CUTOUT 1 ---)", program)

            SetPrivate(form, "feedRateMode", "G93")
            program = CStr(CallPrivate(form, "GenerateCutoutsGCode", ring(16), ring(16), 50.0, 300.0, 380.0, 0.3))
            Assert.All(program.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.StartsWith("X")), Sub(l) Assert.Contains(" F", l))
        Finally
            CloseWindow()
        End Try
    End Sub

    ' Resampling keeps its points: a one-point path gives that point, and two profiles without sync
    ' points are resampled as one part each.
    <Fact>
    Public Sub ResamplingKeepsOnePointPathsAndUnsyncedProfiles()
        Dim form = OpenWindow()
        Try
            Dim onePoint = DirectCast(CallPrivate(form, "ResamplePath", New List(Of Point3D) From {New Point3D(3, 4, 0)}, 3), List(Of Point3D))
            Assert.Equal(3, onePoint.Count)
            Assert.All(onePoint, Sub(p) Assert.Equal(4.0, p.Y))

            Dim line = Function(length As Double) Enumerable.Range(0, 11).Select(Function(i) New Point3D(length * i / 10, 0, 0)).ToList()
            Dim source = line(20), partner = line(10)
            CallPrivate(form, "ResampleSynchronized", source, partner, New List(Of Point3D), New List(Of Point3D), 0.5)
            Assert.Equal(source.Count, partner.Count)
            Assert.Equal(20.0, source.Last().X, 6)
            Assert.Equal(10.0, partner.Last().X, 6)
        Finally
            CloseWindow()
        End Try
    End Sub

    ' J10: Play moves the wire along the preview; the wheel zooms, a drag pans, Find frames.
    <Fact>
    Public Sub SimulationPlaysAndViewPansZoomsAndFrames()
        Dim form = LoadWing()
        Try
            form.btnPlay.PerformClick()
            Dim until = DateTime.Now.AddMilliseconds(500)
            While DateTime.Now < until
                Application.DoEvents()
            End While
            CallPrivate(form, "StopSimulation")
            Assert.True(CInt(GetPrivate(form, "currentStepIndex")) > 0)

            CallPrivate(form.picVisu3d, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 10, 10, 120))
            Assert.Equal(1.1, CDbl(GetPrivate(form, "zoom3D")), 6)
            CallPrivate(form.picVisu3d, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
            CallPrivate(form.picVisu3d, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 30, 25, 0))
            CallPrivate(form.picVisu3d, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 30, 25, 0))
            Assert.Equal(New PointF(20, 15), GetPrivate(form, "offset3D"))

            form.btFind.PerformClick()
            Assert.NotEqual(1.1, CDbl(GetPrivate(form, "zoom3D")), 6)

            ' Play from the slider's last position ends there.
            form.TrackBar1.Value = form.TrackBar1.Maximum
            form.btnPlay.PerformClick()
            CallPrivate(form, "StopSimulation")
        Finally
            CloseWindow()
        End Try
    End Sub

    ' J11: a locked stock keeps its size and turns red when too small; Tip to Root makes the tip
    ' the new root, cutouts included.
    <Fact>
    Public Sub LockedStockAndTipToRoot()
        Dim form = LoadWing()
        Try
            form.btLockStock.PerformClick()
            Dim height = form.txtStockHeight.Text
            form.txtDihedral.Text = "30"
            Assert.Equal(height, form.txtStockHeight.Text)
            Assert.Equal(Color.Red, form.txtStockHeight.ForeColor)

            form.btTipToRoot.PerformClick()
            Assert.Equal("150.0", form.txtRootChord.Text)
            Assert.Equal("0.00", form.txtDihedral.Text)
            Assert.Equal(Points(form, "tipPointsOriginal").Count, Points(form, "rootPointsOriginal").Count)
            Assert.Equal(Cutouts(form, "tipCutoutsOriginal")(0).Count, Cutouts(form, "rootCutoutsOriginal")(0).Count)
            Assert.True(CBool(GetPrivate(form, "isStockLocked")))
        Finally
            CloseWindow()
        End Try
    End Sub

    ' J12: a click selects a cutout; a right-click moves its root/tip pair to the other surface.
    <Fact>
    Public Sub RightClickMovesCutoutPairToOtherSurface()
        Dim form = LoadWing()
        Try
            Dim hole = Cutouts(form, "rootCutouts")(0)
            Dim sc = CDbl(GetPrivate(form, "lastSc"))
            Dim x = CInt(CDbl(GetPrivate(form, "lastOffX")) + (hole.Average(Function(p) p.X) - CDbl(GetPrivate(form, "lastMinX"))) * sc)
            Dim y = CInt(form.picProfiles.Height - (CDbl(GetPrivate(form, "lastOffY")) + (hole.Average(Function(p) p.Y) - CDbl(GetPrivate(form, "lastMinY"))) * sc))

            CallPrivate(form.picProfiles, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
            Assert.Same(hole, GetPrivate(form, "selectedCutout"))
            CallPrivate(form.picProfiles, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, x, y, 0))
            Assert.Empty(Cutouts(form, "rootCutoutsOriginal"))
            Assert.Empty(Cutouts(form, "tipCutoutsOriginal"))
            Assert.Equal(2, Cutouts(form, "rootCutoutsExtradosOriginal").Count)
            Assert.Equal(2, Cutouts(form, "tipCutoutsExtrados").Count)
        Finally
            CloseWindow()
        End Try
    End Sub

End Class
