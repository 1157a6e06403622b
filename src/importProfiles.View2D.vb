Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports IxMilia.Dxf
Imports IxMilia.Dxf.Entities
Imports IxMilia.Stl
Imports Clipper2Lib

Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form

    Private Sub DrawProfiles()
        If picProfiles.Width <= 0 Then Return

        ' 1. Evaluate available data (Profile profiles + 3D path)
        Dim hasProfiles As Boolean = (rootExtrados.Count > 0 OrElse tipExtrados.Count > 0)
        Dim hasPath As Boolean = (pathRoot IsNot Nothing AndAlso pathRoot.Count > 0)

        ' If absolutely nothing is loaded, exit
        If Not hasProfiles AndAlso Not hasPath Then Return

        Dim bmp As New Bitmap(picProfiles.Width, picProfiles.Height)

        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.Black)
            g.SmoothingMode = SmoothingMode.AntiAlias

            ' 2. Calculate dynamic auto-zoom
            Dim allPoints = New List(Of Point3D)
            allPoints.AddRange(rootExtrados) : allPoints.AddRange(rootIntrados)
            allPoints.AddRange(tipExtrados) : allPoints.AddRange(tipIntrados)
            rootCutouts.ForEach(Sub(c) allPoints.AddRange(c))
            tipCutouts.ForEach(Sub(c) allPoints.AddRange(c))
            rootCutoutsExtrados.ForEach(Sub(c) allPoints.AddRange(c))
            tipCutoutsExtrados.ForEach(Sub(c) allPoints.AddRange(c))

            ' --- DYNAMIC ZOOM LOGIC ---
            ' If there are no profiles (allPoints.Count = 0) but the 3D path exists, we zoom on the path
            If allPoints.Count = 0 AndAlso hasPath Then
                allPoints.AddRange(pathRoot)
                allPoints.AddRange(pathTip)
            End If

            If allPoints.Count > 0 Then
                Dim minX = allPoints.Min(Function(p) p.X), maxX = allPoints.Max(Function(p) p.X)
                Dim minY = allPoints.Min(Function(p) p.Y), maxY = allPoints.Max(Function(p) p.Y)

                ' Spans are at least 1, so a single point or a flat line cannot divide by zero.
                ' Example: an 800×400 box with a 200×50 extent gives sc = min(680/200, 340/50) =
                ' 3.4, offX = 60 and offY = 115.
                Dim sw = Math.Max(1.0, maxX - minX), sh = Math.Max(1.0, maxY - minY)
                Dim sc = Math.Min((picProfiles.Width * 0.85) / sw, (picProfiles.Height * 0.85) / sh)
                Dim offX = (picProfiles.Width - (sw * sc)) / 2.0
                Dim offY = (picProfiles.Height - (sh * sc)) / 2.0

                ' Save the view transform for the sync point drawing and the mouse handling
                lastSc = sc : lastMinX = minX : lastMinY = minY : lastOffX = offX : lastOffY = offY

                Dim rlMargin = GetSafeDouble(txtStockRLMargin.Text)
                Dim botMargin = GetSafeDouble(txtBottomMargin.Text)

                ' Top-left corner of the rectangle in UI pixels
                Dim rectX As Single = CSng(offX + (-rlMargin * sc))
                ' The top edge lies botMargin above maxY. With the height below, the bottom edge
                ' lies botMargin below minY, and the sides extend rlMargin past minX and maxX.
                Dim rectY As Single = CSng(picProfiles.Height - (offY + (sh + botMargin) * sc))

                ' Pixel dimensions of the rectangle
                Dim rectW As Single = CSng((sw + (2 * rlMargin)) * sc)
                Dim rectH As Single = CSng((sh + (2 * botMargin)) * sc)

                Using pStock As New Pen(Color.FromArgb(150, Color.DimGray), 1.0F)
                    pStock.DashStyle = DashStyle.Dash
                    ' Draw the rectangle border
                    g.DrawRectangle(pStock, rectX, rectY, rectW, rectH)

                    ' Optional: Add a very subtle fill to give a sense of "stock"
                    Using bStock As New SolidBrush(Color.FromArgb(20, Color.White))
                        g.FillRectangle(bStock, rectX, rectY, rectW, rectH)
                    End Using
                End Using

                ' --- Drawing Profiles ---
                DrawOneList(g, rootExtrados, Color.Red, sc, minX, minY, offX, offY)
                DrawOneList(g, rootIntrados, Color.Red, sc, minX, minY, offX, offY)
                DrawOneList(g, tipExtrados, Color.Cyan, sc, minX, minY, offX, offY)
                DrawOneList(g, tipIntrados, Color.Cyan, sc, minX, minY, offX, offY)

                ' --- REAL CUTOUTS (Green) ---
                DrawCutouts(g, rootCutouts, Color.SpringGreen, sc, minX, minY, offX, offY)
                DrawCutouts(g, tipCutouts, Color.SpringGreen, sc, minX, minY, offX, offY)

                ' --- EXTRADOS CUTOUTS (Pink) ---
                DrawCutouts(g, rootCutoutsExtrados, Color.Pink, sc, minX, minY, offX, offY)
                DrawCutouts(g, tipCutoutsExtrados, Color.Pink, sc, minX, minY, offX, offY)

                'UPDATED SYNCHRONIZATION POINT DRAWING
                DrawSyncPoints(g, syncRootExt, Color.Yellow)
                DrawSyncPoints(g, syncRootInt, Color.Yellow)
                DrawSyncPoints(g, syncTipExt, Color.Yellow)
                DrawSyncPoints(g, syncTipInt, Color.Yellow)

            End If
        End Using
        If picProfiles.Image IsNot Nothing Then picProfiles.Image.Dispose()
        picProfiles.Image = bmp
    End Sub

    Private Sub DrawSyncPoints(ByVal g As Graphics, ByVal syncPoints As List(Of Point3D), ByVal color As Color)
        If syncPoints Is Nothing OrElse syncPoints.Count = 0 Then Return
        Using b As New SolidBrush(color)
            For Each p In syncPoints
                ' This is the same mapping as DrawOneList, using the values DrawProfiles saved
                ' just before the call.
                Dim x As Single = CSng(lastOffX + ((p.X - lastMinX) * lastSc))
                Dim y As Single = CSng(picProfiles.Height - (lastOffY + ((p.Y - lastMinY) * lastSc)))

                ' Black border for better visibility on white cutouts
                g.FillEllipse(b, x - 2, y - 2, 4, 4)
                g.DrawEllipse(Pens.Black, x - 2, y - 2, 4, 4)
            Next
        End Using
    End Sub

    ' ==========================================
    ' MOUSE INTERACTION FOR THE PROFILE EDITOR
    ' ==========================================
    Private Sub picProfiles_MouseDown(sender As Object, e As MouseEventArgs) Handles picProfiles.MouseDown
        ' Convert the click coordinates on the screen into the original drawing coordinates
        Dim clickX = (e.X - lastOffX) / lastSc + lastMinX
        Dim clickY = (picProfiles.Height - e.Y - lastOffY) / lastSc + lastMinY
        Dim clickPt As New Point3D(clickX, clickY, 0)

        ' Group all real cutouts and check if we clicked inside one of them
        Dim allReal = New List(Of List(Of List(Of Point3D))) From {rootCutouts, tipCutouts, rootCutoutsExtrados, tipCutoutsExtrados}

        Dim hitPath = False
        For Each cutoutList In allReal
            For Each cutoutPath In cutoutList
                ' The first hit wins. Root cutouts take priority over tip cutouts, and real
                ' cutouts over extrados ones, where shapes overlap. Selection keeps the list
                ' object itself, which DrawCutouts compares by reference.
                If IsPointInPolygon(clickPt, cutoutPath) Then
                    selectedCutout = cutoutPath
                    hitPath = True
                    Exit For
                End If
            Next
            If hitPath Then Exit For
        Next

        ' Handle the click results
        If hitPath Then
            If e.Button = MouseButtons.Right Then
                SwitchSelectedCutoutSide()
            Else
                DrawProfiles() ' Redraw to show the selection
            End If
        Else
            selectedCutout = Nothing ' Empty background click, deselect
            DrawProfiles()
        End If
    End Sub

    ' Draws the cutouts and highlights the selected one in white
    Private Sub DrawCutouts(ByVal g As Graphics, ByVal cutouts As List(Of List(Of Point3D)), ByVal c As Color, ByVal sc As Double, ByVal minX As Double, ByVal minY As Double, ByVal offX As Double, ByVal offY As Double)
        If cutouts Is Nothing OrElse cutouts.Count = 0 Then Return
        For Each p In cutouts
            ' Paths with fewer than two points are skipped. DrawPolygon closes the outline itself.
            If p.Count >= 2 Then
                Dim isSelected = (selectedCutout IsNot Nothing AndAlso selectedCutout Is p)
                Using pn As New Pen(If(isSelected, Color.White, c), If(isSelected, 2.5F, 1.2F))
                    Dim pts = p.Select(Function(pt) New PointF(CSng(offX + (pt.X - minX) * sc), CSng((picProfiles.Height) - (offY + (pt.Y - minY) * sc)))).ToArray()
                    g.DrawPolygon(pn, pts)
                End Using
            End If
        Next
    End Sub

    ' Switches a real cutout to its corresponding extrados (and vice versa)
    Private Sub SwitchSelectedCutoutSide()
        If selectedCutout Is Nothing Then Return

        Dim idx As Integer = -1

        ' Check if the selected cutout is a real one (Intrados)
        idx = rootCutouts.IndexOf(selectedCutout)
        ' Root and tip share one index, so clicking either side moves the whole pair.
        If idx = -1 Then idx = tipCutouts.IndexOf(selectedCutout)

        If idx <> -1 Then
            MoveCutoutPair(idx, rootCutoutsOriginal, tipCutoutsOriginal, rootCutoutsExtradosOriginal, tipCutoutsExtradosOriginal)
            Return
        End If

        ' Check if it's an extrados point or cutout (Extrados)
        idx = rootCutoutsExtrados.IndexOf(selectedCutout)
        If idx = -1 Then idx = tipCutoutsExtrados.IndexOf(selectedCutout)

        If idx <> -1 Then
            MoveCutoutPair(idx, rootCutoutsExtradosOriginal, tipCutoutsExtradosOriginal, rootCutoutsOriginal, tipCutoutsOriginal)
            Return
        End If
    End Sub

    ' Moves a pair of cutouts (Root and Tip) from one side to the other
    Private Sub MoveCutoutPair(index As Integer, ByRef srcRootOrig As List(Of List(Of Point3D)), ByRef srcTipOrig As List(Of List(Of Point3D)), ByRef destRootOrig As List(Of List(Of Point3D)), ByRef destTipOrig As List(Of List(Of Point3D)))
        ' The index comes from the active lists but is applied to the original lists, so each
        ' active list must hold its cutouts in the same order as its original list. The root and
        ' tip entries at one index form a pair, move together and are appended at the end of the
        ' destination.
        destRootOrig.Add(srcRootOrig(index))
        destTipOrig.Add(srcTipOrig(index))
        ' Both items are read before RemoveAt, because removing first would shift the index onto
        ' the next pair.
        srcRootOrig.RemoveAt(index)
        srcTipOrig.RemoveAt(index)
        selectedCutout = Nothing ' Deselect after moving

        ' Every handler in this file runs ComputeGeometry before UpdateFinalPaths.
        ComputeGeometry()      ' Update active profiles (applies kerf)
        UpdateFinalPaths()     ' Update 3D paths and maintain percentages
    End Sub

    Private Sub clistGcode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles clistGcode.SelectedIndexChanged
        ' Changing the list selection recalculates the geometry and paths in the same order as the
        ' other handlers.
        ComputeGeometry()
        UpdateFinalPaths()
    End Sub

    Private Function ApplyMinkowskiOffset(pts As List(Of Point3D), kerfValue As Double) As List(Of Point3D)
        ' Too few points, or a zero or negative kerf, return a copy rather than the same list.
        If pts.Count < 3 OrElse kerfValue <= 0 Then Return New List(Of Point3D)(pts)

        ' Scale factor: Clipper requires Long integers (Int64), so we multiply mm by 1000
        Dim scale As Double = 1000.0
        Dim cPath As New Clipper2Lib.Path64
        For Each p In pts
            cPath.Add(New Clipper2Lib.Point64(p.X * scale, p.Y * scale))
        Next

        ' We use ClipperOffset to perform the offset operation
        Dim co As New Clipper2Lib.ClipperOffset(2.0, 0.0, False, False)
        co.AddPath(cPath, Clipper2Lib.JoinType.Round, Clipper2Lib.EndType.Polygon)
        Dim solution As New Clipper2Lib.Paths64()
        ' The path grows outward by half the kerf on each side. A kerf of 0.3 inflates it by 150
        ' units, which is 0.15 mm.
        co.Execute(kerfValue / 2.0 * scale, solution)

        ' Return the result to UI scale (mm)
        Dim res As New List(Of Point3D)
        If solution.Count > 0 Then
            ' Only the first resulting polygon is kept. Unlike ApplyKerfToCutout, no closing point
            ' is appended.
            For Each p In solution(0)
                res.Add(New Point3D(p.X / scale, p.Y / scale, 0))
            Next
        End If

        Return res
    End Function

    ' Applies kerf: nests a material block inside every cutout
    Private Function ApplyKerfToCutout(originalPath As List(Of Point3D), kerf As Double) As List(Of Point3D)
        ' If kerf is 0 or the shape is invalid, return a copy of the original
        If originalPath.Count < 3 OrElse kerf <= 0 Then Return New List(Of Point3D)(originalPath)

        ' Clipper2 requires integer coordinates (Int64), so we multiply by 1000 to maintain loss-less precision for 0.05mm
        Dim scale As Double = 1000.0
        Dim cPath As New Clipper2Lib.Path64
        For Each p In originalPath
            cPath.Add(New Clipper2Lib.Point64(p.X * scale, p.Y * scale))
        Next

        ' Setup a negative offset (deflation) of half the kerf
        ' We use Miter JoinType to ensure the material block has sharp corners
        Dim co As New Clipper2Lib.ClipperOffset(2.0, 0.0, False, False)
        co.AddPath(cPath, Clipper2Lib.JoinType.Miter, Clipper2Lib.EndType.Polygon)

        Dim solution As New Clipper2Lib.Paths64()
        ' Example: a 10 mm square hole with a kerf of 0.4 shrinks by 0.2 per side to 9.6 mm.
        co.Execute(-kerf / 2.0 * scale, solution)

        Dim res As New List(Of Point3D)
        If solution.Count > 0 Then
            For Each p In solution(0)
                res.Add(New Point3D(p.X / scale, p.Y / scale, 0))
            Next
            ' The offset solution does not always include the path closing point, so we add it manually
            res.Add(res.First())
        Else
            ' If the offset completely annihilates the cutout (it was too small), return an empty polygon
            Return New List(Of Point3D)
        End If

        Return res
    End Function

    Private Sub btFind_Click(sender As Object, e As EventArgs) Handles btFind.Click
        Dim wingLen As Double = 0
        If txtWingLength IsNot Nothing Then
            ' A failed parse leaves wingLen at 0, so the tip is framed without a shift.
            Double.TryParse(txtWingLength.Text.Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, wingLen)
        End If

        ' 1. If no path is loaded, exit
        If pathRoot.Count = 0 AndAlso pathTip.Count = 0 Then Return

        ' We calculate the real bounding box of the cutting path
        Dim minX As Double = Double.MaxValue
        Dim maxX As Double = Double.MinValue
        Dim minY As Double = Double.MaxValue
        Dim maxY As Double = Double.MinValue

        For Each p In pathRoot
            minX = Math.Min(minX, p.X) : maxX = Math.Max(maxX, p.X)
            minY = Math.Min(minY, p.Y) : maxY = Math.Max(maxY, p.Y)
        Next
        For Each p In pathTip
            ' The tip is shifted by 40% of the wing length in X and by −20% in Y. A 500 mm wing
            ' moves it by +200 and −100.
            Dim tx = p.X + (wingLen * 0.4)
            Dim ty = p.Y - (wingLen * 0.2)
            minX = Math.Min(minX, tx) : maxX = Math.Max(maxX, tx)
            minY = Math.Min(minY, ty) : maxY = Math.Max(maxY, ty)
        Next

        Dim dx As Double = maxX - minX
        Dim dy As Double = maxY - minY
        ' This guards the divisions below, so a path with a single X or Y value is not framed.
        If dx <= 0 Or dy <= 0 Then Return

        Dim fillFactor As Double = 0.6
        ' Example: an 800-pixel-wide view and dx = 250 give 480 / 200 = 2.4.
        Dim zoomX = (picVisu3d.Width * fillFactor) / (dx * 0.8)
        Dim zoomY = (picVisu3d.Height * fillFactor) / (dy * 0.8)
        zoom3D = Math.Min(zoomX, zoomY)

        Dim centerX = (minX + maxX) / 2
        Dim centerY = (minY + maxY) / 2
        ' The offset moves the bounding-box center to the view origin, using the same 0.8 factor
        ' as the zoom.
        offset3D = New PointF(CSng(-(centerX * zoom3D * 0.8)), CSng(centerY * zoom3D * 0.8))
        Draw3DView()
    End Sub

    Private Sub btLockStock_Click(sender As Object, e As EventArgs) Handles btLockStock.Click
        isStockLocked = Not isStockLocked

        If isStockLocked Then
            btLockStock.Text = "🔒 Unlock Stock"
            btLockStock.BackColor = Color.LightCoral
        Else
            ' Locking keeps the sum; only unlocking clears it.
            _accumulatedDihedral = 0.0 ' Reset dihedral when we move to a new foam block
            btLockStock.Text = "🔓 Lock Stock "
            btLockStock.BackColor = Color.White
        End If

        ' Recalculate everything so the visual margins and the working block update immediately
        ComputeGeometry()
        UpdateFinalPaths()
    End Sub

    Private Sub btTipToRoot_Click(sender As Object, e As EventArgs) Handles btTipToRoot.Click
        If tipPoints Is Nothing OrElse tipPoints.Count = 0 Then
            MessageBox.Show("No Tip profile is currently loaded.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' =========================================================
        ' 0. STEP ZERO: CALCULATE DIHEDRAL ALTITUDE FROM THE TIP
        ' =========================================================
        ' Read what the tip has already physically cut (the difference between the cut angle and the original level)
        Dim tipDihedral As Double = GetSafeDouble(txtDihedral.Text)

        ' Add it straight to the block. The root will be lowered by this amount relative to the Y=0 stock baseline.
        _accumulatedDihedral += tipDihedral
        ' =========================================================

        ' 1. Calculate the new angle for the root
        ' The new washout angle of the root will be equal to what the tip has already undergone
        Dim currentTipAngle As Double = GetSafeDouble(txtTipWashout.Text)
        ' Example: a tip washout of 5 with _originalTipAngle 2 gives an angleDifference of 3
        ' degrees.
        Dim angleDifference As Double = currentTipAngle - _originalTipAngle
        _originalRootAngle = angleDifference

        ' Update the root's origin angle to the current tip's physical angle so it forms a natural inheritance chain
        txtRootWashout.Text = GetSafeDouble(txtTipWashout.Text).ToString("F1", CultureInfo.InvariantCulture)

        ' Calculate the inverse rotation matrix in radians
        ' If the tip cut counter-clockwise (+15°), we rotate clockwise (-15°) to place it back flat relative to the stock
        Dim angleRad As Double = -angleDifference * (Math.PI / 180.0)
        ' Differences within 0.001 degree count as zero, and the points are cloned instead of
        ' rotated.
        Dim needsRotation As Boolean = Math.Abs(angleDifference) > 0.001

        ' =========================================================
        ' A. HARD CUTOUTS AND POINTS (ROTATE THEM BACK FLAT)
        ' =========================================================

        ' Clear the root working points and extract the exact same tip coordinates
        rootPoints.Clear()
        For Each p In tipPoints
            rootPoints.Add(New Point3D(p.X, p.Y, p.Z))
        Next

        ' Reset the root's original baseline by rotating the tip's current coordinates back to horizontal
        rootPointsOriginal.Clear()
        If tipPointsOriginal IsNot Nothing Then
            For Each p In tipPointsOriginal
                If needsRotation Then
                    ' With angleDifference = 15, angleRad is −15° in radians and the point (100,
                    ' 0) maps to about (96.6, 25.9), a counterclockwise turn by angleDifference.
                    ' The same formula is repeated for both original cutout lists below.
                    Dim xRot = p.X * Math.Cos(angleRad) + p.Y * Math.Sin(angleRad)
                    Dim yRot = -p.X * Math.Sin(angleRad) + p.Y * Math.Cos(angleRad)
                    rootPointsOriginal.Add(New Point3D(xRot, yRot, p.Z))
                Else
                    rootPointsOriginal.Add(New Point3D(p.X, p.Y, p.Z)) ' Direct clone if no rotation is needed
                End If
            Next
        End If

        ' =========================================================
        ' B. SOFTWARE PATHS (PINK PROFILES: ALREADY ROTATED WITH WASHOUT)
        ' =========================================================

        ' Extrados (copy directly)
        rootExtrados.Clear()
        For Each p In tipExtrados
            rootExtrados.Add(New Point3D(p.X, p.Y, p.Z))
        Next

        ' Intrados (copy directly)
        rootIntrados.Clear()
        For Each p In tipIntrados
            rootIntrados.Add(New Point3D(p.X, p.Y, p.Z))
        Next

        ' =========================================================
        ' B2. ORGANIC CUTOUTS COPY AND ROTATION (SAME FREQUENCY AS THE PINK LINE!)
        ' =========================================================

        ' --- DEEP COPY OF THE ORIGINAL DXF CUTOUTS (FLAT / ZERO WASHOUT) ---
        rootCutoutsOriginal.Clear()
        For Each pathOrig In tipCutoutsOriginal
            Dim newPathOrig As New List(Of Point3D)
            For Each p In pathOrig
                If needsRotation Then
                    Dim xRot = p.X * Math.Cos(angleRad) + p.Y * Math.Sin(angleRad)
                    Dim yRot = -p.X * Math.Sin(angleRad) + p.Y * Math.Cos(angleRad)
                    newPathOrig.Add(New Point3D(xRot, yRot, p.Z))
                Else
                    newPathOrig.Add(New Point3D(p.X, p.Y, p.Z))
                End If
            Next
            rootCutoutsOriginal.Add(newPathOrig)
        Next

        rootCutoutsExtradosOriginal.Clear()
        For Each pathOrig In tipCutoutsExtradosOriginal
            Dim newPathOrig As New List(Of Point3D)
            For Each p In pathOrig
                If needsRotation Then
                    Dim xRot = p.X * Math.Cos(angleRad) + p.Y * Math.Sin(angleRad)
                    Dim yRot = -p.X * Math.Sin(angleRad) + p.Y * Math.Cos(angleRad)
                    newPathOrig.Add(New Point3D(xRot, yRot, p.Z))
                Else
                    newPathOrig.Add(New Point3D(p.X, p.Y, p.Z))
                End If
            Next
            rootCutoutsExtradosOriginal.Add(newPathOrig)
        Next
        ' ---------------------------------------------------------------------------

        rootCutouts.Clear()
        For Each tipCutoutPath In tipCutouts
            Dim newPath As New List(Of Point3D)
            For Each p In tipCutoutPath
                newPath.Add(New Point3D(p.X, p.Y, p.Z))
            Next
            rootCutouts.Add(newPath)
        Next

        rootCutoutsExtrados.Clear()
        For Each tipCutoutPath In tipCutoutsExtrados
            Dim newPath As New List(Of Point3D)
            For Each p In tipCutoutPath
                newPath.Add(New Point3D(p.X, p.Y, p.Z))
            Next
            rootCutoutsExtrados.Add(newPath)
        Next

        ' =========================================================
        ' B3. SYNCHRONIZATION POINTS - COPY DIRECTLY (DO NOT CONVERT TO screens)
        ' =========================================================

        syncRootExt.Clear()
        For Each p In syncTipExt
            syncRootExt.Add(New Point3D(p.X, p.Y, p.Z))
        Next

        syncRootInt.Clear()
        For Each p In syncTipInt
            syncRootInt.Add(New Point3D(p.X, p.Y, p.Z))
        Next

        ' The root now uses the DXF data of the tip
        rootDxfData = tipDxfData

        ' =========================================================
        ' C. CONFIGURE THE UI (SWAP TEXTBOXES)
        ' =========================================================

        ' Lock the foam with the dihedral already selected, same logic as btLockStock
        isStockLocked = True
        btLockStock.Text = "🔒 Stock Locked"
        btLockStock.BackColor = Color.LightCoral

        ' Clean the new tip for future work
        txtDihedral.Text = "0.00"
        txtBackSweep.Text = "0.00"

        ' Recalculate everything with the correct percentages from the new root
        ComputeGeometry()
        UpdateFinalPaths()

        ' Report the transfer
        txtStats.AppendText("✓ Tip profile successfully transferred to Root (Altitude, Washout, and Cutouts applied)." & vbCrLf)
    End Sub
End Class
