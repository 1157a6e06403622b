' Reads an STL wing, slices its mesh at the lowest and highest Z, and rebuilds closed outlines
' from the triangle edges lying in each plane. The end whose largest outline spans more X becomes
' the root. Sweep, dihedral, wing length and washout are written to text boxes on importProfiles.
' Both outlines are then shifted so their leading point sits at the origin, with the tip also
' rotated by minus the washout. Root and tip cutouts are paired and resampled to equal point
' counts.
Imports IxMilia.Stl
Public Class StlReader

    Public Shared Function ExtractRootAndTip(filePath As String) As (WingDxfData, WingDxfData, Double)
        Dim rootP As New WingDxfData()
        Dim tipP As New WingDxfData()
        Dim wingLen As Double = 0
        ' Tolerance for deciding that a vertex lies in a slice plane, in the model's Z units.
        Dim eps As Double = 0.05 ' Points à 50 microns près

        Try
            Dim triangles As List(Of StlTriangle)
            Using fs = IO.File.OpenRead(filePath)
                triangles = StlFile.Load(fs).Triangles.ToList()
            End Using

            If triangles Is Nothing OrElse triangles.Count = 0 Then Return (rootP, tipP, 0)

            ' 1. Déterminer les Z-tips automatiquement (sur les trois sommets)
            Dim zMin = triangles.Min(Function(t) Math.Min(t.Vertex1.Z, Math.Min(t.Vertex2.Z, t.Vertex3.Z)))
            Dim zMax = triangles.Max(Function(t) Math.Max(t.Vertex1.Z, Math.Max(t.Vertex2.Z, t.Vertex3.Z)))
            ' The span is the whole Z extent of the mesh, so any vertex outside the wing itself
            ' would lengthen it.
            wingLen = Math.Abs(zMax - zMin)
            If importProfiles.txtWingLength IsNot Nothing Then
                importProfiles.txtWingLength.Text = wingLen.ToString("F2")
            End If

            ' 2. Extraire tous les loops
            Dim loopsRoot = ExtractAllLoops(triangles, zMin, eps)
            Dim loopsTip = ExtractAllLoops(triangles, zMax, eps)

            If loopsRoot.Count > 0 AndAlso loopsTip.Count > 0 Then
                ' On suppose que le plus grand loop est le Main Profile
                Dim mainRootRef = loopsRoot.OrderByDescending(Function(l) GetArea(l)).First()
                Dim mainTipRef = loopsTip.OrderByDescending(Function(l) GetArea(l)).First()

                ' On identifie le Root (le plus grand chord) vs Tip
                Dim rootMainPts As List(Of Point3D)
                Dim tipMainPts As List(Of Point3D)
                Dim rootCutsLoops As List(Of List(Of Point3D))
                Dim tipCutsLoops As List(Of List(Of Point3D))

                ' Whichever end has the longer chord is treated as the root, so the zMin slice can
                ' end up as the tip.
                If GetChord(mainRootRef) > GetChord(mainTipRef) Then
                    rootMainPts = mainRootRef
                    tipMainPts = mainTipRef
                    rootCutsLoops = loopsRoot
                    tipCutsLoops = loopsTip
                Else
                    rootMainPts = mainTipRef
                    tipMainPts = mainRootRef
                    rootCutsLoops = loopsTip
                    tipCutsLoops = loopsRoot
                End If

                ' --- Calculs A et C ---
                Dim pA_r As Point3D = rootMainPts.OrderBy(Function(p) p.X).First()
                Dim pB_r As Point3D = rootMainPts.OrderByDescending(Function(p) p.X).First()
                Dim pA_t As Point3D = tipMainPts.OrderBy(Function(p) p.X).First()
                Dim pC_t As Point3D = tipMainPts.OrderByDescending(Function(p) p.X).First()

                importProfiles.txtBackSweep.Text = (pA_t.X - pA_r.X).ToString("F2")
                importProfiles.txtDihedral.Text = (pA_t.Y - pA_r.Y).ToString("F2")

                ' Washout is the tip chord angle minus the root chord angle. Example: a root chord
                ' from (0,0) to (100,0) gives 0; a tip from (10,0) to (90,-2) gives atan2(-2,80) ≈
                ' -0.025 rad, shown as -1.43.
                Dim twistRad = Math.Atan2(pC_t.Y - pA_t.Y, pC_t.X - pA_t.X) - Math.Atan2(pB_r.Y - pA_r.Y, pB_r.X - pA_r.X)
                importProfiles.txtTipWashout.Text = (twistRad * 180 / Math.PI).ToString("F2")

                ' --- SEPARATION ROOT / TIP ---

                ' 1. Traitement du ROOT
                Dim recRoot As New List(Of List(Of Point3D))
                Dim rootMainRel = rootMainPts.Select(Function(p) New Point3D(p.X - pA_r.X, p.Y - pA_r.Y, 0)).ToList()
                rootP.MainProfile = DxfReader.ChainSegments(New List(Of List(Of Point3D)) From {rootMainRel}, recRoot)
                ' The reference test IsNot drops the main loop itself, since it is the same list
                ' object, leaving only the other loops as cutouts.
                rootP.Cutouts = rootCutsLoops.Where(Function(l) l IsNot rootMainPts).Select(Function(lp) lp.Select(Function(p) New Point3D(p.X - pA_r.X, p.Y - pA_r.Y, 0)).ToList()).ToList()

                ' 2. Traitement du TIP
                Dim transLoop = Function(p As Point3D)
                                    Dim dx = p.X - pA_t.X
                                    Dim dy = p.Y - pA_t.Y
                                    Return New Point3D(dx * Math.Cos(-twistRad) - dy * Math.Sin(-twistRad), dx * Math.Sin(-twistRad) + dy * Math.Cos(-twistRad), 0)
                                End Function

                Dim tipMainRel = tipMainPts.Select(transLoop).ToList()
                tipP.MainProfile = DxfReader.ChainSegments(New List(Of List(Of Point3D)) From {tipMainRel}, recRoot)
                tipP.Cutouts = tipCutsLoops.Where(Function(l) l IsNot tipMainPts).Select(Function(lp) lp.Select(transLoop).ToList()).ToList()

                ' 3. EQUIVALENCE ET RÉÉCHANTILLONNAGE (Crucial pour l'interpolation 3D)
                SyncAndResampleCutouts(rootP.Cutouts, tipP.Cutouts)
            End If
        Catch ex As Exception
            ' A failure is reported, and the caller gets empty profiles rather than half-filled
            ' ones.
            MessageBox.Show(ex.Message, My.Resources.Resource._Error, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return (New WingDxfData(), New WingDxfData(), 0)
        End Try

        Return (rootP, tipP, wingLen)
    End Function

    ''' <summary>
    ''' Each root cutout is paired with the tip cutout whose centroid is nearest. A tip cutout can
    ''' be picked by several root cutouts, and each match resamples it again in place. Tip cutouts
    ''' that are never picked keep their original points. If tipCuts is empty, nothing changes.
    ''' </summary>
    Private Shared Sub SyncAndResampleCutouts(rootCuts As List(Of List(Of Point3D)), tipCuts As List(Of List(Of Point3D)))
        For Each rc In rootCuts
            ' Equivalence par distance minimale entre centres
            Dim centerRoot = New Point3D(rc.Average(Function(p) p.X), rc.Average(Function(p) p.Y), 0)
            Dim tc = tipCuts.OrderBy(Function(l) GetDistSq(centerRoot, New Point3D(l.Average(Function(p) p.X), l.Average(Function(p) p.Y), 0))).FirstOrDefault()

            If tc IsNot Nothing Then
                ' 1. Unifier le sens de rotation (Horaire)
                If IsClockwise(rc) Then rc.Reverse()
                If IsClockwise(tc) Then tc.Reverse()

                ' 2. Rééchantillonnage à nombre de points constant (ex: 100)
                Dim resampledRoot = ResamplePath(rc, 100)
                Dim resampledTip = ResamplePath(tc, 100)

                ' Copier les points rééchantillonnés dans les listes originales
                rc.Clear()
                rc.AddRange(resampledRoot)
                tc.Clear()
                tc.AddRange(resampledTip)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks the polyline and drops a point every pathLength/(numPoints-1) of arc length,
    ''' interpolating inside segments. Example: a length of 99 with 100 points puts a point every
    ''' 1.0. The first input point is always kept.
    ''' </summary>
    Private Shared Function ResamplePath(path As List(Of Point3D), numPoints As Integer) As List(Of Point3D)
        Dim resampled As New List(Of Point3D)
        Dim pathLength As Double = 0
        For i As Integer = 0 To path.Count - 2
            pathLength += Math.Sqrt(GetDistSq(path(i), path(i + 1)))
        Next

        Dim [step] As Double = pathLength / (numPoints - 1)
        resampled.Add(path(0))

        Dim currentDist As Double = 0
        Dim targetDist As Double = [step]

        For i As Integer = 0 To path.Count - 2
            Dim d = Math.Sqrt(GetDistSq(path(i), path(i + 1)))
            While currentDist + d >= targetDist
                Dim t = (targetDist - currentDist) / d
                Dim newPt = New Point3D(path(i).X + t * (path(i + 1).X - path(i).X),
                                        path(i).Y + t * (path(i + 1).Y - path(i).Y), 0)
                resampled.Add(newPt)
                targetDist += [step]
                ' Rounding can reach the final target early, so this stops at exactly numPoints.
                If resampled.Count >= numPoints Then Return resampled
            End While
            currentDist += d
        Next

        ' Assure le nombre exact de points
        While resampled.Count < numPoints
            resampled.Add(path.Last())
        End While
        Return resampled
    End Function

    ''' <summary>
    ''' Edge-sum form of the shoelace formula, including the wrap-around edge. The square
    ''' (0,0),(0,1),(1,1),(1,0) sums to 2, so it is clockwise with Y pointing up.
    ''' </summary>
    Private Shared Function IsClockwise(pts As List(Of Point3D)) As Boolean
        Dim sum As Double = 0
        For i As Integer = 0 To pts.Count - 1
            Dim j = (i + 1) Mod pts.Count
            sum += (pts(j).X - pts(i).X) * (pts(j).Y + pts(i).Y)
        Next
        Return sum > 0 ' Positif = horaire dans le repère classique
    End Function

    ' --- Helpers ---

    Private Shared Function ExtractAllLoops(triangles As List(Of StlTriangle), targetZ As Double, eps As Double) As List(Of List(Of Point3D))
        ' A segment is kept only when exactly two vertices of a triangle lie on the plane. Flat
        ' cap triangles, with all three on the plane, add nothing, so the outline comes from the
        ' wall triangles that touch it.
        Dim segments As New List(Of (Point3D, Point3D))
        For Each t In triangles
            Dim z1 As Boolean = Math.Abs(t.Vertex1.Z - targetZ) < eps
            Dim z2 As Boolean = Math.Abs(t.Vertex2.Z - targetZ) < eps
            Dim z3 As Boolean = Math.Abs(t.Vertex3.Z - targetZ) < eps
            If z1 And z2 And Not z3 Then segments.Add((New Point3D(t.Vertex1.X, t.Vertex1.Y, 0), New Point3D(t.Vertex2.X, t.Vertex2.Y, 0)))
            If z2 And z3 And Not z1 Then segments.Add((New Point3D(t.Vertex2.X, t.Vertex2.Y, 0), New Point3D(t.Vertex3.X, t.Vertex3.Y, 0)))
            If z3 And z1 And Not z2 Then segments.Add((New Point3D(t.Vertex3.X, t.Vertex3.Y, 0), New Point3D(t.Vertex1.X, t.Vertex1.Y, 0)))
        Next
        Return ReconstructLoops(segments)
    End Function

    ''' <summary>
    ''' Chains segments greedily. Starting from the first unused segment, it repeatedly takes any
    ''' unused segment whose either end is within 0.01 (squared 0.0001) of the current end, flipping
    ''' it if needed. It stops when it returns near the start point or nothing connects.
    ''' </summary>
    Private Shared Function ReconstructLoops(segments As List(Of (Point3D, Point3D))) As List(Of List(Of Point3D))
        Dim loops As New List(Of List(Of Point3D))
        Dim remaining = segments.ToList()
        While remaining.Count > 0
            Dim currentLoop As New List(Of Point3D)
            Dim p0 = remaining(0).Item1, cur = remaining(0).Item2
            currentLoop.Add(p0) : currentLoop.Add(cur) : remaining.RemoveAt(0)
            Dim found = True
            While found
                found = False
                For i = 0 To remaining.Count - 1
                    If GetDistSq(cur, remaining(i).Item1) < 0.0001 Then
                        cur = remaining(i).Item2 : found = True
                    ElseIf GetDistSq(cur, remaining(i).Item2) < 0.0001 Then
                        cur = remaining(i).Item1 : found = True
                    End If
                    If found Then
                        currentLoop.Add(cur) : remaining.RemoveAt(i) : Exit For
                    End If
                Next
                ' When a loop closes, its last point duplicates the start within tolerance.
                If GetDistSq(cur, p0) < 0.0001 Then Exit While
            End While
            ' Chains of three points or fewer are discarded as too small to form a profile, though
            ' unclosed chains longer than that are still kept.
            If currentLoop.Count > 3 Then loops.Add(currentLoop)
        End While
        Return loops
    End Function

    Private Shared Function GetChord(pts As List(Of Point3D)) As Double
        Return pts.Max(Function(p) p.X) - pts.Min(Function(p) p.X)
    End Function

    ''' <summary>
    ''' Twice the shoelace area over consecutive points without the wrap-around edge. That edge is
    ''' near zero here because closed loops end on their start point. It is only used to rank loops
    ''' by size.
    ''' </summary>
    Private Shared Function GetArea(pts As List(Of Point3D)) As Double
        Dim area As Double = 0
        For i As Integer = 0 To pts.Count - 2
            area += (pts(i).X * pts(i + 1).Y) - (pts(i + 1).X * pts(i).Y)
        Next
        Return Math.Abs(area)
    End Function

    ''' <summary>
    ''' Squared distance in XY only; Z is ignored, and callers compare it against squared
    ''' tolerances.
    ''' </summary>
    Private Shared Function GetDistSq(p1 As Point3D, p2 As Point3D) As Double
        Return Math.Pow(p1.X - p2.X, 2) + Math.Pow(p1.Y - p2.Y, 2)
    End Function

End Class
