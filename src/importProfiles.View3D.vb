' Sizes the foam stock and draws an interactive isometric preview of the wing, its cutting paths
' and the wire position. UpdateStockSizeDisplay merges root and tip points, with the tip shifted
' by sweep and dihedral, and adds margins to get a block size. It writes that size into the stock
' text boxes, or turns them red when the size is locked and too small. Edits to the parameter
' boxes rerun ComputeGeometry. Mouse drag and wheel change offset3D and zoom3D, then call
' Draw3DView, which builds a new bitmap each time and swaps it into picVisu3d. ResamplePath
' spreads a polyline into a fixed number of points evenly spaced along its XY length.
Imports System.Globalization
Imports System.Drawing.Drawing2D

Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Root X from 0 to 100 and tip X from 0 to 80 with sweep 30 give minX 0 and maxX 110. A side
    ''' margin of 5 then gives a width of 110 + 10 = 120. Height uses the Y range plus twice the
    ''' bottom margin in the same way.
    ''' </summary>
    Private Sub UpdateStockSizeDisplay()
        Dim LETipSweep As Double = GetSafeDouble(txtBackSweep.Text)
        Dim LETipDihedral As Double = GetSafeDouble(txtDihedral.Text)
        Dim stockRLMargin As Double = GetSafeDouble(txtStockRLMargin.Text)
        Dim stockBottomMargin As Double = GetSafeDouble(txtBottomMargin.Text)

        Dim minX As Double = 0
        Dim maxX As Double = 0
        Dim minY As Double = 0

        ' ===== CALCUL DU BASELINE (OFFSETS DU PROFIL BRUT) =====
        Dim allPoints As New List(Of Point3D)
        ' Tip points are moved into the root's frame by adding sweep to X and dihedral to Y, with
        ' Z dropped to 0, so one min/max covers both profiles.
        If rootPoints IsNot Nothing AndAlso rootPoints.Count > 0 Then allPoints.AddRange(rootPoints)
        If tipPoints IsNot Nothing AndAlso tipPoints.Count > 0 Then
            For Each pt In tipPoints
                allPoints.Add(New Point3D(pt.X + LETipSweep, pt.Y + LETipDihedral, 0))
            Next
        End If

        If allPoints.Count > 0 Then
            minX = allPoints.Min(Function(p) p.X)
            maxX = allPoints.Max(Function(p) p.X)
            minY = allPoints.Min(Function(p) p.Y)
            Dim maxY = allPoints.Max(Function(p) p.Y)

            ' Dimensions réelles prenant en compte les marges latérales
            Dim widthTotal = (maxX - minX) + (2 * stockRLMargin)
            Dim heightTotal = (maxY - minY) + (2 * stockBottomMargin)

            If isStockLocked Then
                Dim lockedW = GetSafeDouble(txtStockWidth.Text)
                Dim lockedH = GetSafeDouble(txtStockHeight.Text)
                ' A locked size is never overwritten. It only turns red when the needed size is
                ' more than 0.1 above it: locked 120 stays normal for 120.05 and turns red for
                ' 120.2.
                If widthTotal > lockedW + 0.1 Then txtStockWidth.ForeColor = Color.Red Else txtStockWidth.ForeColor = SystemColors.WindowText
                If heightTotal > lockedH + 0.1 Then txtStockHeight.ForeColor = Color.Red Else txtStockHeight.ForeColor = SystemColors.WindowText
            Else
                txtStockWidth.ForeColor = SystemColors.WindowText
                txtStockHeight.ForeColor = SystemColors.WindowText
                ' Invariant culture with F2 always writes a dot separator, for example "120.00",
                ' which GetSafeDouble and the TryParse calls in Draw3DView read back.
                txtStockWidth.Text = widthTotal.ToString("F2", CultureInfo.InvariantCulture)
                txtStockHeight.Text = heightTotal.ToString("F2", CultureInfo.InvariantCulture)
            End If
        Else
            ' With no points, an unlocked stock resets to 0.00, while a locked stock keeps its
            ' values and colours.
            If Not isStockLocked Then
                txtStockWidth.ForeColor = SystemColors.WindowText
                txtStockHeight.ForeColor = SystemColors.WindowText
                txtStockWidth.Text = "0.00"
                txtStockHeight.Text = "0.00"
            End If
        End If
    End Sub
    Private Sub InitInteractivity()
        ' Called once from importProfiles_Load. These six boxes are also listed in the Handles
        ' clause of OnParamChanged, so each edit reaches both handlers.
        Dim captureControls = New TextBox() {txtBackSweep, txtDihedral, txtStockRLMargin, txtBottomMargin, txtLeftkerf, txtRightkerf}
        For Each ctrl In captureControls
            AddHandler ctrl.TextChanged, AddressOf OnParameterChanged
        Next
    End Sub
    ''' <summary>
    ''' Recomputes only when a root or tip original profile is loaded, so typing into an empty form
    ''' does nothing.
    ''' </summary>
    Private Sub OnParameterChanged(sender As Object, e As EventArgs)
        ' On vérifie le profil original (et non les points Z=0 calculés)
        If rootPointsOriginal.Count > 0 OrElse tipPointsOriginal.Count > 0 Then
            ComputeGeometry()
        End If
    End Sub
    ''' <summary>
    ''' Needs a root original. It also rebuilds the final paths after ComputeGeometry, so the paths
    ''' follow the new geometry.
    ''' </summary>
    Private Sub OnParamChanged(sender As Object, e As EventArgs) Handles txtDihedral.TextChanged, txtBackSweep.TextChanged, txtBottomMargin.TextChanged, txtLeftkerf.TextChanged, txtRightkerf.TextChanged, txtStockRLMargin.TextChanged
        ' On vérifie si le profil original existe
        If rootPointsOriginal IsNot Nothing AndAlso rootPointsOriginal.Count > 0 Then
            ComputeGeometry()
            UpdateFinalPaths()
        End If
    End Sub
    Private Sub picVisu3d_MouseDown(sender As Object, e As MouseEventArgs) Handles picVisu3d.MouseDown
        ' The left or middle button starts a pan, and the press position becomes the reference for
        ' the first MouseMove delta.
        If e.Button = MouseButtons.Left Or e.Button = MouseButtons.Middle Then
            isDragging = True
            lastMousePos = e.Location
        End If
    End Sub

    Private Sub picVisu3d_MouseUp(sender As Object, e As MouseEventArgs) Handles picVisu3d.MouseUp
        isDragging = False
    End Sub

    ' Projection isométrique simple et rapide
    Private Sub Draw3DView()
        ' Each call renders the whole scene from the current lists, the text boxes, zoom3D and
        ' offset3D, so every interaction calls it again instead of patching the image.
        Dim wingLength As Double = 0.0
        Dim wireLength As Double = 0.0

        If txtWingLength IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(txtWingLength.Text) Then
            ' Commas become dots so either decimal style parses. On failure TryParse leaves the
            ' value at 0.
            Double.TryParse(txtWingLength.Text.Replace(",", "."), System.Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, wingLength)
        End If
        If txtWireLength IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(txtWireLength.Text) Then
            Double.TryParse(txtWireLength.Text.Replace(",", "."), System.Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, wireLength)
        Else
            ' Without a wire length the wire is as long as the wing, so there is no overhang and
            ' the wire ends sit at 0 and wingLength.
            wireLength = wingLength
        End If

        ' On calcule les positions locales des extrémités du fil
        Dim wireOverhang As Double = (wireLength - wingLength) / 2.0
        ' The wire overhangs equally on both sides: wing 600 and wire 800 give an overhang of 100,
        ' so zG is -100 and zD is 700.
        Dim zG As Double = -wireOverhang
        Dim zD As Double = wingLength + wireOverhang

        Dim hasRoot As Boolean = rootExtrados IsNot Nothing AndAlso rootExtrados.Count > 0
        Dim hasRootInt As Boolean = rootIntrados IsNot Nothing AndAlso rootIntrados.Count > 0
        Dim hasTip As Boolean = tipExtrados IsNot Nothing AndAlso tipExtrados.Count > 0
        Dim hasTipInt As Boolean = tipIntrados IsNot Nothing AndAlso tipIntrados.Count > 0
        Dim hasWing As Boolean = hasRoot

        Dim hasPath As Boolean = pathRoot IsNot Nothing AndAlso pathRoot.Count > 0
        Dim hasGcodePaths As Boolean = gcodePathG IsNot Nothing AndAlso gcodePathG.Count > 0

        ' A zero-sized box, such as a minimized form, cannot hold a bitmap, so the old image is
        ' kept.
        If picVisu3d.Width <= 0 Or picVisu3d.Height <= 0 Then Return
        If Not hasWing AndAlso Not hasPath AndAlso Not hasGcodePaths Then
            ' With nothing to draw, the previous bitmap is disposed and cleared rather than left
            ' showing stale geometry.
            If picVisu3d.Image IsNot Nothing Then picVisu3d.Image.Dispose()
            picVisu3d.Image = Nothing
            Return
        End If

        ' --- AUTO-SCALE DU TRACKBAR ---
        If hasGcodePaths Then
            ' The slider range follows the last index of the displayed path. G-code paths take
            ' precedence over the computed path.
            TrackBar1.Maximum = gcodePathG.Count - 1
        ElseIf hasPath Then
            TrackBar1.Maximum = pathRoot.Count - 1
        End If
        ' -----------------------------------------------------

        Dim bmp As New Bitmap(picVisu3d.Width, picVisu3d.Height)

        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.FromArgb(20, 20, 20))
            g.SmoothingMode = SmoothingMode.AntiAlias

            ' Projection isométrique pour les setups standards
            Dim OffsetX As Double = picVisu3d.Width / 2 + offset3D.X
            Dim OffsetY As Double = picVisu3d.Height / 2 + offset3D.Y
            Dim Scale As Double = zoom3D * 0.8 ' Base isométrique x0.8

            ' Projection isométrique commune
            Dim Projector = Function(pt As Point3D, zOffset As Double) As PointF
                                ' Isometric mapping with 30° axes: X−Y sets the horizontal
                                ' position, and (X+Y)·sin30 minus the depth sets the vertical one.
                                ' With Scale 1, point (10,0,0) at zOffset 0 lands 8.66 px right
                                ' and 5 px down from the offset centre. zOffset is the spanwise
                                ' position, so a larger zOffset moves the point up the screen.
                                Dim sx = ((pt.X - pt.Y) * Math.Cos(Math.PI / 6)) * Scale + OffsetX
                                Dim sy = ((pt.X + pt.Y) * Math.Sin(Math.PI / 6) - (pt.Z + zOffset)) * Scale + OffsetY
                                Return New PointF(CSng(sx), CSng(sy))
                            End Function

            ' The Using block disposes every pen when drawing ends.
            Using penRoot As New Pen(Color.Red, 1.0F), penTip As New Pen(Color.DeepSkyBlue, 1.0F), penTension As New Pen(Color.FromArgb(50, Color.Gray), 1.0F),
                  penTail As New Pen(Color.White, 1.2F), penG As New Pen(Color.Lime, 1.0F),
                  penPtG As New Pen(Color.FromArgb(100, Color.Yellow), 1.0F), penStock As New Pen(Color.FromArgb(60, Color.White), 1.0F)

                penPtG.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot
                penStock.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash

                ' ==========================================
                ' 0. AFFICHAGE DU ROUGH STOCK 2D
                ' ==========================================
                If hasRoot Then
                    ' Dimensions du bloc
                    Dim stockH As Double = 0
                    Dim stockM As Double = 0
                    ' The stock height is read back from the text box, so the box shows either the
                    ' value UpdateStockSizeDisplay wrote or the locked value.
                    Double.TryParse(txtStockHeight.Text.Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, stockH)
                    Double.TryParse(txtStockRLMargin.Text.Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, stockM)
                    Dim stockBtm As Double = 0
                    Double.TryParse(txtBottomMargin.Text.Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, stockBtm)

                    ' Limites globales du stock 2D
                    Dim minX_st As Double = rootExtrados.Min(Function(p) p.X)
                    Dim maxX_st As Double = rootExtrados.Max(Function(p) p.X)
                    If hasTip Then minX_st = Math.Min(minX_st, tipExtrados.Min(Function(p) p.X))
                    If hasTip Then maxX_st = Math.Max(maxX_st, tipExtrados.Max(Function(p) p.X))

                    Dim minY_st As Double
                    ' A locked stock sits with its bottom at Y=0. Otherwise the bottom is the
                    ' lowest point of both profiles minus the bottom margin.
                    If isStockLocked Then
                        minY_st = 0.0
                    Else
                        minY_st = rootExtrados.Min(Function(p) p.Y)
                        If hasRootInt Then minY_st = Math.Min(minY_st, rootIntrados.Min(Function(p) p.Y))
                        If hasTip Then
                            Dim tipMinY = tipExtrados.Min(Function(p) p.Y)
                            If hasTipInt Then tipMinY = Math.Min(tipMinY, tipIntrados.Min(Function(p) p.Y))
                            minY_st = Math.Min(minY_st, tipMinY)
                        End If
                        ' Applique la marge inférieure
                        minY_st = minY_st - stockBtm
                    End If

                    ' Valeurs finales
                    Dim stockMinX As Double = minX_st - stockM
                    Dim stockMaxX As Double = maxX_st + stockM
                    Dim stockMinY As Double = minY_st
                    ' The top is the bottom plus the stock height, so a locked block keeps its
                    ' height even if the profile rises above it.
                    Dim stockMaxY As Double = minY_st + stockH

                    '  points de la projection 2D au sol & 3D (avec hauteur Wing_Length)
                    Dim p2D_1 = Projector(New Point3D(stockMinX, stockMinY, 0), 0)
                    Dim p2D_2 = Projector(New Point3D(stockMaxX, stockMinY, 0), 0)
                    Dim p2D_3 = Projector(New Point3D(stockMaxX, stockMaxY, 0), 0)
                    Dim p2D_4 = Projector(New Point3D(stockMinX, stockMaxY, 0), 0)

                    ' The same rectangle, lifted by wingLength, forms the far face, and the four
                    ' lines below join the matching corners into a box.
                    Dim p3D_1 = Projector(New Point3D(stockMinX, stockMinY, 0), wingLength)
                    Dim p3D_2 = Projector(New Point3D(stockMaxX, stockMinY, 0), wingLength)
                    Dim p3D_3 = Projector(New Point3D(stockMaxX, stockMaxY, 0), wingLength)
                    Dim p3D_4 = Projector(New Point3D(stockMinX, stockMaxY, 0), wingLength)

                    ' Dessin de la boite 2D et 3D
                    g.DrawPolygon(penStock, New PointF() {p2D_1, p2D_2, p2D_3, p2D_4})
                    g.DrawPolygon(penStock, New PointF() {p3D_1, p3D_2, p3D_3, p3D_4})
                    g.DrawLine(penStock, p2D_1, p3D_1)
                    g.DrawLine(penStock, p2D_2, p3D_2)
                    g.DrawLine(penStock, p2D_3, p3D_3)
                    g.DrawLine(penStock, p2D_4, p3D_4)
                End If

                ' ==========================================
                ' 1. DESSIN DE L'AILE : PROFIL AVANT
                ' ==========================================
                ' On dessine les poutres de tension uniquement si l'aile existe vraiment
                If hasRoot Then
                    If hasTip Then
                        ' Every tenth index pairs a root point with the tip point of the same
                        ' index, up to the shorter list. This gives the ruled-surface lines
                        ' without clutter.
                        For i As Integer = 0 To Math.Min(rootExtrados.Count, tipExtrados.Count) - 1 Step 10
                            g.DrawLine(penTension, Projector(rootExtrados(i), 0), Projector(tipExtrados(i), wingLength))
                        Next

                        If tipExtrados.Count > 1 Then g.DrawLines(penTip, tipExtrados.Select(Function(p) Projector(p, wingLength)).ToArray())
                        If hasTipInt AndAlso tipIntrados.Count > 1 Then g.DrawLines(penTip, tipIntrados.Select(Function(p) Projector(p, wingLength)).ToArray())
                    End If
                End If

                ' The root profile is drawn at depth 0 in red. DrawLines needs at least two
                ' points, hence the count checks.
                If rootExtrados.Count > 1 Then g.DrawLines(penRoot, rootExtrados.Select(Function(p) Projector(p, 0)).ToArray())
                If hasRootInt AndAlso rootIntrados.Count > 1 Then g.DrawLines(penRoot, rootIntrados.Select(Function(p) Projector(p, 0)).ToArray())

                If hasPath Then
                    Dim screenPts = pathRoot.Select(Function(p) Projector(p, 0)).ToArray()
                    If screenPts.Length > 1 Then g.DrawLines(penPtG, screenPts)
                    If hasTip Then
                        ' The tip path is drawn at the wing length, so the root and tip paths
                        ' bound the cut in the preview.
                        Dim tipPts = pathTip.Select(Function(p) Projector(p, wingLength)).ToArray()
                        If tipPts.Length > 1 Then g.DrawLines(penPtG, tipPts)
                    End If
                End If

                If hasGcodePaths Then
                    ' The G-code paths are placed at the wire ends zG and zD, not at the wing
                    ' faces, so the overhang from the wire length is visible.
                    Dim pathGPts = gcodePathG.Select(Function(p) Projector(p, zG)).ToArray()
                    Dim pathDPts = gcodePathD.Select(Function(p) Projector(p, zD)).ToArray()
                    If pathGPts.Length > 1 Then g.DrawLines(penG, pathGPts)
                    If pathDPts.Length > 1 Then g.DrawLines(penG, pathDPts)
                End If

                ' Tracé du point de coupe ou curseur
                Dim slicerIndex As Integer = TrackBar1.Value
                Dim showCur As Boolean = False
                Dim cRoot As PointF = Nothing
                Dim cTip As PointF = Nothing

                If hasGcodePaths Then
                    Dim idxG = Math.Min(slicerIndex, gcodePathG.Count - 1)
                    Dim idxD = Math.Min(slicerIndex, gcodePathD.Count - 1)
                    If idxG >= 0 AndAlso idxD >= 0 Then
                        cRoot = Projector(gcodePathG(idxG), zG)
                        cTip = Projector(gcodePathD(idxD), zD)
                        showCur = True
                    End If
                ElseIf hasPath Then
                    Dim idxR = Math.Min(slicerIndex, pathRoot.Count - 1)
                    Dim idxT = Math.Min(slicerIndex, pathTip.Count - 1)
                    ' The computed-path cursor needs a tip path, because the cursor joins a root
                    ' point to a tip point.
                    If hasTip AndAlso idxR >= 0 AndAlso idxT >= 0 Then
                        cRoot = Projector(pathRoot(idxR), 0)
                        cTip = Projector(pathTip(idxT), wingLength)
                        showCur = True
                    End If
                End If

                If showCur Then
                    ' Draws the wire at the slider position, with a 6 px dot centred on each end.
                    g.DrawLine(penTail, cRoot, cTip)
                    g.FillEllipse(Brushes.Yellow, cRoot.X - 3, cRoot.Y - 3, 6, 6)
                    g.FillEllipse(Brushes.Yellow, cTip.X - 3, cTip.Y - 3, 6, 6)
                End If

            End Using
        End Using

        ' The old bitmap is disposed before the swap so each redraw does not leak a GDI image.
        ' Refresh repaints at once so dragging looks smooth.
        If picVisu3d.Image IsNot Nothing Then picVisu3d.Image.Dispose()
        picVisu3d.Image = bmp
        picVisu3d.Refresh()
    End Sub

    Private Sub picVisu3d_Paint(sender As Object, e As PaintEventArgs) Handles picVisu3d.Paint
        ' The Paint handler draws only when no image exists yet. After that, Draw3DView has set
        ' Image, so this does not loop.
        If picVisu3d.Image Is Nothing AndAlso rootPoints.Count > 0 Then Draw3DView()
    End Sub

    Private Sub importProfiles_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        AddHandler picVisu3d.MouseEnter, AddressOf FocusPreview

        ' The first two items of the G-code option list start checked.
        clistGcode.SetItemChecked(0, True)
        clistGcode.SetItemChecked(1, True)

        AddHandler Open.Click, AddressOf OpenProject
        AddHandler SAVE.Click, AddressOf SaveProject
        InitInteractivity()
    End Sub
    Private Sub picVisu3d_MouseWheel(sender As Object, e As MouseEventArgs) Handles picVisu3d.MouseWheel
        ' Each wheel event zooms by a fixed 10% in or out. Only the sign of Delta is used, not its
        ' size.
        If e.Delta > 0 Then zoom3D *= 1.1 Else zoom3D /= 1.1
        Draw3DView()
    End Sub

    Private Sub picVisu3d_MouseMove(sender As Object, e As MouseEventArgs) Handles picVisu3d.MouseMove
        If isDragging Then
            ' Pixel deltas build up in offset3D, which Draw3DView adds to the bitmap centre.
            offset3D.X += e.X - lastMousePos.X
            offset3D.Y += e.Y - lastMousePos.Y
            lastMousePos = e.Location
            Draw3DView()
        End If
    End Sub
    ''' <summary>
    ''' Interpolation is by cumulative XY distance, and interpolated points get Z=0. For
    ''' (0,0),(10,0),(10,10) with 5 targets, the total is 20 and the step is 5, which gives
    ''' (0,0),(5,0),(10,0),(10,5),(10,10).
    ''' </summary>
    Private Function ResamplePath(ByVal source As List(Of Point3D), ByVal targetCount As Integer) As List(Of Point3D)
        If targetCount <= 0 Then Return New List(Of Point3D)()
        ' A single target is the source's last point.
        If targetCount = 1 AndAlso source IsNot Nothing AndAlso source.Count > 0 Then Return New List(Of Point3D) From {source.Last()}

        ' A missing or empty source still yields targetCount points, all at the origin, so callers
        ' can pair indexes across lists.
        If source Is Nothing OrElse source.Count < 1 Then
            Dim emptyPath = New List(Of Point3D)()
            For i = 0 To targetCount - 1
                emptyPath.Add(New Point3D(0, 0, 0))
            Next
            Return emptyPath
        End If

        Dim newTarget As New List(Of Point3D)()
        ' cumDist(k) holds the path length from the first point to point k, so it has one entry
        ' per source point.
        Dim cumDist As New List(Of Double) From {0.0}
        Dim totalDist As Double = 0.0

        For i = 0 To source.Count - 2
            totalDist += Math.Sqrt(Math.Pow(source(i + 1).X - source(i).X, 2) + Math.Pow(source(i + 1).Y - source(i).Y, 2))
            cumDist.Add(totalDist)
        Next

        ' A one-point source has no length to spread targets over, so every target is that point.
        For i = 0 To targetCount - 1
            If i = 0 Then
                newTarget.Add(source.First())
            ElseIf i = targetCount - 1 OrElse source.Count = 1 Then
                newTarget.Add(source.Last())
            Else
                Dim targetD As Double = i * totalDist / (targetCount - 1)
                Dim idx As Integer = 0
                ' The scan stops at the last segment (idx at most Count−2), so idx+1 is always a
                ' valid index. A target equal to a joint stays on the earlier segment with t=1.
                While idx < cumDist.Count - 2 AndAlso cumDist(idx + 1) < targetD
                    idx += 1
                End While
                Dim segLen As Double = cumDist(idx + 1) - cumDist(idx)
                Dim t As Double = 0
                ' A zero-length segment from a repeated point would divide by zero, so t stays 0
                ' and the segment's first point is used.
                If segLen > 0.0000001 Then t = (targetD - cumDist(idx)) / segLen
                Dim p1 = source(idx)
                Dim p2 = source(idx + 1)
                newTarget.Add(New Point3D(p1.X + t * (p2.X - p1.X), p1.Y + t * (p2.Y - p1.Y), 0))
            End If
        Next

        ' The loop already yields exactly targetCount points. The trim and padding only guard that
        ' length.
        If newTarget.Count > targetCount Then Return newTarget.Take(targetCount).ToList()
        While newTarget.Count < targetCount
            newTarget.Add(source.Last())
        End While

        Return newTarget
    End Function
End Class
