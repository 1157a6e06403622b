Public Class ImportTests

    ' J3: a Selig .dat picked for the root, then the tip; chord and washout prompts answered.
    <Fact>
    Public Sub DatImportWritesHdDxfAndLoadsBothSides()
        Dim dir = NewFolder()
        WriteDat(Path.Combine(dir, "naca.dat"), 0.12)
        Dim form = OpenWindow()
        Try
            AnswerDialogs(Sub() form.btnImportRoot.PerformClick(), Path.Combine(dir, "naca.dat"), "200")
            AnswerDialogs(Sub() form.btnImportTip.PerformClick(), Path.Combine(dir, "naca.dat"), "150", "2")

            Assert.True(File.Exists(Path.Combine(dir, "naca_Root_200_HD.dxf")))
            Assert.True(File.Exists(Path.Combine(dir, "naca_Tip_150_HD.dxf")))
            Assert.Contains("nbPoints Root:", form.txtStats.Text)
            Assert.Contains("Tip loaded", form.txtStats.Text)
            Assert.Equal("200.0", form.txtRootChord.Text)
            Assert.Equal("150.0", form.txtTipChord.Text)
            Assert.NotNull(form.picProfiles.Image)
            Assert.NotNull(form.picVisu3d.Image)

            ' The washout answered at the prompt turns the tip once, and the box shows it.
            Dim tipAngle = Function() CDbl(CallPrivate(form, "GetProfileAngle", Points(form, "tipExtrados")))
            Assert.Equal("2.0", form.txtTipWashout.Text)
            Assert.Equal(2.0, tipAngle(), 1)
            form.txtTipWashout.Text = "5"
            Assert.Equal(5.0, tipAngle(), 1)
        Finally
            CloseWindow()
        End Try
    End Sub

    ' J4: profile on layer 0, cutouts on layers 1 and 2, sync lines on layer 3.
    <Fact>
    Public Sub DxfImportReadsProfileCutoutsAndSyncPoints()
        Dim form = LoadWing()
        Try
            Dim root = DirectCast(GetPrivate(form, "rootDxfData"), WingDxfData)
            Assert.Equal(1, root.Cutouts.Count)
            Assert.Equal(1, root.CutoutsExtrados.Count)
            Assert.Single(root.SyncPointsExtrados)
            Assert.Single(root.SyncPointsIntrados)
            Assert.Contains("Tip loaded: 2 sync points, 2 cutouts.", form.txtStats.Text)
        Finally
            CloseWindow()
        End Try
    End Sub

    ' The rules a DXF import rests on: a tip whose cutouts differ from the root's is refused, an
    ' unsupported entity is named, and root and tip with different sync counts are both cleared.
    <Fact>
    Public Sub DxfImportRefusesMismatchesAndNamesUnsupportedEntities()
        Dim dir = NewFolder()
        Dim form = LoadWing()
        Try
            WriteDxf(Path.Combine(dir, "tip3.dxf"), 150, {(1, 45.0, 1.0, 3.0), (1, 70.0, 1.0, 2.0), (2, 97.0, 3.0, 2.0)}, {75.0})
            Dim refused = AnswerDialogs(Sub() form.btnImportTip.PerformClick(), Path.Combine(dir, "tip3.dxf"))
            Assert.Contains(refused, Function(m) m.Contains("Root and tip must have the same number of cutouts."))
            Assert.Equal(1, DirectCast(GetPrivate(form, "tipDxfData"), WingDxfData).Cutouts.Count)

            WriteDxf(Path.Combine(dir, "text.dxf"), 150, {(1, 45.0, 1.0, 3.0), (2, 97.0, 3.0, 2.0)}, {}, "  0" & vbLf & "TEXT" & vbLf & "  8" & vbLf & "0" & vbLf & "  1" & vbLf & "x" & vbLf)
            Dim warned = AnswerDialogs(Sub() form.btnImportTip.PerformClick(), Path.Combine(dir, "text.dxf"))
            Assert.Contains(warned, Function(m) m.Contains("Unsupported DXF entities: DxfText"))

            ' A tip with one sync point against the root's two: both sides are cleared.
            Dim onTop = Airfoil(150).Take(31).OrderBy(Function(p) Math.Abs(p.X - 75)).First()
            WriteDxf(Path.Combine(dir, "onesync.dxf"), 150, {(1, 45.0, 1.0, 3.0), (2, 97.0, 3.0, 2.0)}, {}, SyncLine(onTop.X, onTop.Y + 6, onTop.X, onTop.Y))
            Dim mismatch = AnswerDialogs(Sub() form.btnImportTip.PerformClick(), Path.Combine(dir, "onesync.dxf"))
            Assert.Contains(mismatch, Function(m) m.Contains("2 / 1"))
            Assert.Empty(Points(form, "rootPointsOriginal"))
        Finally
            CloseWindow()
        End Try
    End Sub

    ' DXF ellipses keep the direction of their major axis, and an elliptical arc runs only from its
    ' start to its end parameter.
    <Fact>
    Public Sub DxfEllipsesFollowTheirAxisAndParameters()
        Dim file = Path.Combine(NewFolder(), "ellipses.dxf")
        Dim vertical = String.Join(vbLf, "  0", "ELLIPSE", "  8", "1", " 10", "60", " 20", "2", " 11", "0", " 21", "4", " 40", "0.5") & vbLf
        Dim upperHalf = String.Join(vbLf, "  0", "ELLIPSE", "  8", "2", " 10", "130", " 20", "4", " 11", "3", " 21", "0", " 40", "0.5", " 41", "0", " 42", "3.14159265") & vbLf
        WriteDxf(file, 200, {}, {}, vertical & upperHalf)
        Dim data = DxfReader.ExtractProfiles(file)
        Dim hole = data.Cutouts.Single()
        Assert.InRange(hole.Max(Function(p) p.X) - hole.Min(Function(p) p.X), 3.9, 4.01)
        Assert.InRange(hole.Max(Function(p) p.Y) - hole.Min(Function(p) p.Y), 7.9, 8.01)
        Dim arc = data.CutoutsExtrados.Single()
        Assert.InRange(arc.Min(Function(p) p.Y), 3.99, 4.01)
        Assert.InRange(arc.Max(Function(p) p.Y), 5.49, 5.51)
    End Sub

    ' J5: a prism wing with a hole, as an ASCII STL.
    <Fact>
    Public Sub StlImportFillsBothSidesAndWingBoxes()
        Dim dir = NewFolder()
        WriteStl(Path.Combine(dir, "wing.stl"))
        Dim form = OpenWindow()
        Try
            AnswerDialogs(Sub() form.btnImportRoot.PerformClick(), Path.Combine(dir, "wing.stl"))
            Assert.Equal("600.00", form.txtWingLength.Text)
            Assert.Equal("40.00", form.txtBackSweep.Text)
            Assert.Equal("10.00", form.txtDihedral.Text)
            Assert.Equal("0.00", form.txtTipWashout.Text)
            Assert.Single(Cutouts(form, "rootCutoutsOriginal"))
            Assert.Single(Cutouts(form, "tipCutoutsOriginal"))
            Assert.Equal("150.0", form.txtTipChord.Text)
        Finally
            CloseWindow()
        End Try
    End Sub

    ' The STL rules: the end planes come from every vertex of the mesh, and a file that cannot be
    ' read is reported and loads nothing.
    <Fact>
    Public Sub StlImportFindsEndPlanesAndReportsBadFiles()
        Dim dir = NewFolder()
        WriteStl(Path.Combine(dir, "walls.stl"), caps:=False)
        File.WriteAllText(Path.Combine(dir, "bad.stl"), "solid bad" & vbLf & "vertex 1 2 x" & vbLf)
        Dim form = OpenWindow()
        Try
            AnswerDialogs(Sub() form.btnImportRoot.PerformClick(), Path.Combine(dir, "walls.stl"))
            Assert.Equal("600.00", form.txtWingLength.Text)
            Assert.Equal("150.0", form.txtTipChord.Text)

            Dim shown = AnswerDialogs(Sub() form.btnImportRoot.PerformClick(), Path.Combine(dir, "bad.stl"))
            Assert.Contains(shown, Function(m) m.StartsWith("Error: "))
            Assert.Empty(Points(form, "rootPointsOriginal"))
        Finally
            CloseWindow()
        End Try
    End Sub

    ' J6: a STEP file whose curves lie on two Z planes, its name typed in the dialog.
    <Fact>
    Public Sub StepImportUsesLowestAndHighestPlanes()
        Dim dir = NewFolder()
        WriteStep(Path.Combine(dir, "wing.step"))
        Dim form = OpenWindow()
        Try
            AnswerDialogs(Sub() form.btnImportRoot.PerformClick(), Path.Combine(dir, "wing.step"))
            Assert.Equal("500.00", form.txtWingLength.Text)
            Assert.Equal("40.00", form.txtBackSweep.Text)
            Assert.Equal("10.00", form.txtDihedral.Text)
            Assert.Equal("200.0", form.txtRootChord.Text)
            Assert.Single(Cutouts(form, "tipCutoutsOriginal"))
        Finally
            CloseWindow()
        End Try
    End Sub

    ' The STEP rules: a spline keeps its knots and weights, an edge on a spline or a circle follows
    ' that curve and not the chord between its vertices, and a circle trimmed by an edge is no
    ' cutout.
    <Fact>
    Public Sub StepEdgesFollowTheirCurves()
        Dim dir = NewFolder()
        WriteStepEdges(Path.Combine(dir, "edges.step"))
        Dim form = OpenWindow()
        Try
            AnswerDialogs(Sub() form.btnImportRoot.PerformClick(), Path.Combine(dir, "edges.step"))
            Assert.Equal("500.00", form.txtWingLength.Text)
            Assert.Empty(Cutouts(form, "rootCutoutsOriginal"))
            Assert.Empty(Cutouts(form, "tipCutoutsOriginal"))
            Dim perimeter = Function(pts As List(Of Point3D)) Enumerable.Range(0, pts.Count).Sum(Function(i) Math.Sqrt((pts((i + 1) Mod pts.Count).X - pts(i).X) ^ 2 + (pts((i + 1) Mod pts.Count).Y - pts(i).Y) ^ 2))

            Dim root = Points(form, "rootPointsOriginal")
            Assert.InRange(perimeter(root), Math.PI * 100 + 195, Math.PI * 100 + 205)
            Assert.All(root.Where(Function(p) p.Y > 1), Sub(p) Assert.InRange(Math.Sqrt((p.X - 100) ^ 2 + p.Y ^ 2), 99.5, 100.5))

            Dim tip = Points(form, "tipPointsOriginal")
            Assert.InRange(perimeter(tip), Math.PI * 75 + 145, Math.PI * 75 + 155)
            Assert.InRange(tip.Max(Function(p) p.Y), 74.5, 75.5)
        Finally
            CloseWindow()
        End Try
    End Sub

End Class
