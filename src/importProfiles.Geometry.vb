' Turns the imported root and tip outlines, with their cutouts, into paired root and tip point
' lists, sync points and tool paths for the previews, 3D view and G-code. Each call rebuilds
' everything from the stored original lists. The steps run in order: copy, origin shift, tip
' rotation, kerf offset, split into upper and lower sides, cutout kerf and resampling, and sync
' points. After that come stock offsets, the up/down swap, path generation and finally the mirror
' flip. The form fields written here are read by RefreshPaths, Draw3DView and the stock-size
' display. The flip must stay last, because the sync and path steps work in the unflipped frame.
Partial Public Class importProfiles
    Inherits Form

    Private Sub ComputeGeometry()

        ' These four lists are filled only when both profiles exist, and they are published at the
        ' end of the method.
        Dim rootSync As New List(Of Point3D)
        Dim tipSync As New List(Of Point3D)
        Dim rootSyncInt As New List(Of Point3D)
        Dim tipSyncInt As New List(Of Point3D)

        ' With no profile at all, the previews, the stored lists, the preview program and the
        ' stock boxes are cleared.
        If rootPointsOriginal.Count = 0 AndAlso tipPointsOriginal.Count = 0 Then
            picProfiles.Image = Nothing
            rootExtrados.Clear() : rootIntrados.Clear() : tipExtrados.Clear() : tipIntrados.Clear()
            pathRoot.Clear() : pathTip.Clear() : gcodePathG.Clear() : gcodePathD.Clear()
            IO.File.Delete(IO.Path.Combine(IO.Path.GetTempPath(), "wihowi_preview.nc"))
            UpdateStockSizeDisplay()
            Draw3DView()
            Exit Sub
        End If

        ' Exiting here leaves every stored list, path and preview from the previous call
        ' untouched.
        If Not ValidateSyncPoints() Then Exit Sub

        Dim sweep = GetSafeDouble(txtBackSweep.Text)
        Dim dih = GetSafeDouble(txtDihedral.Text)
        Dim stockRLMargin = GetSafeDouble(txtStockRLMargin.Text)
        Dim bottomMargin = GetSafeDouble(txtBottomMargin.Text)
        Dim kerfL = GetSafeDouble(txtLeftkerf.Text)
        Dim kerfR = GetSafeDouble(txtRightkerf.Text)

        ' New lists are built from the originals, so the rotation, kerf and split steps below
        ' never alter the imported shapes and each call starts again from them.
        rootPoints = rootPointsOriginal.Select(Function(p) New Point3D(p.X, p.Y, p.Z)).ToList()
        tipPoints = tipPointsOriginal.Select(Function(p) New Point3D(p.X, p.Y, p.Z)).ToList()

        ' Cutouts are copied the same way; they stay in the imported frame until the output lists
        ' are built further down.
        Dim rC = rootCutoutsOriginal.Select(Function(c) c.Select(Function(p) New Point3D(p.X, p.Y, p.Z)).ToList()).ToList
        Dim rCExt = rootCutoutsExtradosOriginal.Select(Function(c) c.Select(Function(p) New Point3D(p.X, p.Y, p.Z)).ToList()).ToList
        Dim tCInt = tipCutoutsOriginal.Select(Function(c) c.Select(Function(p) New Point3D(p.X, p.Y, p.Z)).ToList()).ToList
        Dim tCExt = tipCutoutsExtradosOriginal.Select(Function(c) c.Select(Function(p) New Point3D(p.X, p.Y, p.Z)).ToList()).ToList

        rootExtrados.Clear() : rootIntrados.Clear() : tipExtrados.Clear() : tipIntrados.Clear()
        pathRoot.Clear() : pathTip.Clear()

        ' The origin shifts stay 0 for a missing profile. Otherwise they are filled by
        ' NormalizeToBA and later subtracted from sync points and cutouts, so those land in the
        ' same frame as their profile.
        Dim rOX = 0.0, rOY = 0.0, tOX = 0.0, tOY = 0.0
        If rootPoints.Count > 0 Then
            txtRootChord.Text = NormalizeToBA(rootPoints, rOX, rOY).ToString("F1")
        End If
        If tipPoints.Count > 0 Then
            txtTipChord.Text = NormalizeToBA(tipPoints, tOX, tOY).ToString("F1")
        End If

        Dim washout = GetSafeDouble(txtTipWashout.Text)
        ' Example: a washout of 2 with an original tip angle of 0 gives -2 degrees. Rotations
        ' under 0.001 degrees are skipped.
        Dim rotationDeg = -washout + _originalTipAngle
        Dim angleRot As Double = rotationDeg * (Math.PI / 180.0)
        If Math.Abs(rotationDeg) > 0.001 AndAlso tipPoints.Count > 0 Then
            For i = 0 To tipPoints.Count - 1
                Dim x = tipPoints(i).X, y = tipPoints(i).Y
                ' This turns a point clockwise by angleRot for a positive angle. For example, at
                ' 90 degrees the point (1, 0) becomes (0, -1).
                tipPoints(i) = New Point3D(x * Math.Cos(angleRot) + y * Math.Sin(angleRot),
                                       -x * Math.Sin(angleRot) + y * Math.Cos(angleRot),
                                       tipPoints(i).Z)
            Next
        Else
            ' Zeroing angleRot matters because the same rotation formula is reused below for tip
            ' sync points and tip cutouts, and they must match the tip profile.
            angleRot = 0
        End If

        '' Offsets kerfs
        If kerfL > 0 AndAlso rootPoints.Count > 0 Then rootPoints = ApplyMinkowskiOffset(rootPoints, kerfL)
        If kerfR > 0 AndAlso tipPoints.Count > 0 Then tipPoints = ApplyMinkowskiOffset(tipPoints, kerfR)

        ' Variables "by Ref" to fill the original list
        If rootPoints.Count > 0 Then ProcessAndSplit(rootPoints, rootExtrados, rootIntrados)
        If tipPoints.Count > 0 Then ProcessAndSplit(tipPoints, tipExtrados, tipIntrados)


        ' This writes the lower side's Y range to the debug output, and only when both sides of
        ' the profile have points.
        Dim DebugGeometryList = Sub(name As String, ext As List(Of Point3D), int As List(Of Point3D))
                                    If ext.Count > 0 Then
                                        If int.Count > 0 Then
                                            Debug.WriteLine($"--- {name} : {int.Min(Function(p) p.Y):F1} / {int.Max(Function(p) p.Y):F1}")
                                        End If
                                    End If
                                End Sub

        DebugGeometryList("ROOT", rootExtrados, rootIntrados)
        DebugGeometryList("TIP ", tipExtrados, tipIntrados)

        ' Perimeters come from the originals, before any kerf. A root perimeter of 0 forces the
        ' ratio to 1, and totalExcess then stays 0.
        Dim rootPer = GetPerimeter(rootPointsOriginal)
        Dim tipPer = GetPerimeter(tipPointsOriginal)
        Dim ratio = If(rootPer > 0, tipPer / rootPer, 1.0)
        Dim totalExcess = 0.0
        ' Example: perimeters of 200 and 100 give a ratio of 0.5. With kerfL 0.5 and kerfR 1.0,
        ' totalExcess is 0.5 / -0.5 = -1. A ratio within 0.0001 of 1 leaves every cutout kerf
        ' equal to kerfL.
        If Math.Abs(1.0 - ratio) > 0.0001 Then totalExcess = (kerfR - kerfL) / (ratio - 1.0)

        ' Root and tip cutouts are paired by index. Cutouts beyond the shorter list get no kerf
        ' and no resampling here.
        For i = 0 To Math.Min(rC.Count, tCInt.Count) - 1
            Dim perRoot = GetPerimeter(rC(i))
            Dim perTip = GetPerimeter(tCInt(i))
            Dim pMax = Math.Max(perRoot, perTip)
            Dim kRoot = kerfL + totalExcess * ((perRoot / pMax) - 1.0)
            ' Continuing the example, a cutout with perimeters 40 and 20 gets kRoot = 0.5 and kTip
            ' = 0.5 + (-1)(0.5 - 1) = 1.0, so the shorter outline takes the larger kerf.
            Dim kTip = kerfL + totalExcess * ((perTip / pMax) - 1.0)
            If kRoot > 0 Then rC(i) = ApplyKerfToCutout(rC(i), kRoot)
            If kTip > 0 Then tCInt(i) = ApplyKerfToCutout(tCInt(i), kTip)
            rC(i) = ReorderToXMax(rC(i))
            tCInt(i) = ReorderToXMax(tCInt(i))
            ' Both members of a pair get the same count, so point k on the root cutout pairs with
            ' point k on the tip. Example: pMax 40 with a sampling of 0.5 gives 80, while pMax 5
            ' gives 10, which is raised to the floor of 20.
            Dim N = Math.Max(20, CInt(Math.Ceiling(pMax / GcodeSampling)))
            rC(i) = ResampleToFixedCount(rC(i), N)
            tCInt(i) = ResampleToFixedCount(tCInt(i), N)
        Next

        ' The upper-side cutout pairs follow the same kerf, reorder and resample steps as the
        ' lower-side loop above.
        For i = 0 To Math.Min(rCExt.Count, tCExt.Count) - 1
            Dim perRoot = GetPerimeter(rCExt(i))
            Dim perTip = GetPerimeter(tCExt(i))
            Dim pMax = Math.Max(perRoot, perTip)
            Dim kRoot = kerfL + totalExcess * ((perRoot / pMax) - 1.0)
            Dim kTip = kerfL + totalExcess * ((perTip / pMax) - 1.0)
            If kRoot > 0 Then rCExt(i) = ApplyKerfToCutout(rCExt(i), kRoot)
            If kTip > 0 Then tCExt(i) = ApplyKerfToCutout(tCExt(i), kTip)
            rCExt(i) = ReorderToXMax(rCExt(i))
            tCExt(i) = ReorderToXMax(tCExt(i))
            Dim N = Math.Max(20, CInt(Math.Ceiling(pMax / GcodeSampling)))
            rCExt(i) = ResampleToFixedCount(rCExt(i), N)
            tCExt(i) = ResampleToFixedCount(tCExt(i), N)
        Next

        ' Sync points are built only when both profiles exist, since each one must be paired
        ' across root and tip.
        If rootPoints.Count > 0 AndAlso tipPoints.Count > 0 Then

            ' Root sync points
            If rootDxfData IsNot Nothing Then
                ' DXF sync points are shifted by the root's origin offsets and get Z = 0, matching
                ' the normalised root profile.
                rootSync = rootDxfData.SyncPointsExtrados.Select(Function(p) New Point3D(p.X - rOX, p.Y - rOY, 0)).ToList()
                rootSyncInt = rootDxfData.SyncPointsIntrados.Select(Function(p) New Point3D(p.X - rOX, p.Y - rOY, 0)).ToList()
            End If

            ' Tip sync points
            If tipDxfData IsNot Nothing Then
                ' Tip sync points take the tip shift and then the same rotation as the tip
                ' profile, so they sit on the rotated outline.
                tipSync = tipDxfData.SyncPointsExtrados.Select(Function(p) New Point3D((p.X - tOX) * Math.Cos(angleRot) + (p.Y - tOY) * Math.Sin(angleRot), -(p.X - tOX) * Math.Sin(angleRot) + (p.Y - tOY) * Math.Cos(angleRot), 0)).ToList()
                tipSyncInt = tipDxfData.SyncPointsIntrados.Select(Function(p) New Point3D((p.X - tOX) * Math.Cos(angleRot) + (p.Y - tOY) * Math.Sin(angleRot), -(p.X - tOX) * Math.Sin(angleRot) + (p.Y - tOY) * Math.Cos(angleRot), 0)).ToList()
            End If

            ' Adding extrados extremities on sync
            rootSync.Add(rootExtrados.First)
            ' With both ends added, each sync list always holds at least the first and last points
            ' of its side.
            rootSync.Add(rootExtrados.Last)
            tipSync.Add(tipExtrados.First)
            tipSync.Add(tipExtrados.Last)

            ' Adding intrados extremities on sync
            rootSyncInt.Add(rootIntrados.First)
            rootSyncInt.Add(rootIntrados.Last)
            tipSyncInt.Add(tipIntrados.First)
            tipSyncInt.Add(tipIntrados.Last)

            Dim useExtrados As Boolean = False
            Dim useIntrados As Boolean = False
            Dim useCutouts As Boolean = False
            ' Checked item labels are matched in lower case against English or French words.
            ' Cutout syncing below needs all three kinds to be checked.
            For Each item As Object In Me.clistGcode.CheckedItems
                Dim itemName = item.ToString().ToLower()
                If itemName.Contains("top") OrElse itemName.Contains("sup.") Then
                    useExtrados = True
                End If
                If itemName.Contains("bottom") OrElse itemName.Contains("inf.") Then
                    useIntrados = True
                End If
                If itemName.Contains("cutout") OrElse itemName.Contains("découpes") Then
                    useCutouts = True
                End If
            Next

            ' The lambda finds the first segment whose X range contains targetX and interpolates Y
            ' along it. It inserts that point into the profile and also adds it to the sync list,
            ' so the sync point is an exact profile vertex.
            Dim SyncAndSort = Sub(profile As List(Of Point3D), syncList As List(Of Point3D), targetX As Double)
                                  Const EPSILON_X As Double = 0.000001

                                  ' A profile with fewer than two points gets no sync point at
                                  ' all.
                                  If profile.Count < 2 Then Return

                                  For k = 0 To profile.Count - 2
                                      Dim p1 = profile(k), p2 = profile(k + 1)
                                      If (targetX >= p1.X AndAlso targetX <= p2.X) OrElse (targetX >= p2.X AndAlso targetX <= p1.X) Then
                                          Dim dx = p2.X - p1.X
                                          Dim newPoint As Point3D
                                          If Math.Abs(dx) < EPSILON_X Then
                                              ' For a near-vertical segment, a copy of p1 is
                                              ' inserted, so the profile then holds that point
                                              ' twice.
                                              newPoint = p1
                                          Else
                                              Dim t = (targetX - p1.X) / dx
                                              ' Example: from (10, 2) to (20, 4) with targetX 15,
                                              ' t is 0.5, which gives the point (15, 3).
                                              newPoint = New Point3D(targetX, p1.Y + t * (p2.Y - p1.Y), 0)
                                          End If
                                          profile.Insert(k + 1, newPoint)
                                          syncList.Add(newPoint)
                                          Return
                                      End If
                                  Next
                                  ' When no segment spans targetX, the profile point closest in X
                                  ' is added to the sync list, and nothing is inserted into the
                                  ' profile.
                                  syncList.Add(profile.OrderBy(Function(p) Math.Abs(p.X - targetX)).First())
                              End Sub

            If useExtrados Then
                If useIntrados Then
                    If useCutouts Then
                        ' A pair with an empty side, such as a cutout the kerf has eaten, adds no
                        ' sync point, so root and tip lists stay paired. Any other exception here
                        ' is swallowed, and sync points added before it stay in the lists.
                        Try
                            For i = 0 To Math.Min(rC.Count, tCInt.Count) - 1
                                If rC(i).Count = 0 OrElse tCInt(i).Count = 0 Then Continue For
                                Dim rootCut = rC(i)
                                ' A lower-side cutout is anchored at its lowest point. Its X is
                                ' moved into the normalised root frame, because the cutout lists
                                ' are still in the imported frame.
                                Dim anchorRoot = rootCut.OrderBy(Function(p) p.Y).First()
                                SyncAndSort(rootIntrados, rootSyncInt, anchorRoot.X - rOX)

                                Dim tipCut = tCInt(i)
                                Dim xRootMin = rootCut.Min(Function(p) p.X)
                                Dim xRootMax = rootCut.Max(Function(p) p.X)
                                ' This is the anchor's relative place across the root cutout's X
                                ' span; a cutout with zero width uses the middle, 0.5.
                                Dim targetTNorm = If(xRootMax > xRootMin, (anchorRoot.X - xRootMin) / (xRootMax - xRootMin), 0.5)
                                Dim xTipMin = tipCut.Min(Function(p) p.X)
                                Dim xTipMax = tipCut.Max(Function(p) p.X)
                                ' Example: a root cutout spanning X 100 to 120 with its anchor at
                                ' 105 gives 0.25. A tip cutout spanning 60 to 68 then gets a
                                ' target of 62.
                                Dim xTipTarget = xTipMin + targetTNorm * (xTipMax - xTipMin)
                                ' Only the X part of the tip rotation is applied, and it is built
                                ' from the tip target X and the root anchor's Y.
                                SyncAndSort(tipIntrados, tipSyncInt, (xTipTarget - tOX) * Math.Cos(angleRot) + (anchorRoot.Y - tOY) * Math.Sin(angleRot))
                            Next

                            For i = 0 To Math.Min(rCExt.Count, tCExt.Count) - 1
                                If rCExt(i).Count = 0 OrElse tCExt(i).Count = 0 Then Continue For
                                Dim rootCut = rCExt(i)
                                ' An upper-side cutout is anchored at its highest point instead.
                                Dim anchorRoot = rootCut.OrderByDescending(Function(p) p.Y).First()
                                SyncAndSort(rootExtrados, rootSync, anchorRoot.X - rOX)

                                Dim tipCut = tCExt(i)
                                Dim xRootMin = rootCut.Min(Function(p) p.X)
                                Dim xRootMax = rootCut.Max(Function(p) p.X)
                                Dim targetTNorm = If(xRootMax > xRootMin, (anchorRoot.X - xRootMin) / (xRootMax - xRootMin), 0.5)
                                Dim xTipMin = tipCut.Min(Function(p) p.X)
                                Dim xTipMax = tipCut.Max(Function(p) p.X)
                                Dim xTipTarget = xTipMin + targetTNorm * (xTipMax - xTipMin)
                                SyncAndSort(tipExtrados, tipSync, (xTipTarget - tOX) * Math.Cos(angleRot) + (anchorRoot.Y - tOY) * Math.Sin(angleRot))
                            Next
                            'Look for t normalisation for cutout-profile correspondence
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If

            Dim FindIdx = Function(profile As List(Of Point3D), jalon As Point3D) As Integer
                              Return FindClosestIndex(profile, jalon, 0)
                          End Function

            ' Sync points are appended out of order (DXF points, then ends, then cutout anchors).
            ' Sorting each list by the index of its closest profile point puts them in the order
            ' they appear along the profile.
            rootSync = rootSync.OrderBy(Function(p) FindIdx(rootExtrados, p)).ToList()
            tipSync = tipSync.OrderBy(Function(p) FindIdx(tipExtrados, p)).ToList()
            rootSyncInt = rootSyncInt.OrderBy(Function(p) FindIdx(rootIntrados, p)).ToList()
            tipSyncInt = tipSyncInt.OrderBy(Function(p) FindIdx(tipIntrados, p)).ToList()


            ' Resampling G-Code
            ResampleSynchronized(rootExtrados, tipExtrados, rootSync, tipSync, GcodeSampling)
            ResampleSynchronized(rootIntrados, tipIntrados, rootSyncInt, tipSyncInt, GcodeSampling)

        End If

        ' Save current sync points for Display and G-Code. With one profile they are empty, so
        ' markers from an earlier call are not offset again.
        syncRootExt = rootSync
        syncRootInt = rootSyncInt
        syncTipExt = tipSync
        syncTipInt = tipSyncInt

        ' The output cutout lists are emptied first so that they hold only this call's cutouts.
        rootCutouts.Clear()
        tipCutouts.Clear()

        rootCutoutsExtrados.Clear()
        tipCutoutsExtrados.Clear()

        ' Calculer le cutout mixte, a faire séparement côté extrados (Root Sup, Tip Inf) et intrados (Root Inf, Tip Sup)
        Dim hasRootCutouts As Boolean = rC.Count > 0 OrElse rCExt.Count > 0
        Dim hasTipCutouts As Boolean = tCInt.Count > 0 OrElse tCExt.Count > 0

        Dim tipCutout As List(Of Point3D)
        Dim rootCutout As List(Of Point3D)

        ' With cutouts on both sides, each pair is moved into its profile's frame and resampled to
        ' one shared count. Unpaired cutouts are not copied into the outputs.
        If hasRootCutouts AndAlso hasTipCutouts Then
            For i = 0 To Math.Min(rC.Count, tCInt.Count) - 1
                rootCutout = rC(i).Select(Function(p) New Point3D(p.X - rOX, p.Y - rOY, 0)).ToList()
                tipCutout = tCInt(i).Select(Function(p) New Point3D((p.X - tOX) * Math.Cos(angleRot) + (p.Y - tOY) * Math.Sin(angleRot), -(p.X - tOX) * Math.Sin(angleRot) + (p.Y - tOY) * Math.Cos(angleRot), 0)).ToList()
                rootCutouts.Add(ResampleToFixedCount(rootCutout, Math.Max(20, CInt(Math.Ceiling(Math.Max(GetPerimeter(rootCutout), GetPerimeter(tipCutout)) / GcodeSampling)))))
                tipCutouts.Add(ResampleToFixedCount(tipCutout, Math.Max(20, CInt(Math.Ceiling(Math.Max(GetPerimeter(rootCutout), GetPerimeter(tipCutout)) / GcodeSampling)))))
            Next
            For i = 0 To Math.Min(rCExt.Count, tCExt.Count) - 1
                rootCutout = rCExt(i).Select(Function(p) New Point3D(p.X - rOX, p.Y - rOY, 0)).ToList()
                tipCutout = tCExt(i).Select(Function(p) New Point3D((p.X - tOX) * Math.Cos(angleRot) + (p.Y - tOY) * Math.Sin(angleRot), -(p.X - tOX) * Math.Sin(angleRot) + (p.Y - tOY) * Math.Cos(angleRot), 0)).ToList()
                rootCutoutsExtrados.Add(ResampleToFixedCount(rootCutout, Math.Max(20, CInt(Math.Ceiling(Math.Max(GetPerimeter(rootCutout), GetPerimeter(tipCutout)) / GcodeSampling)))))
                tipCutoutsExtrados.Add(ResampleToFixedCount(tipCutout, Math.Max(20, CInt(Math.Ceiling(Math.Max(GetPerimeter(rootCutout), GetPerimeter(tipCutout)) / GcodeSampling)))))
            Next
        ElseIf hasRootCutouts Then
            ' Only one side has cutouts here, so the kerf loops above never ran. These cutouts are
            ' shifted and, for the tip, rotated, but they get neither kerf nor resampling.
            For Each prof In rC : rootCutouts.Add(prof.Select(Function(p) New Point3D(p.X - rOX, p.Y - rOY, 0)).ToList()) : Next
            For Each prof In rCExt : rootCutoutsExtrados.Add(prof.Select(Function(p) New Point3D(p.X - rOX, p.Y - rOY, 0)).ToList()) : Next
        ElseIf hasTipCutouts Then
            For Each prof In tCInt : tipCutouts.Add(prof.Select(Function(p) New Point3D((p.X - tOX) * Math.Cos(angleRot) + (p.Y - tOY) * Math.Sin(angleRot), -(p.X - tOX) * Math.Sin(angleRot) + (p.Y - tOY) * Math.Cos(angleRot), 0)).ToList()) : Next
            For Each prof In tCExt : tipCutoutsExtrados.Add(prof.Select(Function(p) New Point3D((p.X - tOX) * Math.Cos(angleRot) + (p.Y - tOY) * Math.Sin(angleRot), -(p.X - tOX) * Math.Sin(angleRot) + (p.Y - tOY) * Math.Cos(angleRot), 0)).ToList()) : Next
        End If

        ' --- COMPENSATION OF MATERIAL STOCK ---

        ' Logic of intelligent offset (if no lock)
        Dim sourceDihedral, targetDihedral As Double
        If isStockLocked Then
            ' OPTION A : STOCK LOCKED
            ' The stock remains static on the table.
            sourceDihedral = _accumulatedDihedral
            ' When the stock is locked, the root keeps the stored dihedral offset from an earlier
            ' call, and the tip adds this call's dihedral on top of it.
            targetDihedral = _accumulatedDihedral + dih
        Else
            ' OPTION B : SMART OFFSET (The stock sticks to the lowest point)
            ' Current ground position for the next cut
            Dim minOldY_Root As Double = Double.MaxValue
            Dim minOldY_Tip As Double = Double.MaxValue

            ' The lowest Y is measured on the split profiles before any stock offset is applied.
            If rootExtrados.Count > 0 Then minOldY_Root = Math.Min(minOldY_Root, rootExtrados.Min(Function(p) p.Y))
            If rootIntrados.Count > 0 Then minOldY_Root = Math.Min(minOldY_Root, rootIntrados.Min(Function(p) p.Y))
            If tipExtrados.Count > 0 Then minOldY_Tip = Math.Min(minOldY_Tip, tipExtrados.Min(Function(p) p.Y))
            If tipIntrados.Count > 0 Then minOldY_Tip = Math.Min(minOldY_Tip, tipIntrados.Min(Function(p) p.Y))

            ' If no profile exists (first cut), we start from 0
            Dim groundLevel = Math.Min(If(minOldY_Root = Double.MaxValue, 0.0, minOldY_Root), If(minOldY_Tip = Double.MaxValue, 0.0, minOldY_Tip))

            ' Example: a lowest Y of -8 with a bottom margin of 5 gives a source offset of 13.
            ' Adding it lifts the lowest point to 5.
            sourceDihedral = bottomMargin - groundLevel
            targetDihedral = sourceDihedral + dih

            ' We memorise for the next cut
            _accumulatedDihedral = sourceDihedral
        End If

        ' --- OFFSET APPLICATION USING SOURCES ---

        ' 4. Application de l'offset des points SOURCE
        OffsetPoints(rootExtrados, stockRLMargin, sourceDihedral)
        OffsetPoints(rootIntrados, stockRLMargin, sourceDihedral)
        OffsetCutoutsList(rootCutouts, stockRLMargin, sourceDihedral)
        OffsetCutoutsList(rootCutoutsExtrados, stockRLMargin, sourceDihedral)
        OffsetPoints(syncRootExt, stockRLMargin, sourceDihedral)
        OffsetPoints(syncRootInt, stockRLMargin, sourceDihedral)

        ' 5. Application de l'offset des points DESTINATION ---
        OffsetPoints(tipExtrados, stockRLMargin + sweep, targetDihedral)
        OffsetPoints(tipIntrados, stockRLMargin + sweep, targetDihedral)
        OffsetCutoutsList(tipCutouts, stockRLMargin + sweep, targetDihedral)
        OffsetCutoutsList(tipCutoutsExtrados, stockRLMargin + sweep, targetDihedral)
        OffsetPoints(syncTipExt, stockRLMargin + sweep, targetDihedral)
        OffsetPoints(syncTipInt, stockRLMargin + sweep, targetDihedral)

        ' Detection of inversion 
        If rootExtrados.Count >= 5 AndAlso tipExtrados.Count >= 5 Then
            ' The Y change across the first five points gives each upper side's starting
            ' direction; a change of zero on only one side also counts as a mismatch.
            Dim vR = rootExtrados(4).Y - rootExtrados(0).Y
            Dim vT = tipExtrados(4).Y - tipExtrados(0).Y

            If Math.Sign(vR) <> Math.Sign(vT) Then
                ' On a mismatch, the tip's upper and lower sides swap, together with their cutout
                ' lists, so each root side is paired with the tip side that runs the same way.
                Dim temp = tipExtrados : tipExtrados = tipIntrados : tipIntrados = temp
                Dim tempCutouts = tipCutoutsExtrados : tipCutoutsExtrados = tipCutouts : tipCutouts = tempCutouts
            End If
        End If

        ' --- GENERATION OF INTERPOLED Z PATHS FOR TOOL DISPLAY ---
        pathRoot.Clear()
        pathTip.Clear()

        ' Assignation selon l'état du miroir FLIP pour que l'extrados gcode touche bien le BON de l'échantillon
        Dim gcodeRootUp = rootExtrados
        Dim gcodeTipUp = tipExtrados
        Dim gcodeRootDn = rootIntrados
        Dim gcodeTipDn = tipIntrados

        Dim gcodeRootUpCuts = rootCutoutsExtrados
        Dim gcodeTipUpCuts = tipCutoutsExtrados
        Dim gcodeRootDnCuts = rootCutouts
        Dim gcodeTipDnCuts = tipCutouts

        If isFlippedY = True Then
            gcodeRootUp = rootIntrados
            gcodeTipUp = tipIntrados
            gcodeRootDn = rootExtrados
            gcodeTipDn = tipExtrados

            gcodeRootUpCuts = rootCutouts
            gcodeTipUpCuts = tipCutouts
            gcodeRootDnCuts = rootCutoutsExtrados
            gcodeTipDnCuts = tipCutoutsExtrados
        End If

        Try
            ' With nothing checked, both passes are generated; items 0 and 1 select the top and
            ' bottom passes.
            Dim noSelection As Boolean = (clistGcode.CheckedIndices.Count = 0)

            ' --- TRAJECTORIE SUPERIEURE (Transparence uniquement) ---
            If noSelection OrElse clistGcode.GetItemChecked(0) Then
                ' Top-pass cutouts are taken in ascending X of their first point and bottom-pass
                ' cutouts in descending X. An empty cutout here throws and ends up in the handler
                ' below.
                Dim upOrderRoot = gcodeRootUpCuts.OrderBy(Function(c) c(0).X).ToList()
                Dim upOrderTip = gcodeTipUpCuts.OrderBy(Function(c) c(0).X).ToList()
                GenerateSegmentedPath(gcodeRootUp, gcodeTipUp, upOrderRoot, upOrderTip, pathRoot, pathTip, True)
            End If

            ' --- TRAJECTORIE INFERIEURE (Transparence uniquement) ---
            If noSelection OrElse clistGcode.GetItemChecked(1) Then
                Dim dnOrderRoot = gcodeRootDnCuts.OrderByDescending(Function(c) c(0).X).ToList()
                Dim dnOrderTip = gcodeTipDnCuts.OrderByDescending(Function(c) c(0).X).ToList()
                ' Both passes append to the same pathRoot and pathTip lists, top pass first.
                GenerateSegmentedPath(gcodeRootDn, gcodeTipDn, dnOrderRoot, dnOrderTip, pathRoot, pathTip, False)
            End If

        Catch ex As Exception
            ' Any exception in this block shows the kerf-too-big message, and the paths keep
            ' whatever had been appended before it.
            MessageBox.Show(My.Resources.Resource.kerfTooBigForCutout, My.Resources.Resource.SynchronisationPb, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' The stock size is taken before the flip, which mirrors about it.
        UpdateStockSizeDisplay()

        ' Mirror flips AFTER synchronization and path generation!
        If isFlippedX OrElse isFlippedY Then
            ' Stock width and height are read after UpdateStockSizeDisplay has run, and every
            ' output list is mirrored within that box.
            Dim sW As Double = GetSafeDouble(txtStockWidth.Text)
            Dim sH As Double = GetSafeDouble(txtStockHeight.Text)

            ApplyGlobalFlip(pathRoot, isFlippedX, isFlippedY, sW, sH)
            ApplyGlobalFlip(pathTip, isFlippedX, isFlippedY, sW, sH)
            ApplyGlobalFlip(rootExtrados, isFlippedX, isFlippedY, sW, sH)
            ApplyGlobalFlip(rootIntrados, isFlippedX, isFlippedY, sW, sH)
            ApplyGlobalFlip(tipExtrados, isFlippedX, isFlippedY, sW, sH)
            ApplyGlobalFlip(tipIntrados, isFlippedX, isFlippedY, sW, sH)
            ApplyGlobalFlip(syncRootExt, isFlippedX, isFlippedY, sW, sH)
            ApplyGlobalFlip(syncRootInt, isFlippedX, isFlippedY, sW, sH)
            ApplyGlobalFlip(syncTipExt, isFlippedX, isFlippedY, sW, sH)
            ApplyGlobalFlip(syncTipInt, isFlippedX, isFlippedY, sW, sH)
            For Each c In rootCutouts : ApplyGlobalFlip(c, isFlippedX, isFlippedY, sW, sH) : Next
            For Each c In tipCutouts : ApplyGlobalFlip(c, isFlippedX, isFlippedY, sW, sH) : Next
            For Each c In rootCutoutsExtrados : ApplyGlobalFlip(c, isFlippedX, isFlippedY, sW, sH) : Next
            For Each c In tipCutoutsExtrados : ApplyGlobalFlip(c, isFlippedX, isFlippedY, sW, sH) : Next
        End If

        If pathRoot.Count > 0 Then
            ' The slider runs over path indices; an empty path leaves the slider's previous range
            ' and state.
            TrackBar1.Maximum = pathRoot.Count - 1
            TrackBar1.Enabled = True
        End If

        ' The wing span is never below 500, whatever value is typed.
        wingSpan = Math.Max(500.0, GetSafeDouble(txtWingLength.Text))

        RefreshPaths()

        ' --- AUTOMATIC UPDATE of 3D VIEW  ---
        ' The data is calculated, we synchronize the 3D graph.
        Draw3DView()

    End Sub

End Class
