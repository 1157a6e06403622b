' Reads a DXF drawing from disk and turns the entities on a fixed set of layers into point lists
' for a wing. Layers 0, PROFIL and LAYER_0 feed the main profile, layers 1 and 2 feed cutouts, and
' layer 3 feeds sync points. ExtractProfiles loads the file, turns each entity into a path through
' the Discretize helpers, and files that path by layer, using the shared
' importProfiles.profileSampling as the target spacing between points. It then keeps the candidate
' with the longest closed perimeter as the main profile, may move the other candidates into the
' cutouts if the user agrees, and orders the cutouts by their leftmost X. Last, it snaps each sync
' line onto the main profile, so the main profile must be set before that step.
Imports IxMilia.Dxf
Imports IxMilia.Dxf.Entities
Imports netDxf ' Utilisation de netDxf pour la discrétisation des splines

Public Class DxfReader

    ''' <summary>
    ''' Extrait le profil principal, les découpes et les points de synchro d'un fichier DXF, en traitant les Bulges.
    ''' Les points de synchro sont ramenés sur le profil principal (intrados ou extrados).
    ''' </summary>
    Public Shared Function ExtractProfiles(filePath As String) As WingDxfData
        
        ' Target distance between generated points. Every discretizer divides a length by it, so a
        ' smaller value gives more points, and each discretizer also enforces its own minimum
        ' count.
        Dim profileSampling As Double = importProfiles.profileSampling
        Dim result As New WingDxfData()

        ' Raw point lists from layer 3. They are kept aside until the main profile is known,
        ' because they are projected onto it at the very end.
        Dim syncLines As New List(Of List(Of Point3D))
        ' Every path from the profile layers. Only the one with the greatest perimeter becomes the
        ' main profile.
        Dim profileCandidates As New List(Of List(Of Point3D))
        ' Liste des entités DXF non supportées
        Dim unsupportedTypes As New HashSet(Of String)

        ' Compared against the upper-cased layer name, so lower-case layer names in the file still
        ' match. Any other layer is skipped entirely.
        Dim mandatoryLayers As New List(Of String) From {"0", "PROFIL", "LAYER_0", "1", "LAYER_1", "2", "LAYER_2", "3", "LAYER_3"}

        Dim dxfDoc As DxfFile

        Using stream As System.IO.FileStream = System.IO.File.OpenRead(filePath)
            dxfDoc = DxfFile.Load(stream)
        End Using

        For Each entity In dxfDoc.Entities
            ' A missing layer name counts as layer 0, so such entities become profile candidates.
            Dim layerName As String = If(entity.Layer, "0").ToUpper()

            ' Filter strict per user rule: only mandatory layers
            If Not mandatoryLayers.Contains(layerName) Then Continue For

            ' A fresh list for each entity, because each entity yields one path. An entity that
            ' produces no points is dropped by the Count check after the type dispatch.
            Dim currentProfil As New List(Of Point3D)
            Dim typeName As String = entity.GetType().Name

            ' --- 1. DxfPolyline (Old format with explicit Vertices) ---
            If TypeOf entity Is DxfPolyline Then
                Dim pl As DxfPolyline = CType(entity, DxfPolyline)
                Dim vertices As List(Of DxfVertex) = pl.Vertices.ToList()

                ' One pass per segment between consecutive vertices, so a single-vertex polyline
                ' produces nothing here. The start point is added once, then each segment adds
                ' only its end, so shared vertices are not duplicated.
                For i As Integer = 0 To vertices.Count - 2
                    Dim p1 As New Point3D(vertices(i).Location.X, vertices(i).Location.Y, 0)
                    Dim p2 As New Point3D(vertices(i + 1).Location.X, vertices(i + 1).Location.Y, 0)

                    If currentProfil.Count = 0 Then currentProfil.Add(p1)

                    ' The bulge stored on a vertex describes the segment leaving it.
                    ' DiscretizeBulge returns both endpoints, so Skip(1) drops p1, which is
                    ' already in the list.
                    If Math.Abs(vertices(i).Bulge) > 0.0001 Then
                        currentProfil.AddRange(DiscretizeBulge(p1, p2, vertices(i).Bulge, profileSampling).Skip(1))
                    Else
                        currentProfil.Add(p2)
                    End If
                Next

                ' Handle Closure Segment if necessary
                If pl.IsClosed And vertices.Count > 0 Then
                    ' For a closed polyline, the last vertex's bulge describes the segment back to
                    ' the first vertex. A straight closing segment is added only when the two ends
                    ' are farther apart than the IsSamePt tolerance.
                    Dim lastPnt As New Point3D(vertices.Last().Location.X, vertices.Last().Location.Y, 0)
                    Dim firstPnt As New Point3D(vertices.First().Location.X, vertices.First().Location.Y, 0)

                    Dim closureBulge As Double = vertices.Last().Bulge
                    If Math.Abs(closureBulge) > 0.0001 Then
                        ' Handle closure bulge
                        currentProfil.AddRange(DiscretizeBulge(lastPnt, firstPnt, closureBulge, profileSampling).Skip(1))
                    ElseIf Not IsSamePt(lastPnt, firstPnt) Then
                        ' Add explicit closing point if not already there
                        currentProfil.Add(firstPnt)
                    End If
                End If

                ' --- 2. DxfLwPolyline ---
            ElseIf TypeOf entity Is DxfLwPolyline Then
                Dim lwPl As DxfLwPolyline = CType(entity, DxfLwPolyline)
                Dim vertices As List(Of DxfLwPolylineVertex) = lwPl.Vertices.ToList()

                ' Same segment-by-segment expansion as for DxfPolyline, reading coordinates
                ' directly from the lightweight vertices.
                For i As Integer = 0 To vertices.Count - 2
                    Dim p1 As New Point3D(vertices(i).X, vertices(i).Y, 0)
                    Dim p2 As New Point3D(vertices(i + 1).X, vertices(i + 1).Y, 0)

                    If currentProfil.Count = 0 Then currentProfil.Add(p1)

                    If Math.Abs(vertices(i).Bulge) > 0.0001 Then
                        currentProfil.AddRange(DiscretizeBulge(p1, p2, vertices(i).Bulge, profileSampling).Skip(1))
                    Else
                        currentProfil.Add(p2)
                    End If
                Next

                ' Handle Closure Segment if necessary
                If lwPl.IsClosed And vertices.Count > 0 Then
                    Dim lastPnt As New Point3D(vertices.Last().X, vertices.Last().Y, 0)
                    Dim firstPnt As New Point3D(vertices.First().X, vertices.First().Y, 0)

                    Dim closureBulge As Double = vertices.Last().Bulge
                    If Math.Abs(closureBulge) > 0.0001 Then
                        currentProfil.AddRange(DiscretizeBulge(lastPnt, firstPnt, closureBulge, profileSampling).Skip(1))
                    ElseIf Not IsSamePt(lastPnt, firstPnt) Then
                        currentProfil.Add(firstPnt)
                    End If
                End If


                ' --- 3. DxfLine --- 
            ElseIf TypeOf entity Is DxfLine Then
                Dim l As DxfLine = CType(entity, DxfLine)
                ' A line gives a two-point path; on layer 3 it becomes a sync line, judged at both
                ' ends.
                currentProfil.Add(New Point3D(l.P1.X, l.P1.Y, 0))
                currentProfil.Add(New Point3D(l.P2.X, l.P2.Y, 0))

                ' --- 4. DxfArc ---
            ElseIf TypeOf entity Is DxfArc Then
                Dim arc As DxfArc = CType(entity, DxfArc)
                ' Arc angles are in degrees here and DiscretizeArc converts them to radians. The
                ' arc runs counterclockwise from start to end.
                currentProfil = DiscretizeArc(arc.Center.X, arc.Center.Y, arc.Radius, arc.StartAngle, arc.EndAngle, profileSampling)

                ' --- 5. DxfCircle ---
            ElseIf TypeOf entity Is DxfCircle Then
                Dim circle As DxfCircle = CType(entity, DxfCircle)
                currentProfil = DiscretizeCircle(circle.Center.X, circle.Center.Y, circle.Radius, profileSampling)

                ' --- 6. DxfEllipse ---
            ElseIf TypeOf entity Is DxfEllipse Then
                Dim ellipse As DxfEllipse = CType(entity, DxfEllipse)
                ' The major axis is a vector from the centre; its length is the semi-major radius and
                ' its direction turns the ellipse.
                Dim major As Double = Math.Sqrt(ellipse.MajorAxis.X ^ 2 + ellipse.MajorAxis.Y ^ 2)
                ' The semi-minor radius is the major length times the ratio. For example, a major
                ' axis vector (3,4) gives a semi-major radius of 5 and a rotation of atan2(4,3),
                ' about 0.927 rad, and a ratio of 0.4 then gives a semi-minor radius of 2.
                currentProfil = DiscretizeEllipse(ellipse.Center.X, ellipse.Center.Y, major, major * ellipse.MinorAxisRatio, profileSampling,
                                                  Math.Atan2(ellipse.MajorAxis.Y, ellipse.MajorAxis.X), ellipse.StartParameter, ellipse.EndParameter)

                ' --- 7. DxfModelPoint ---
            ElseIf TypeOf entity Is DxfModelPoint Then
                Dim mp As DxfModelPoint = CType(entity, DxfModelPoint)
                ' Unlike the other entities, the Z coordinate is kept. A single point gives a
                ' one-point path, which is a sync point on layer 3 and has zero perimeter on the
                ' profile layers.
                currentProfil.Add(New Point3D(mp.Location.X, mp.Location.Y, mp.Location.Z))

                ' --- 8. DxfSpline (Using netDxf for discretization) ---
            ElseIf TypeOf entity Is DxfSpline Then
                Dim dSpline As DxfSpline = CType(entity, DxfSpline)
                ' Only fit points are used to build the netDxf spline. A spline without fit points
                ' is reported as unsupported and yields no path.
                If dSpline.FitPoints.Count > 0 Then
                    Try
                        Dim keyPts As New List(Of Vector3)
                        For Each pt In dSpline.FitPoints
                            keyPts.Add(New Vector3(pt.X, pt.Y, 0))
                        Next

                        Dim ndxfSpline As New netDxf.Entities.Spline(keyPts)
                        ' The length of the straight polyline through the fit points stands in for
                        ' the curve length when sizing the sampling.
                        Dim totalLen As Double = 0
                        For k As Integer = 0 To keyPts.Count - 2
                            totalLen += Vector3.Distance(keyPts(k), keyPts(k + 1))
                        Next
                        Dim pointsCount As Integer = CInt(Math.Ceiling(totalLen / profileSampling))
                        ' At least 100 points. For example, a fit-point length of 30 with sampling
                        ' 0.5 gives 60, which is raised to 100.
                        If pointsCount < 100 Then pointsCount = 100

                        Dim discretized = ndxfSpline.PolygonalVertexes(pointsCount)
                        For Each v In discretized
                            currentProfil.Add(New Point3D(v.X, v.Y, 0))
                        Next
                    Catch
                        unsupportedTypes.Add("Spline Geometry Error")
                    End Try
                Else
                    unsupportedTypes.Add("Spline (No FitPoints)")
                End If

                ' --- UNSUPPORTED ENTITIES ---
            Else
                ' Other entity types are collected by class name and reported together after all
                ' entities are read.
                unsupportedTypes.Add(typeName)
            End If

            If currentProfil.Count > 0 Then
                ' The layer decides the role of the path. Layers 1 and 2 are normalized before
                ' storage, so each stored cutout is in clockwise order and starts at its leftmost
                ' point.
                Select Case layerName
                    Case "0", "PROFIL", "LAYER_0"
                        profileCandidates.Add(currentProfil)
                    Case "1", "LAYER_1"
                        ' currentProfil is passed ByRef, so when NormalizeCutout rotates the
                        ' points into a new list, that new list is what gets stored.
                        NormalizeCutout(currentProfil)
                        result.Cutouts.Add(currentProfil)
                    Case "2", "LAYER_2"
                        NormalizeCutout(currentProfil)
                        result.CutoutsExtrados.Add(currentProfil)
                    Case "3", "LAYER_3"
                        syncLines.Add(currentProfil)
                End Select
            End If
        Next        

        ' Signalement des entités non supportées
        If unsupportedTypes.Count > 0 Then
            ' One warning for the whole file, listing each distinct unsupported type once, joined
            ' by " : ".
            MessageBox.Show(My.Resources.Resource.unsupportedEntity & String.Join(" : ", unsupportedTypes), "Import DXF", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

        If profileCandidates.Count > 0 Then
            ' Find the longest path by perimeter
            Dim maxPerim As Double = -1
            ' Starting the maximum at -1 lets even a zero-perimeter candidate be chosen. When two
            ' perimeters are equal, the first one found wins, because the comparison is strict.
            Dim maxIdx As Integer = 0
            For i As Integer = 0 To profileCandidates.Count - 1
                Dim p As Double = CalculatePerimeter(profileCandidates(i))
                If p > maxPerim Then
                    maxPerim = p
                    maxIdx = i
                End If
            Next

            Dim mainPath As List(Of Point3D) = profileCandidates(maxIdx)
            profileCandidates.RemoveAt(maxIdx)

            ' ChainSegments with a single path only copies it, since there is nothing left to
            ' join. The orphan list passed here is thrown away.
            result.MainProfile = ChainSegments(New List(Of List(Of Point3D)) From {mainPath}, New List(Of List(Of Point3D))())

            ' Optional: Add orphans to layer 1
            If profileCandidates.Count > 0 AndAlso MessageBox.Show(String.Format(My.Resources.Resource.AddEntitiesToLayer1, profileCandidates.Count), "Import DXF", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                ' Reached only after the user accepts adding the remaining candidates as layer 1
                ' cutouts; if the user declines, they are dropped from the result.
                For Each o In profileCandidates
                    NormalizeCutout(o)
                    result.Cutouts.Add(o)
                Next
            End If
        End If

        ' Sort Cutouts by distance along the profile (X-axis for wings usually)

        If result.Cutouts.Count > 1 Then
            ' Sorted by each cutout's smallest X, so cutouts come in order along the chord. Every
            ' stored cutout holds at least one point, so Min always has a value.
            result.Cutouts = result.Cutouts.OrderBy(Function(list) list.Min(Function(p) p.X)).ToList()
        End If
        If result.CutoutsExtrados.Count > 1 Then
            result.CutoutsExtrados = result.CutoutsExtrados.OrderBy(Function(list) list.Min(Function(p) p.X)).ToList()
        End If

        ' --- Répartition des points de synchro sur le profil principal ---
        ProcessAndDispatchSyncLines(result, syncLines)

        Return result
    End Function

    ''' <summary>
    ''' Sums the segment lengths and always adds the segment from the last point back to the first,
    ''' so open paths are measured as if closed. For example, a line from (0,0) to (3,4) scores 10,
    ''' not 5. Fewer than two points give 0.
    ''' </summary>
    Private Shared Function CalculatePerimeter(ByVal points As List(Of Point3D)) As Double
        Dim perimeter As Double = 0
        If points.Count < 2 Then Return 0
        For i As Integer = 0 To points.Count - 2
            Dim d As Double = Math.Sqrt((points(i + 1).X - points(i).X) ^ 2 + (points(i + 1).Y - points(i).Y) ^ 2)
            perimeter += d
        Next
        ' Add closure segment
        perimeter += Math.Sqrt((points.Last().X - points.First().X) ^ 2 + (points.Last().Y - points.First().Y) ^ 2)
        Return perimeter
    End Function

    ''' <summary>
    ''' Joins paths greedily at the tail. It starts from the first path and keeps appending any
    ''' remaining path whose first or last point matches the current end within the IsSamePt
    ''' tolerance, reversing the path when it matches by its last point. The shared point is skipped
    ''' so it appears once. The loop stops when a full pass adds nothing. Paths removed from the
    ''' caller's unsorted list are consumed; any still left are appended to orphans. For example, A
    ''' (0,0)-(1,0) and B (2,0)-(1,0) give (0,0),(1,0),(2,0).
    ''' </summary>
    Public Shared Function ChainSegments(unsorted As List(Of List(Of Point3D)), ByRef orphans As List(Of List(Of Point3D))) As List(Of Point3D)
        Dim result As New List(Of Point3D)()
        If unsorted.Count = 0 Then Return result

        result.AddRange(unsorted(0))
        unsorted.RemoveAt(0)

        Dim changed As Boolean = True
        While changed AndAlso unsorted.Count > 0
            changed = False
            ' Only the tail grows, so a path that would attach to the start of the chain is never
            ' joined.
            Dim currentEnd As Point3D = result.Last()

            For i As Integer = 0 To unsorted.Count - 1
                Dim path = unsorted(i)
                If IsSamePt(path.First(), currentEnd) Then
                    result.AddRange(path.Skip(1))
                    ' Exiting right after the removal keeps the index loop valid, and the next
                    ' pass restarts the search from the new end.
                    unsorted.RemoveAt(i)
                    changed = True
                    Exit For
                ElseIf IsSamePt(path.Last(), currentEnd) Then
                    Dim reversedPath = New List(Of Point3D)(path)
                    reversedPath.Reverse()
                    result.AddRange(reversedPath.Skip(1))
                    unsorted.RemoveAt(i)
                    changed = True
                    Exit For
                End If
            Next
        End While

        If unsorted.Count > 0 Then
            orphans.AddRange(unsorted)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Compares X and Y separately against 0.1, so the tolerance region is a square rather than a
    ''' circle, and Z is ignored.
    ''' </summary>
    Private Shared Function IsSamePt(ByVal p1 As Point3D, ByVal p2 As Point3D) As Boolean
        ' Tolérance large car les tracés DXF peuvent être très imprécis
        Return (Math.Abs(p1.X - p2.X) < 0.1 AndAlso Math.Abs(p1.Y - p2.Y) < 0.1)
    End Function

    ''' <summary>
    ''' Turns a bulge segment into points on its arc. The included angle is 4·atan(|bulge|) and the
    ''' radius comes from the chord. The centre lies on the chord's perpendicular bisector, at the
    ''' radius minus the sagitta, on the left for a positive bulge. For p1=(0,0), p2=(2,0) and bulge
    ''' 1: the angle is π, r=1, the sagitta is 1 and the centre is (1,0). The start angle is π, and
    ''' the end angle 0 becomes 2π, so the arc passes through (1,-1). The result holds n+1 points,
    ''' both endpoints included.
    ''' </summary>
    Private Shared Function DiscretizeBulge(ByVal p1 As Point3D, ByVal p2 As Point3D, ByVal bulge As Double, ByVal sampling As Double) As List(Of Point3D)
        Dim res As New List(Of Point3D)
        Dim theta As Double = 4 * Math.Atan(Math.Abs(bulge))
        Dim chord As Double = Math.Sqrt((p2.X - p1.X) ^ 2 + (p2.Y - p1.Y) ^ 2)
        Dim r As Double = chord / (2 * Math.Sin(theta / 2))
        Dim h As Double = chord / 2 * Math.Abs(bulge)
        ' d is the signed distance from the chord midpoint to the centre. For bulges above 1 (arcs
        ' of more than half a turn), d goes negative and puts the centre on the other side of the
        ' chord.
        Dim d As Double = r - h

        Dim midX As Double = (p1.X + p2.X) / 2
        Dim midY As Double = (p1.Y + p2.Y) / 2

        Dim dir As Integer = If(bulge > 0, 1, -1)
        Dim cX As Double = midX - dir * (p2.Y - p1.Y) * (d / chord)
        Dim cY As Double = midY + dir * (p2.X - p1.X) * (d / chord)

        Dim sA As Double = Math.Atan2(p1.Y - cY, p1.X - cX)
        Dim eA As Double = Math.Atan2(p2.Y - cY, p2.X - cX)

        ' A positive bulge runs counterclockwise, so the end angle is pushed above the start. A
        ' negative bulge runs clockwise, so the start is pushed above the end and the angle
        ' decreases along the loop.
        If bulge > 0 Then
            If eA <= sA Then eA += 2 * Math.PI
        Else
            If sA <= eA Then sA += 2 * Math.PI
        End If

        ' Segment count is the arc length divided by the sampling, with at least 5 segments.
        Dim n As Integer = CInt(Math.Ceiling(r * Math.Abs(eA - sA) / sampling))
        If n < 5 Then n = 5

        For i As Integer = 0 To n
            Dim a As Double = sA + (eA - sA) * (i / n)
            res.Add(New Point3D(cX + r * Math.Cos(a), cY + r * Math.Sin(a), 0))
        Next
        Return res
    End Function

    Private Shared Function DiscretizeCircle(ByVal x As Double, ByVal y As Double, ByVal r As Double, ByVal sampling As Double) As List(Of Point3D)
        Dim res As New List(Of Point3D)
        ' Builds n+1 points from angle 0 to 2π, so the last point repeats the first and the path
        ' comes back closed. At least 40 segments are used.
        Dim n As Integer = CInt(Math.Ceiling(2 * Math.PI * r / sampling))
        If n < 40 Then n = 40
        For i As Integer = 0 To n
            Dim a As Double = 2 * Math.PI * i / n
            res.Add(New Point3D(x + r * Math.Cos(a), y + r * Math.Sin(a), 0))
        Next
        Return res
    End Function

    Private Shared Function DiscretizeArc(ByVal x As Double, ByVal y As Double, ByVal r As Double, ByVal sA As Double, ByVal eA As Double, ByVal sampling As Double) As List(Of Point3D)
        Dim res As New List(Of Point3D)
        ' Sweep in degrees, counterclockwise. A wrap past 0° is corrected: start 350 and end 10
        ' give -340 + 360 = 20. Equal angles give a full 360.
        Dim newEndAngle = eA - sA
        If newEndAngle <= 0 Then newEndAngle += 360

        Dim n As Integer = CInt(Math.Ceiling(r * (newEndAngle * Math.PI / 180) / sampling))
        ' At least 10 segments. For example, r=5 over 20° with sampling 0.5 gives about 3.49,
        ' rounded up to 4, then raised to 10.
        If n < 10 Then n = 10
        For i As Integer = 0 To n
            Dim a As Double = (sA + newEndAngle * (i / n)) * Math.PI / 180
            res.Add(New Point3D(x + r * Math.Cos(a), y + r * Math.Sin(a), 0))
        Next
        Return res
    End Function

    Private Shared Function DiscretizeEllipse(ByVal x As Double, ByVal y As Double, ByVal rMaj As Double, ByVal rMin As Double, ByVal sampling As Double,
                                              ByVal rotation As Double, ByVal startParam As Double, ByVal endParam As Double) As List(Of Point3D)
        Dim res As New List(Of Point3D)
        ' Approximation de Ramanujan pour le périmètre
        Dim h = Math.Pow(rMaj - rMin, 2) / Math.Pow(rMaj + rMin, 2)
        ' Used only to size the sample count, with at least 40 segments. For a circle (rMaj=rMin),
        ' h is 0 and the formula gives 2πr.
        Dim perimeter = Math.PI * (rMaj + rMin) * (1 + (3 * h) / (10 + Math.Sqrt(4 - 3 * h)))
        Dim n As Integer = CInt(Math.Ceiling(perimeter / sampling))
        If n < 40 Then n = 40

        ' The parameter runs counterclockwise from start to end, as for arcs; equal parameters
        ' give the whole ellipse.
        Dim sweep = endParam - startParam
        If sweep <= 0 Then sweep += 2 * Math.PI
        ' Parameters are in radians, unlike DiscretizeArc's degrees. Each t is applied to the
        ' unrotated axes, then the point is rotated by the major-axis angle and shifted to the
        ' centre.
        For i As Integer = 0 To n
            Dim t As Double = startParam + (sweep * i) / n
            Dim u As Double = rMaj * Math.Cos(t), v As Double = rMin * Math.Sin(t)
            res.Add(New Point3D(x + u * Math.Cos(rotation) - v * Math.Sin(rotation), y + u * Math.Sin(rotation) + v * Math.Cos(rotation), 0))
        Next
        Return res
    End Function

    ''' <summary>
    ''' Ramène chaque ligne synchrone sur le point le plus proche du profil principal
    ''' et l'affecte à l'Extrados ou à l'Intrados selon la séparation moyenne en Y.
    ''' </summary>
    Private Shared Sub ProcessAndDispatchSyncLines(ByRef data As WingDxfData, ByVal rawSyncLines As List(Of List(Of Point3D)))
        ' Does nothing without a usable main profile, so sync lines are dropped when no profile
        ' layer was read.
        If data.MainProfile.Count < 2 OrElse rawSyncLines.Count = 0 Then Return

        ' 1. Trouver la séparation moyenne en Y du profil
        Dim minY As Double = data.MainProfile.Min(Function(p) p.Y)
        Dim maxY As Double = data.MainProfile.Max(Function(p) p.Y)
        ' Points at or above the middle of the Y range count as extrados and the rest as intrados.
        ' For example, Y from -1 to 3 splits at 1.
        Dim splitY As Double = (minY + maxY) / 2

        Dim extrados = data.MainProfile.Where(Function(p) p.Y >= splitY).ToList()
        Dim intrados = data.MainProfile.Where(Function(p) p.Y < splitY).ToList()

        ' Filled through GetMinDist's ByRef argument.
        Dim closestMainPoint As Point3D = Nothing
        Dim closestStart As Point3D = Nothing
        Dim closestEnd As Point3D = Nothing
        Dim dMin As Double

        For Each syncPath In rawSyncLines
            ' 2. Déterminer si la ligne va plutôt vers l'Extrados ou l'Intrados
            ' On prend le point le plus proche sur le profil correspondant
            dMin = Double.MaxValue

            ' Layer 3 paths always hold at least one point, since empty ones are never stored. For
            ' a line or polyline, only the two ends are tested, and the profile point nearest the
            ' closer end is kept; intermediate points play no part.
            If syncPath.Count >= 2 Then
                ' Cas 1 : On a un segment clairement tracé (Ligne DXF ou Polyline simple voire complexe). On évalue sur les 2 points de bout.
                Dim dA As Double = GetMinDist(syncPath(0), data.MainProfile, closestStart)
                Dim dB As Double = GetMinDist(syncPath.Last(), data.MainProfile, closestEnd)
                closestMainPoint = If(dA < dB, closestStart, closestEnd)
                dMin = Math.Min(dA, dB)
            Else
                ' Cas 2 : On a un seul point
                dMin = GetMinDist(syncPath(0), data.MainProfile, closestMainPoint)
            End If

            ' Sync entities farther than 2 units from every profile point are skipped without
            ' notice.
            If dMin < 2.0 Then ' La ligne touche ou est très proche du profil (Tolérance de 2 unités pour ignorer le bruit)
                ' Distance min de ce point vers l'extrados vs l'intrados
                Dim dToExtrados = GetMinDist(closestMainPoint, extrados)
                Dim dToIntrados = GetMinDist(closestMainPoint, intrados)

                ' closestMainPoint is itself a profile point, so its distance to its own half is
                ' 0. The test therefore amounts to checking whether its Y is at least splitY.
                If dToExtrados < dToIntrados Then
                    data.SyncPointsExtrados.Add(closestMainPoint)
                Else
                    data.SyncPointsIntrados.Add(closestMainPoint)
                End If
            End If
        Next

        ' Tri du parcours par ordre croissant X (du Bord d'Attaque ba au Bord de Fuite bf)
        data.SyncPointsExtrados = data.SyncPointsExtrados.OrderBy(Function(p) p.X).ToList()
        ' Both lists are rebuilt in X order, so the order of entities in the file does not affect
        ' the result.
        data.SyncPointsIntrados = data.SyncPointsIntrados.OrderBy(Function(p) p.X).ToList()
    End Sub

    ''' <summary>
    ''' A plain nearest-point search over profile vertices, not segments. For an empty list it
    ''' returns Double.MaxValue and leaves closest untouched. On ties the first point is kept.
    ''' </summary>
    Private Shared Function GetMinDist(pt As Point3D, profile As List(Of Point3D), Optional ByRef closest As Point3D = Nothing) As Double
        Dim min As Double = Double.MaxValue
        For Each p In profile
            Dim d = Math.Sqrt((p.X - pt.X) ^ 2 + (p.Y - pt.Y) ^ 2)
            If d < min Then
                min = d
                closest = p
            End If
        Next
        Return min
    End Function

    ''' <summary>
    ''' Shoelace formula, wrapping around to the first point. It is positive for counterclockwise
    ''' order with Y up; for example, (0,0),(1,0),(1,1),(0,1) gives 1.
    ''' </summary>
    Private Shared Function GetPolygonArea(pts As List(Of Point3D)) As Double
        Dim area As Double = 0
        For i As Integer = 0 To pts.Count - 1
            Dim j As Integer = (i + 1) Mod pts.Count
            area += (pts(i).X * pts(j).Y) - (pts(j).X * pts(i).Y)
        Next
        Return area / 2
    End Function

    ''' <summary>
    ''' Puts a cutout into a fixed form: clockwise order, then rotated to begin at its leftmost
    ''' point (the first one when X values are equal). Lists with fewer than three points are left
    ''' as they are.
    ''' </summary>
    Public Shared Sub NormalizeCutout(ByRef pts As List(Of Point3D))
        If pts Is Nothing OrElse pts.Count < 3 Then Return

        If GetPolygonArea(pts) > 0 Then
            ' Reverses in place, so the caller's list changes even when no rotation follows.
            pts.Reverse()
        End If

        Dim minX As Double = Double.MaxValue
        Dim idx As Integer = 0
        For i As Integer = 0 To pts.Count - 1
            If pts(i).X < minX Then
                minX = pts(i).X
                idx = i
            End If
        Next

        ' The rotated list is a new list, and ByRef lets it replace the caller's variable. For
        ' example, a leftmost point at index 2 of 5 gives the order 2,3,4,0,1, then point 2 again
        ' if the ends differ by more than 0.001. With idx 0, no closing point is added.
        If idx > 0 Then
            Dim reordered = pts.Skip(idx).Concat(pts.Take(idx)).ToList()
            If Math.Sqrt((reordered.First().X - reordered.Last().X) ^ 2 + (reordered.First().Y - reordered.Last().Y) ^ 2) > 0.001 Then
                reordered.Add(reordered.First())
            End If
            pts = reordered
        End If
    End Sub

End Class
