' ComputeGeometryOLD rebuilds the root and tip profile geometry from the stored original outlines
' and DXF data, then turns it into the pair of G-code paths and the preview state of the form. It
' runs in one pass. It copies and normalizes each outline, rotates the tip by the washout angle,
' applies kerf offsets, and splits each outline into extrados and intrados. It then kerf-adjusts
' and resamples the cutouts, and collects and orders sync anchors so root and tip are resampled in
' step. Last, it shifts everything onto the stock and generates the segmented paths. On a full run
' it rebuilds the shared profile, cutout, sync and path fields from the *Original lists. Any point
' taken from DXF data or raw cutouts must get the same offsets and tip rotation as the profiles
' before it is compared with them.
Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form

    Private Sub ComputeGeometryOLD()

        ' --- 1. DATA COLLECTION ---
        Dim syncAnchorsRootExtOriginal As New List(Of Point3D)
        ' The four anchor lists start empty and are filled only when both profiles exist, so with
        ' a single profile they are stored in the sync fields empty.
        Dim syncAnchorsTipExtOriginal As New List(Of Point3D)
        Dim syncAnchorsRootIntOriginal As New List(Of Point3D)
        Dim syncAnchorsTipIntOriginal As New List(Of Point3D)

        ' Only when both outlines are empty does it clear the preview and return; with one outline
        ' it still runs and leaves the other side's halves empty.
        If rootPointsOriginal.Count = 0 AndAlso tipPointsOriginal.Count = 0 Then
            picProfiles.Image = Nothing : Exit Sub
        End If

        ' Validation comes before any shared field is cleared, so a failed check returns with the
        ' previous geometry and paths untouched.
        If Not ValidateSyncPoints() Then Exit Sub

        Dim bSweep = GetSafeDouble(txtBackSweep.Text)
        Dim dihedral = GetSafeDouble(txtDihedral.Text)
        Dim stockM = GetSafeDouble(txtStockRLMargin.Text)
        Dim bottomM = GetSafeDouble(txtBottomMargin.Text)
        Dim lKerf = GetSafeDouble(txtLeftkerf.Text)
        Dim rKerf = GetSafeDouble(txtRightkerf.Text)

        ' Each point is copied into a new Point3D, so normalization, rotation and kerf below never
        ' alter the *Original lists that the next call starts from again.
        rootPoints = rootPointsOriginal.Select(Function(p) New Point3D(p.X, p.Y, p.Z)).ToList()
        tipPoints = tipPointsOriginal.Select(Function(p) New Point3D(p.X, p.Y, p.Z)).ToList()
        ' The raw cutouts stay in the imported frame until section 6, which is why the root
        ' offsets and the tip offsets and rotation are applied to them by hand later.
        Dim rawCutoutsRoot = rootCutoutsOriginal.Select(Function(c) c.Select(Function(p) New Point3D(p.X, p.Y, p.Z)).ToList()).ToList()
        Dim rawCutoutsRootExt = rootCutoutsExtradosOriginal.Select(Function(c) c.Select(Function(p) New Point3D(p.X, p.Y, p.Z)).ToList()).ToList()
        Dim rawCutoutsTip = tipCutoutsOriginal.Select(Function(c) c.Select(Function(p) New Point3D(p.X, p.Y, p.Z)).ToList()).ToList()
        Dim rawCutoutsTipExt = tipCutoutsExtradosOriginal.Select(Function(c) c.Select(Function(p) New Point3D(p.X, p.Y, p.Z)).ToList()).ToList()
        rootExtrados.Clear() : rootIntrados.Clear()
        tipExtrados.Clear() : tipIntrados.Clear()
        pathRoot.Clear() : pathTip.Clear()

        Dim rOffX As Double = 0, rOffY As Double = 0
        Dim tOffX As Double = 0, tOffY As Double = 0
        If rootPoints.Count > 0 Then
            ' The return value is shown as the chord with one decimal. The offsets left in
            ' rOffX/rOffY are subtracted later from DXF sync points and cutouts to bring them into
            ' this same frame.
            txtRootChord.Text = NormalizeToBA(rootPoints, rOffX, rOffY).ToString("F1")
        End If
        If tipPoints.Count > 0 Then
            txtTipChord.Text = NormalizeToBA(tipPoints, tOffX, tOffY).ToString("F1")
        End If

        Dim tWashout As Double = GetSafeDouble(txtTipWashout.Text)
        ' Example: washout 3 with an original angle of 0 gives -3°, so tRad ≈ -0.0524 and the
        ' point (100, 0) becomes about (99.86, 5.23).
        Dim displayAngle = -tWashout + _originalTipAngle
        Dim tRad As Double = displayAngle * (Math.PI / 180.0)
        ' Angles within 0.001° are treated as zero and tRad is forced to 0, so every later
        ' tip-frame transform reduces to subtracting tOffX and tOffY.
        If Math.Abs(displayAngle) > 0.001 AndAlso tipPoints.Count > 0 Then
            For i As Integer = 0 To tipPoints.Count - 1
                Dim tx = tipPoints(i).X, ty = tipPoints(i).Y
                tipPoints(i) = New Point3D(tx * Math.Cos(tRad) + ty * Math.Sin(tRad), -tx * Math.Sin(tRad) + ty * Math.Cos(tRad), tipPoints(i).Z)
            Next
        Else
            tRad = 0
        End If

        ' The left kerf offsets the root and the right kerf offsets the tip; a zero or negative
        ' kerf skips the offset.
        If lKerf > 0 AndAlso rootPoints.Count > 0 Then rootPoints = ApplyMinkowskiOffset(rootPoints, lKerf)
        If rKerf > 0 AndAlso tipPoints.Count > 0 Then tipPoints = ApplyMinkowskiOffset(tipPoints, rKerf)

        ' From here on all steps work on these halves, which were cleared above so nothing from an
        ' earlier call remains.
        If rootPoints.Count > 0 Then ProcessAndSplit(rootPoints, rootExtrados, rootIntrados)
        If tipPoints.Count > 0 Then ProcessAndSplit(tipPoints, tipExtrados, tipIntrados)

        ' --- CUTOUT KERF ADJUSTMENT ---
        Dim periOrigRoot = GetPerimeter(rootPointsOriginal)
        Dim periOrigTip = GetPerimeter(tipPointsOriginal)
        Dim perimeterRatio As Double = If(periOrigRoot > 0, periOrigTip / periOrigRoot, 1.0)

        Dim deltaKerf As Double = 0
        ' deltaKerf makes the kerf linear in perimeter. Example: lKerf 1, rKerf 1.5 and perimeters
        ' root 200, tip 100 give ratio 0.5 and deltaKerf -1. A cutout pair of 40/20 then gets kerf
        ' 1 at the root and 1.5 at the tip. A ratio near 1 leaves deltaKerf 0, so both sides get
        ' lKerf.
        If Math.Abs(1 - perimeterRatio) > 0.0001 Then deltaKerf = (rKerf - lKerf) / (perimeterRatio - 1)

        ' Only pairs up to the shorter list are processed; extra cutouts on the longer side keep
        ' no kerf, order or resampling.
        Dim countL = Math.Min(rawCutoutsRoot.Count, rawCutoutsTip.Count)
        For i As Integer = 0 To countL - 1
            Dim pRL As Double = GetPerimeter(rawCutoutsRoot(i))
            Dim pTL As Double = GetPerimeter(rawCutoutsTip(i))
            Dim periL As Double = Math.Max(pRL, pTL)

            ' If both perimeters are zero, pRL/periL is 0/0, which is NaN; NaN > 0 is false, so no
            ' kerf is applied to that pair.
            Dim kRootL As Double = lKerf + deltaKerf * (pRL / periL - 1)
            Dim kTipL As Double = lKerf + deltaKerf * (pTL / periL - 1)

            If kRootL > 0 Then rawCutoutsRoot(i) = ApplyKerfToCutout(rawCutoutsRoot(i), kRootL)
            If kTipL > 0 Then rawCutoutsTip(i) = ApplyKerfToCutout(rawCutoutsTip(i), kTipL)
            ' Reordering comes before resampling, so the fixed-count samples of root and tip both
            ' begin at the point ReorderToXMax chooses.
            rawCutoutsRoot(i) = ReorderToXMax(rawCutoutsRoot(i))
            rawCutoutsTip(i) = ReorderToXMax(rawCutoutsTip(i))

            ' Root and tip share one count, at least 20. Example: periL 75 with GcodeSampling 0.5
            ' gives 150 points on each side, so points pair index by index.
            Dim nL As Integer = Math.Max(20, CInt(Math.Ceiling(periL / GcodeSampling)))
            rawCutoutsRoot(i) = ResampleToFixedCount(rawCutoutsRoot(i), nL)
            rawCutoutsTip(i) = ResampleToFixedCount(rawCutoutsTip(i), nL)
        Next

        ' This repeats the same kerf, reorder and resampling steps for the extrados-side cutout
        ' pairs.
        Dim countLE = Math.Min(rawCutoutsRootExt.Count, rawCutoutsTipExt.Count)
        For i As Integer = 0 To countLE - 1
            Dim pRL As Double = GetPerimeter(rawCutoutsRootExt(i))
            Dim pTL As Double = GetPerimeter(rawCutoutsTipExt(i))
            Dim periL As Double = Math.Max(pRL, pTL)

            Dim kRootL As Double = lKerf + deltaKerf * (pRL / periL - 1)
            Dim kTipL As Double = lKerf + deltaKerf * (pTL / periL - 1)

            If kRootL > 0 Then rawCutoutsRootExt(i) = ApplyKerfToCutout(rawCutoutsRootExt(i), kRootL)
            If kTipL > 0 Then rawCutoutsTipExt(i) = ApplyKerfToCutout(rawCutoutsTipExt(i), kTipL)
            rawCutoutsRootExt(i) = ReorderToXMax(rawCutoutsRootExt(i))
            rawCutoutsTipExt(i) = ReorderToXMax(rawCutoutsTipExt(i))

            Dim nL As Integer = Math.Max(20, CInt(Math.Ceiling(periL / GcodeSampling)))
            rawCutoutsRootExt(i) = ResampleToFixedCount(rawCutoutsRootExt(i), nL)
            rawCutoutsTipExt(i) = ResampleToFixedCount(rawCutoutsTipExt(i), nL)
        Next

        ' --- 5. POINTS DE SYNCHRONISATION || SYNCHRONISATION DES DEUX PROFILS ---
        If rootPoints.Count > 0 AndAlso tipPoints.Count > 0 Then
            ' 5.1 Extraction des points de synchronisation dans les DxfData (Jalons)
            If rootDxfData IsNot Nothing Then
                ' Root DXF sync points only need the normalization shift to land in the root
                ' profile's frame.
                syncAnchorsRootExtOriginal = rootDxfData.SyncPointsExtrados.Select(Function(p) New Point3D(p.X - rOffX, p.Y - rOffY, 0)).ToList()
                syncAnchorsRootIntOriginal = rootDxfData.SyncPointsIntrados.Select(Function(p) New Point3D(p.X - rOffX, p.Y - rOffY, 0)).ToList()
            End If
            If tipDxfData IsNot Nothing Then
                ' Tip DXF sync points get the same shift and rotation as the tip outline, so they
                ' lie on the rotated tip halves.
                syncAnchorsTipExtOriginal = tipDxfData.SyncPointsExtrados.Select(Function(p) New Point3D((p.X - tOffX) * Math.Cos(tRad) + (p.Y - tOffY) * Math.Sin(tRad), -(p.X - tOffX) * Math.Sin(tRad) + (p.Y - tOffY) * Math.Cos(tRad), 0)).ToList()
                syncAnchorsTipIntOriginal = tipDxfData.SyncPointsIntrados.Select(Function(p) New Point3D((p.X - tOffX) * Math.Cos(tRad) + (p.Y - tOffY) * Math.Sin(tRad), -(p.X - tOffX) * Math.Sin(tRad) + (p.Y - tOffY) * Math.Cos(tRad), 0)).ToList()
            End If

            ' 5.2 Points forcés : Bord de fuite et Bord d'attaque (pour alignement vertical)
            syncAnchorsRootExtOriginal.Add(rootExtrados.First())
            ' With the First() added above, each anchor list holds both end points of its half, so
            ' resampling is pinned at both ends.
            syncAnchorsRootExtOriginal.Add(rootExtrados.Last())
            syncAnchorsTipExtOriginal.Add(tipExtrados.First())
            syncAnchorsTipExtOriginal.Add(tipExtrados.Last())

            syncAnchorsRootIntOriginal.Add(rootIntrados.First())
            syncAnchorsRootIntOriginal.Add(rootIntrados.Last())
            syncAnchorsTipIntOriginal.Add(tipIntrados.First())
            syncAnchorsTipIntOriginal.Add(tipIntrados.Last())

            ' --- FORCED SPINE PROJECTION ---
            Dim hasTop As Boolean = False, hasBottom As Boolean = False, hasCutouts As Boolean = False
            ' Checked items are matched by lower-case substrings in English or French labels;
            ' spine anchors are added only when top, bottom and cutouts are all checked.
            For Each itemStr In clistGcode.CheckedItems
                Dim s = itemStr.ToString().ToLower()
                If s.Contains("top") OrElse s.Contains("sup.") Then hasTop = True
                If s.Contains("bottom") OrElse s.Contains("inf.") Then hasBottom = True
                If s.Contains("cutout") OrElse s.Contains("découpes") Then hasCutouts = True
            Next

            ' projectSpine finds the first segment whose X range contains targetX. It inserts the
            ' interpolated point into the profile and adds the same point to syncList, so the
            ' anchor lies exactly on a profile vertex. Example: segment (10,2)-(20,4) with targetX
            ' 15 inserts (15,3).
            Dim projectSpine = Sub(profile As List(Of Point3D), syncList As List(Of Point3D), targetX As Double)
                                   If profile.Count < 2 Then Exit Sub
                                   For i As Integer = 0 To profile.Count - 2
                                       Dim pStart = profile(i), pEnd = profile(i + 1)
                                       If (targetX >= pStart.X AndAlso targetX <= pEnd.X) OrElse (targetX >= pEnd.X AndAlso targetX <= pStart.X) Then
                                           Dim dx = pEnd.X - pStart.X
                                           ' On a near-vertical segment, interpolation would
                                           ' divide by nearly zero, so a copy of pStart is
                                           ' inserted instead.
                                           Dim newPt As Point3D = If(Math.Abs(dx) < 0.000001, pStart, New Point3D(targetX, pStart.Y + (targetX - pStart.X) / dx * (pEnd.Y - pStart.Y), 0))
                                           profile.Insert(i + 1, newPt) : syncList.Add(newPt) : Exit Sub
                                       End If
                                   Next
                                   ' When no segment spans targetX, nothing is inserted and the
                                   ' existing point nearest in X becomes the anchor.
                                   syncList.Add(profile.OrderBy(Function(p) Math.Abs(p.X - targetX)).First())
                               End Sub

            ' --- Spine root top --- if top sup is checked
            If hasTop Then
                ' --- Spine root bottom ---
                If hasBottom Then

                    ' --- Spine Cut out ---
                    If hasCutouts Then
                        ' A pair with an empty side adds no anchor, so root and tip lists stay
                        ' paired. Any other exception here keeps the spine anchors already added
                        ' and moves on to the sort and resampling.
                        Try
                            For i As Integer = 0 To Math.Min(rawCutoutsRoot.Count, rawCutoutsTip.Count) - 1
                                If rawCutoutsRoot(i).Count = 0 OrElse rawCutoutsTip(i).Count = 0 Then Continue For
                                ' --- ROOT ---
                                Dim co = rawCutoutsRoot(i)
                                ' The lowest point of an intrados cutout is its spine point; it is
                                ' still in the raw frame, hence the subtraction of rOffX.
                                Dim vRoot = co.OrderBy(Function(p) p.Y).First()
                                projectSpine(rootIntrados, syncAnchorsRootIntOriginal, vRoot.X - rOffX)
                                Dim xR = co.Min(Function(p) p.X)
                                Dim xRE = co.Max(Function(p) p.X)
                                ' ratio is the spine's relative position across the root cutout's
                                ' X extent. Example: extent 50–70 with vRoot.X 55 gives 0.25. A
                                ' zero-width cutout uses 0.5.
                                Dim ratio = If(xRE > xR, (vRoot.X - xR) / (xRE - xR), 0.5)

                                ' --- TIP ---
                                Dim coT = rawCutoutsTip(i)
                                ' The root ratio is applied to the tip cutout's X extent. Example:
                                ' 40–52 with ratio 0.25 gives xTarget 43, which is then moved
                                ' through the X part of the tip transform.
                                Dim rExT = coT.Min(Function(p) p.X)
                                Dim rExTE = coT.Max(Function(p) p.X)
                                ' On interpole le long de l'AXE (X local) du profil lisse
                                Dim xTarget = rExT + ratio * (rExTE - rExT)

                                ' Au point standard (base avant Washout)
                                projectSpine(tipIntrados, syncAnchorsTipIntOriginal, (xTarget - tOffX) * Math.Cos(tRad) + (vRoot.Y - tOffY) * Math.Sin(tRad))
                            Next

                            For i As Integer = 0 To Math.Min(rawCutoutsRootExt.Count, rawCutoutsTipExt.Count) - 1
                                If rawCutoutsRootExt(i).Count = 0 OrElse rawCutoutsTipExt(i).Count = 0 Then Continue For
                                ' --- ROOT ---
                                Dim co = rawCutoutsRootExt(i)
                                ' On the extrados side the spine point is the highest point of the
                                ' cutout rather than the lowest.
                                Dim vRoot As Point3D = co.OrderByDescending(Function(p) p.Y).First()
                                projectSpine(rootExtrados, syncAnchorsRootExtOriginal, vRoot.X - rOffX)
                                Dim xR As Double = co.Min(Function(p) p.X)
                                Dim xRE As Double = co.Max(Function(p) p.X)
                                Dim ratio = If(xRE > xR, (vRoot.X - xR) / (xRE - xR), 0.5)

                                ' --- TIP ---
                                Dim coT = rawCutoutsTipExt(i)
                                Dim rExT = coT.Min(Function(p) p.X)
                                Dim rExTE = coT.Max(Function(p) p.X)
                                ' Ratio 2D conservé (on cherche le X d'alignement sur la tige au bord d'attaque)
                                Dim xTarget = rExT + ratio * (rExTE - rExT)

                                ' Au point standard (base avant Washout)
                                projectSpine(tipExtrados, syncAnchorsTipExtOriginal, (xTarget - tOffX) * Math.Cos(tRad) + (vRoot.Y - tOffY) * Math.Sin(tRad))
                            Next
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If

            ' -------------------------------------------- fin traitement / SYNCHRONISATION DES DEUX PROFILS

            Dim FindIdx = Function(profile As List(Of Point3D), jalon As Point3D) FindClosestIndex(profile, jalon, 0)
            ' Anchors from DXF, end points and spine projection were appended in no particular
            ' order. Sorting them by their nearest index along each half puts root and tip lists
            ' into profile order before resampling.
            syncAnchorsRootExtOriginal = syncAnchorsRootExtOriginal.OrderBy(Function(p) FindIdx(rootExtrados, p)).ToList()
            syncAnchorsTipExtOriginal = syncAnchorsTipExtOriginal.OrderBy(Function(p) FindIdx(tipExtrados, p)).ToList()

            syncAnchorsRootIntOriginal = syncAnchorsRootIntOriginal.OrderBy(Function(p) FindIdx(rootIntrados, p)).ToList()
            syncAnchorsTipIntOriginal = syncAnchorsTipIntOriginal.OrderBy(Function(p) FindIdx(tipIntrados, p)).ToList()

            ' 5.5 Resampling synchronisé (Logique Rub-in / Rub-out)
            ResampleSynchronized(rootExtrados, tipExtrados, syncAnchorsRootExtOriginal, syncAnchorsTipExtOriginal, GcodeSampling)
            ' Extrados and intrados are resampled in separate calls, each with its root and tip
            ' halves and their ordered anchor lists.
            ResampleSynchronized(rootIntrados, tipIntrados, syncAnchorsRootIntOriginal, syncAnchorsTipIntOriginal, GcodeSampling)
        End If

        ' These fields are assigned on every call, empty with one profile, so markers from an
        ' earlier call are not offset again.
        syncRootExt = syncAnchorsRootExtOriginal
        syncRootInt = syncAnchorsRootIntOriginal
        syncTipExt = syncAnchorsTipExtOriginal
        syncTipInt = syncAnchorsTipIntOriginal

        ' --- 6. RÉ-ÉCHANTILLONNAGE DES DÉCOUPES  ---
        rootCutouts.Clear() : tipCutouts.Clear() : rootCutoutsExtrados.Clear() : tipCutoutsExtrados.Clear()
        ' Each flag checks the intrados-side and extrados-side raw cutout lists of one side.
        Dim hasRootCutouts = rawCutoutsRoot.Count > 0 OrElse rawCutoutsRootExt.Count > 0
        Dim hasTipCutouts = rawCutoutsTip.Count > 0 OrElse rawCutoutsTipExt.Count > 0

        ' With cutouts on both sides, only pairs up to the shorter list are kept, and unpaired
        ' cutouts are dropped from the output.
        If hasRootCutouts AndAlso hasTipCutouts Then
            Dim syncCount = Math.Min(rawCutoutsRoot.Count, rawCutoutsTip.Count)
            For i As Integer = 0 To syncCount - 1
                Dim rJalon = rawCutoutsRoot(i).Select(Function(p) New Point3D(p.X - rOffX, p.Y - rOffY, 0)).ToList()
                Dim tJalon = rawCutoutsTip(i).Select(Function(p) New Point3D((p.X - tOffX) * Math.Cos(tRad) + (p.Y - tOffY) * Math.Sin(tRad), -(p.X - tOffX) * Math.Sin(tRad) + (p.Y - tOffY) * Math.Cos(tRad), 0)).ToList()

                ' Both cutouts of a pair are converted to the profile frames and resampled to one
                ' shared count, at least 20, taken from the longer perimeter.
                rootCutouts.Add(ResampleToFixedCount(rJalon, Math.Max(20, CInt(Math.Ceiling(Math.Max(GetPerimeter(rJalon), GetPerimeter(tJalon)) / GcodeSampling)))))
                tipCutouts.Add(ResampleToFixedCount(tJalon, Math.Max(20, CInt(Math.Ceiling(Math.Max(GetPerimeter(rJalon), GetPerimeter(tJalon)) / GcodeSampling)))))
            Next

            Dim syncCountE = Math.Min(rawCutoutsRootExt.Count, rawCutoutsTipExt.Count)
            For i As Integer = 0 To syncCountE - 1
                Dim rJalonE = rawCutoutsRootExt(i).Select(Function(p) New Point3D(p.X - rOffX, p.Y - rOffY, 0)).ToList()
                Dim tJalonE = rawCutoutsTipExt(i).Select(Function(p) New Point3D((p.X - tOffX) * Math.Cos(tRad) + (p.Y - tOffY) * Math.Sin(tRad), -(p.X - tOffX) * Math.Sin(tRad) + (p.Y - tOffY) * Math.Cos(tRad), 0)).ToList()

                rootCutoutsExtrados.Add(ResampleToFixedCount(rJalonE, Math.Max(20, CInt(Math.Ceiling(Math.Max(GetPerimeter(rJalonE), GetPerimeter(tJalonE)) / GcodeSampling)))))
                tipCutoutsExtrados.Add(ResampleToFixedCount(tJalonE, Math.Max(20, CInt(Math.Ceiling(Math.Max(GetPerimeter(rJalonE), GetPerimeter(tJalonE)) / GcodeSampling)))))
            Next
        Else
            ' With cutouts on one side only, all of them are converted to that side's frame
            ' without resampling.
            If hasRootCutouts Then
                For Each c In rawCutoutsRoot
                    rootCutouts.Add(c.Select(Function(p) New Point3D(p.X - rOffX, p.Y - rOffY, 0)).ToList())
                Next
                For Each c In rawCutoutsRootExt
                    rootCutoutsExtrados.Add(c.Select(Function(p) New Point3D(p.X - rOffX, p.Y - rOffY, 0)).ToList())
                Next
            End If
            If hasTipCutouts Then
                For Each c In rawCutoutsTip
                    tipCutouts.Add(c.Select(Function(p) New Point3D((p.X - tOffX) * Math.Cos(tRad) + (p.Y - tOffY) * Math.Sin(tRad), -(p.X - tOffX) * Math.Sin(tRad) + (p.Y - tOffY) * Math.Cos(tRad), 0)).ToList())
                Next
                For Each c In rawCutoutsTipExt
                    tipCutoutsExtrados.Add(c.Select(Function(p) New Point3D((p.X - tOffX) * Math.Cos(tRad) + (p.Y - tOffY) * Math.Sin(tRad), -(p.X - tOffX) * Math.Sin(tRad) + (p.Y - tOffY) * Math.Cos(tRad), 0)).ToList())
                Next
            End If
        End If

        ' --- 7. RECALAGE VERTICAL (WRAP WITH STOCK MARGIN) ---

        Dim syMin As Double = Double.MaxValue, syTipMin As Double = Double.MaxValue
        ' Double.MaxValue marks a side with no points; it is replaced by 0 when shiftY is
        ' computed.
        If rootExtrados.Count > 0 Then syMin = Math.Min(syMin, rootExtrados.Min(Function(p) p.Y))
        If rootIntrados.Count > 0 Then syMin = Math.Min(syMin, rootIntrados.Min(Function(p) p.Y))

        ' shiftY brings the lowest point onto bottomM. Example: root minimum -8, tip minimum -5
        ' and bottomM 10 give shiftY 18. The tip then also gets the dihedral on top of it.
        If tipExtrados.Count > 0 Then syTipMin = Math.Min(syTipMin, tipExtrados.Min(Function(p) p.Y))
        If tipIntrados.Count > 0 Then syTipMin = Math.Min(syTipMin, tipIntrados.Min(Function(p) p.Y))


        ' Determine the global shift based on all profiles
        Dim shiftY As Double = bottomM - Math.Min(If(syMin = Double.MaxValue, 0, syMin), If(syTipMin = Double.MaxValue, 0, syTipMin))

        ' --- APPLICATION OF OFFSETS TO PROFILES ---
        OffsetPoints(rootExtrados, stockM, shiftY)
        ' The root parts move by the stock margin and shiftY; the tip parts below add the back
        ' sweep and the dihedral.
        OffsetPoints(rootIntrados, stockM, shiftY)
        OffsetCutoutsList(rootCutouts, stockM, shiftY)
        OffsetCutoutsList(rootCutoutsExtrados, stockM, shiftY)

        OffsetPoints(tipExtrados, stockM + bSweep, shiftY + dihedral)
        OffsetPoints(tipIntrados, stockM + bSweep, shiftY + dihedral)
        OffsetCutoutsList(tipCutouts, stockM + bSweep, shiftY + dihedral)
        OffsetCutoutsList(tipCutoutsExtrados, stockM + bSweep, shiftY + dihedral)

        ' The sync markers get the same offsets as their profiles so the preview draws them on the
        ' curves.
        OffsetPoints(syncRootExt, stockM, shiftY)
        OffsetPoints(syncRootInt, stockM, shiftY)
        OffsetPoints(syncTipExt, stockM + bSweep, shiftY + dihedral)
        OffsetPoints(syncTipInt, stockM + bSweep, shiftY + dihedral)

        ' --- SEGMENTED G-CODE PATH GENERATION ---
        pathRoot.Clear() : pathTip.Clear()

        ' By default the first pass cuts the extrados with its cutouts and the second cuts the
        ' intrados with the cutouts from the intrados-side lists.
        Dim srcRootOut = rootExtrados, srcTipOut = tipExtrados
        Dim srcRootIn = rootIntrados, srcTipIn = tipIntrados
        Dim srcCutRootOut = rootCutoutsExtrados, srcCutTipOut = tipCutoutsExtrados
        Dim srcCutRootIn = rootCutouts, srcCutTipIn = tipCutouts

        ' alternative flipx/y
        If isFlippedY Then
            ' A vertical flip swaps which half and which cutout lists feed each pass, before the
            ' coordinates themselves are flipped below.
            srcRootOut = rootIntrados : srcTipOut = tipIntrados
            srcRootIn = rootExtrados : srcTipIn = tipExtrados
            srcCutRootOut = rootCutouts : srcCutTipOut = tipCutouts
            srcCutRootIn = rootCutoutsExtrados : srcCutTipIn = tipCutoutsExtrados
        End If

        Try
            ' DECOUPE EXTRADOS (OUT)
            Dim hasSelection As Boolean = clistGcode.CheckedIndices.Count > 0
            ' With nothing checked both passes run; otherwise item 0 enables the extrados pass and
            ' item 1 the intrados pass.
            If Not hasSelection OrElse clistGcode.GetItemChecked(0) Then
                ' Both passes append to the same pathRoot and pathTip, so the first pass always
                ' comes first. Its cutouts are taken in ascending X of their first point, and the
                ' second pass uses descending X.
                GenerateSegmentedPath(srcRootOut, srcTipOut, srcCutRootOut.OrderBy(Function(c) c(0).X).ToList(), srcCutTipOut.OrderBy(Function(c) c(0).X).ToList(), pathRoot, pathTip, True)
            End If

            ' DECOUPE INTRADOS (IN)
            If Not hasSelection OrElse clistGcode.GetItemChecked(1) Then
                GenerateSegmentedPath(srcRootIn, srcTipIn, srcCutRootIn.OrderByDescending(Function(c) c(0).X).ToList(), srcCutTipIn.OrderByDescending(Function(c) c(0).X).ToList(), pathRoot, pathTip, False)
            End If
        Catch ex As Exception

            ' Any exception from either pass is reported with this kerf message, and whatever the
            ' first pass already appended stays in the paths.
            MessageBox.Show(My.Resources.Resource.kerfTooBigForCutout, My.Resources.Resource.SynchronisationPb, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Paths, profile halves, sync markers and cutouts are all flipped with the same stock
        ' width and height, so the preview matches the generated path.
        If isFlippedX OrElse isFlippedY Then
            Dim sw = GetSafeDouble(txtStockWidth.Text)
            Dim sh = GetSafeDouble(txtStockHeight.Text)
            ApplyGlobalFlip(pathRoot, isFlippedX, isFlippedY, sw, sh)
            ApplyGlobalFlip(pathTip, isFlippedX, isFlippedY, sw, sh)
            ApplyGlobalFlip(rootExtrados, isFlippedX, isFlippedY, sw, sh)
            ApplyGlobalFlip(rootIntrados, isFlippedX, isFlippedY, sw, sh)
            ApplyGlobalFlip(tipExtrados, isFlippedX, isFlippedY, sw, sh)
            ApplyGlobalFlip(tipIntrados, isFlippedX, isFlippedY, sw, sh)
            ApplyGlobalFlip(syncRootExt, isFlippedX, isFlippedY, sw, sh)
            ApplyGlobalFlip(syncRootInt, isFlippedX, isFlippedY, sw, sh)
            ApplyGlobalFlip(syncTipExt, isFlippedX, isFlippedY, sw, sh)
            ApplyGlobalFlip(syncTipInt, isFlippedX, isFlippedY, sw, sh)

            For Each c In rootCutouts
                ApplyGlobalFlip(c, isFlippedX, isFlippedY, sw, sh)
            Next
            For Each c In tipCutouts
                ApplyGlobalFlip(c, isFlippedX, isFlippedY, sw, sh)
            Next
            For Each c In rootCutoutsExtrados
                ApplyGlobalFlip(c, isFlippedX, isFlippedY, sw, sh)
            Next
            For Each c In tipCutoutsExtrados
                ApplyGlobalFlip(c, isFlippedX, isFlippedY, sw, sh)
            Next
        End If

        ' Synchronize the slider with the GCode path
        If pathRoot.Count > 0 Then
            ' The slider indexes points of pathRoot; with an empty path its range and enabled
            ' state are left as they were.
            TrackBar1.Maximum = pathRoot.Count - 1 ' Set maximum to last point index
            TrackBar1.Enabled = True ' Enable the slider now that G-code is ready
        End If

        UpdateStockSizeDisplay()

        ' The span used for the 3D view is never below 500, whatever the entered wing length.
        wingSpan = Math.Max(500, GetSafeDouble(txtWingLength.Text))
        RefreshPaths()
        Draw3DView()

    End Sub
End Class
