' Exports the root and tip sections of a swept wing as two DXF outlines after a conical
' projection. Each surface (extrados and intrados) is shifted by the stock margin and rotated by
' the sweep angle, which places the root in plane Z=0 and the tip in plane Z=wingSpan. Each root
' point is then paired with a tip point at the same X, or with a point on the trailing-edge line
' beyond the tip's chord. The line through each pair is extended to the planes Z=0 and Z=zMin. The
' projected points, with Y clamped, become closed 2D polylines in two files. The button handler
' turns the sweep and wing length read from the form into an angle before starting an export.
Imports IxMilia.Dxf
Imports IxMilia.Dxf.Entities
Imports System.IO
Imports netDxf.Units
Imports netDxf.Entities
Imports netDxf.Tables
Imports netDxf
Imports System.Linq


Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' fleche is a sweep angle in degrees. It reads the form's profile lists, wingSpan and text
    ''' boxes, and writes files only if the save dialog is confirmed.
    ''' </summary>
    Public Sub ExporterDxfProjeteDelta(fleche As Double)

        ' Val reads the leading number with a dot as decimal separator and yields 0 on text that
        ' does not start with a number, so a bad margin silently means no shift.
        Dim stockRLMargin As Double = Val(txtStockRLMargin.Text)

        ' Root sections are pinned to Z=0 and tip sections to Z=wingSpan. ProjeterProfilsConique
        ' relies on this when it interpolates between them.
        Dim extradosRootRot = AppliquerRotation(rootExtrados.Select(Function(p) New Point3D(p.X + stockRLMargin, p.Y, p.Z)).ToList(), fleche, 0)
        Dim intradosRootRot = AppliquerRotation(rootIntrados.Select(Function(p) New Point3D(p.X + stockRLMargin, p.Y, p.Z)).ToList(), fleche, 0)
        Dim extradosTipRot = AppliquerRotation(tipExtrados.Select(Function(p) New Point3D(p.X + stockRLMargin, p.Y, p.Z)).ToList(), fleche, wingSpan)
        Dim intradosTipRot = AppliquerRotation(tipIntrados.Select(Function(p) New Point3D(p.X + stockRLMargin, p.Y, p.Z)).ToList(), fleche, wingSpan)
        VerifierOrdreProfils(extradosRootRot, intradosRootRot, extradosTipRot, intradosTipRot)

        Dim angleRad As Double = fleche * Math.PI / 180.0
        ' For example, with wingSpan 500, a root chord of 200 and a sweep of 30°, zMin is
        ' 500·0.866 + 200·0.5 = 533. CDbl throws on a non-numeric chord, unlike Val above.
        Dim zMin As Double = wingSpan * Math.Cos(angleRad) + CDbl(txtRootChord.Text) * Math.Sin(angleRad)

        ' Item1 of each result holds the points in plane Z=0 and Item2 the points in plane Z=zMin.
        ' Both lists have the same count and order.
        Dim extradosProj = ProjeterProfilsConique(extradosRootRot, extradosTipRot, zMin)
        Dim intradosProj = ProjeterProfilsConique(intradosRootRot, intradosTipRot, zMin)

        Using saveFileDialog As New SaveFileDialog()
            saveFileDialog.Filter = "Fichiers DXF (*.dxf)|*.dxf"
            saveFileDialog.FileName = "Delta.dxf"
            If saveFileDialog.ShowDialog() = DialogResult.OK Then
                Dim filePath As String = saveFileDialog.FileName
                ' For example, "C:\out\Delta.dxf" also produces "C:\out\Delta_Tip.dxf" next to it.
                Dim filePathTip As String = Path.Combine(Path.GetDirectoryName(filePath), Path.GetFileNameWithoutExtension(filePath) & "_Tip.dxf")
                Dim dxfdocRoot As New DxfDocument()
                Dim dxfdocTip As New DxfDocument()
                Dim defaultLayer As New Layer("0")
                dxfdocRoot.Layers.Add(defaultLayer)
                dxfdocTip.Layers.Add(defaultLayer)

                Dim contourRoot As List(Of Point3D)
                ' The upper surface runs forward in X and the lower surface comes back, so joining
                ' them gives one loop around the section. The polyline's IsClosed flag joins the
                ' last point back to the first.
                Dim extradosSorted = extradosProj.Item1.OrderBy(Function(p) p.X).ToList()
                Dim intradosSorted = intradosProj.Item1.OrderByDescending(Function(p) p.X).ToList()
                contourRoot = extradosSorted.Concat(intradosSorted).ToList()

                Dim polylineRoot = CreerPolyline2D(contourRoot.Select(Function(p) New Vector3(p.X, p.Y, p.Z)).ToList(), True, defaultLayer)
                dxfdocRoot.Entities.Add(polylineRoot)


                Dim contourTip As List(Of Point3D)
                Dim extradosSortedTip = extradosProj.Item2.OrderBy(Function(p) p.X).ToList()
                Dim intradosSortedTip = intradosProj.Item2.OrderByDescending(Function(p) p.X).ToList()
                contourTip = extradosSortedTip.Concat(intradosSortedTip).ToList()


                Dim polylineTip = CreerPolyline2D(contourTip.Select(Function(p) New Vector3(p.X, p.Y, p.Z)).ToList(), True, defaultLayer)

                dxfdocTip.Entities.Add(polylineTip)

                dxfdocRoot.Save(filePath)
                dxfdocTip.Save(filePathTip)

                Dim racineFile As String = Path.GetFileName(filePath)
                Dim TipFile As String = Path.GetFileName(filePathTip)

                MessageBox.Show("Export dxf :" & vbCrLf & "Root : " & racineFile & vbCrLf & "Tip : " & TipFile)

            End If
        End Using
    End Sub

    Private Sub VerifierOrdreProfils(rootExt As List(Of Point3D), rootInt As List(Of Point3D), tipExt As List(Of Point3D), tipInt As List(Of Point3D))
        Dim profilsAVerifier = New Dictionary(Of String, List(Of Point3D)) From {
            {"RootExt", rootExt},
            {"RootInt", rootInt},
            {"TipExt", tipExt},
            {"TipInt", tipInt}
        }
        For Each kvp In profilsAVerifier

            Dim points = kvp.Value

            If points IsNot Nothing AndAlso points.Count >= 10 Then
                Dim p1 As Point3D = points(0)
                Dim p10 As Point3D = points(9)
                Dim deltaY As Double = p10.Y - p1.Y

                If Math.Abs(deltaY) < 0.01 Then

                Else

                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Both lists are assumed to run in increasing X, and the root is walked point by point. The
    ''' result has one output point per root point, plus an inserted trailing-edge point when one is
    ''' needed, plus one final closing point. Empty lists throw at the first index access.
    ''' </summary>
    Public Function ProjeterProfilsConique(rootList As List(Of Point3D), tipList As List(Of Point3D), zMin As Double) As (List(Of Point3D), List(Of Point3D))

        Dim resultatZ0 As New List(Of Point3D)
        Dim resultatZMin As New List(Of Point3D)

        ' The first point of each list becomes Y=0, so root and tip are compared by shape rather
        ' than by absolute height.
        Dim rootY As Double = rootList(0).Y
        Dim tipY As Double = tipList(0).Y


        Dim rootNormalises As New List(Of Point3D)
        Dim tipNormalises As New List(Of Point3D)


        For Each p In rootList
            rootNormalises.Add(New Point3D(p.X, p.Y - rootY, p.Z))
        Next
        For Each p In tipList
            tipNormalises.Add(New Point3D(p.X, p.Y - tipY, p.Z))
        Next


        ' The last point of each list is taken as its trailing edge.
        Dim bout_fuite_Tip As Point3D = tipNormalises.Last()
        Dim bout_fuite_Root As Point3D = rootNormalises.Last()


        Dim indexRoot As Integer = 0
        Dim bfInserted As Boolean = False

        While indexRoot < rootNormalises.Count
            Dim pointRoot As Point3D = rootNormalises(indexRoot)
            Dim pointTip As Point3D
            ' This runs once, at the first root point past the tip's trailing edge. A point
            ' exactly at that X is inserted so the pairing switches cleanly from the tip profile
            ' to the trailing-edge line.
            If Not bfInserted AndAlso pointRoot.X > bout_fuite_Tip.X Then

                If indexRoot > 0 Then
                    Dim prev As Point3D = rootNormalises(indexRoot - 1)
                    Dim curr As Point3D = pointRoot
                    If Math.Abs(prev.X - bout_fuite_Tip.X) > 0.0001 Then
                        ' For example, with the tip edge at X=100 and root neighbours at X=90 and
                        ' X=110, factor is 0.5 and the inserted Y and Z are the midpoints. After
                        ' the insert, indexRoot points at the new point, and the original point is
                        ' handled on the next pass.
                        Dim factor As Double = (bout_fuite_Tip.X - prev.X) / (curr.X - prev.X)
                        Dim yi As Double = prev.Y + factor * (curr.Y - prev.Y)
                        Dim zi As Double = prev.Z + factor * (curr.Z - prev.Z)
                        Dim intersection As New Point3D(bout_fuite_Tip.X, yi, zi)
                        rootNormalises.Insert(indexRoot, intersection)
                        pointRoot = rootNormalises(indexRoot)
                    End If
                End If
                bfInserted = True
            End If
            ' Root points inside the tip's chord pair with the tip profile at the same X. Points
            ' beyond it pair with a virtual point on the line from the tip trailing edge to the
            ' root trailing edge.
            If pointRoot.X <= bout_fuite_Tip.X Then
                pointTip = TrouverPointParX(tipNormalises, pointRoot.X)
            Else
                pointTip = ObtenirPointVirtuelSurBF(bout_fuite_Tip, bout_fuite_Root, pointRoot.X)
            End If
            ' Y is limited to ±50 after projection, which holds extreme extrapolations to a
            ' bounded band.
            Dim pointProjeteSurZMin = IntersecterDroitePlansZ(pointRoot, pointTip, zMin)
            Dim pointZ0Clamped As Point3D = ClampPointYDirect(pointProjeteSurZMin.Item1)
            Dim pointZMinClamped As Point3D = ClampPointYDirect(pointProjeteSurZMin.Item2)
            resultatZ0.Add(pointZ0Clamped)
            resultatZMin.Add(pointZMinClamped)
            indexRoot += 1
        End While

        ' A final point at Y=0, 0.1 beyond the largest X of either plane, is added to both lists
        ' so both outlines end on the same axis point.
        Dim xMaxPossible As Double = Math.Max(resultatZ0.Max(Function(p) p.X), resultatZMin.Max(Function(p) p.X))
        Dim pointZ0Ultime = New Point3D(xMaxPossible + 0.1, 0, 0)
        Dim pointZMinUltime = New Point3D(xMaxPossible + 0.1, 0, zMin)
        resultatZ0.Add(pointZ0Ultime)
        resultatZMin.Add(pointZMinUltime)

        Return (resultatZ0, resultatZMin)

    End Function


    ''' <summary>
    ''' For example, Y=72 becomes 50 and Y=-60 becomes -50. X and Z are kept.
    ''' </summary>
    Private Function ClampPointYDirect(point As Point3D) As Point3D
        Const MAX_Y As Double = 50.0
        Dim yClamped As Double = point.Y
        If point.Y > MAX_Y Then
            yClamped = MAX_Y
        ElseIf point.Y < -MAX_Y Then
            yClamped = -MAX_Y
        End If
        Return New Point3D(point.X, yClamped, point.Z)
    End Function


    ''' <summary>
    ''' Treats the line as R + t·(T−R) and solves for t where Z equals 0 and where Z equals zMin.
    ''' With R.Z=0 and T.Z=500, zMin=533 gives t≈1.066, which extrapolates a little beyond the tip.
    ''' </summary>
    Public Function IntersecterDroitePlansZ(R As Point3D, T As Point3D, zMin As Double) As (Point3D, Point3D)
        Dim dx As Double = T.X - R.X
        Dim dy As Double = T.Y - R.Y
        Dim dz As Double = T.Z - R.Z


        ' A nearly flat segment gets a tiny positive dz instead of a division by zero. This yields
        ' very large t values, which ClampPointYDirect then bounds in Y.
        If Math.Abs(dz) < 0.00001 Then
            dz = 0.00001
        End If

        Dim t_zero As Double = -R.Z / dz

        Dim x_zero As Double = R.X + t_zero * dx
        Dim y_zero As Double = R.Y + t_zero * dy
        Dim point_Z0 As New Point3D(x_zero, y_zero, 0)

        Dim t_zmin As Double = (zMin - R.Z) / dz

        Dim x_zmin As Double = R.X + t_zmin * dx
        Dim y_zmin As Double = R.Y + t_zmin * dy
        Dim point_ZMin As New Point3D(x_zmin, y_zmin, zMin)

        Return (point_Z0, point_ZMin)
    End Function

    ''' <summary>
    ''' Interpolates, or extrapolates when targetX lies outside the two edges, along the line from
    ''' the tip trailing edge to the root trailing edge, using X as the parameter.
    ''' </summary>
    Public Function ObtenirPointVirtuelSurBF(bfTip As Point3D, bfRoot As Point3D, targetX As Double) As Point3D
        Dim dx As Double = bfRoot.X - bfTip.X
        Dim dy As Double = bfRoot.Y - bfTip.Y
        Dim dz As Double = bfRoot.Z - bfTip.Z

        ' When both edges share an X, the line cannot be parameterised by X, so the root edge's Y
        ' and Z are returned.
        If Math.Abs(dx) < 0.00001 Then
            Return New Point3D(targetX, bfRoot.Y, bfRoot.Z)
        End If

        Dim t As Double = (targetX - bfTip.X) / dx

        Dim newY As Double = bfTip.Y + t * dy
        Dim newZ As Double = bfTip.Z + t * dz

        Return New Point3D(targetX, newY, newZ)
    End Function

    ''' <summary>
    ''' Outside the range of the list, the nearest end point is returned unchanged. Inside it, Y and
    ''' Z are interpolated linearly in the first segment whose X values bracket xCible.
    ''' </summary>
    Private Function TrouverPointParX(pts As List(Of Point3D), xCible As Double) As Point3D

        If xCible <= pts.First().X Then Return pts.First()
        If xCible >= pts.Last().X Then Return pts.Last()

        For i As Integer = 0 To pts.Count - 2

            If xCible >= pts(i).X AndAlso xCible <= pts(i + 1).X Then

                Dim diff As Double = pts(i + 1).X - pts(i).X
                ' A segment with two points at the same X returns its first point.
                If Math.Abs(diff) < 0.00001 Then Return pts(i)

                Dim f As Double = (xCible - pts(i).X) / diff
                Return New Point3D(xCible, pts(i).Y + f * (pts(i + 1).Y - pts(i).Y), pts(i).Z + f * (pts(i + 1).Z - pts(i).Z))
            End If
        Next

        Return pts.Last()
    End Function

    ''' <summary>
    ''' Rotates in the XZ plane by −angleDeg. For example, at 30° the point (100, 5, 0) gets X =
    ''' 100·0.866 = 86.6. The result's Z is set to zPos, so each section lies in a fixed plane.
    ''' </summary>
    Public Function AppliquerRotation(liste As List(Of Point3D), angleDeg As Double, zPos As Double) As List(Of Point3D)
        Dim angleRad As Double = -angleDeg * Math.PI / 180.0

        Dim cosA As Double = Math.Cos(angleRad)
        Dim sinA As Double = Math.Sin(angleRad)

        Return liste.Select(Function(p)
                                Dim newX = (p.X * cosA) - (p.Z * sinA)
                                Dim newY = p.Y
                                Dim newZ = (p.X * sinA) + (p.Z * cosA)

                                Return New Point3D(newX, newY, zPos)
                            End Function).ToList()
    End Function

    ''' <summary>
    ''' Only X and Y are used, so each outline is drawn flat in its own file whatever its projected
    ''' Z.
    ''' </summary>
    Private Function CreerPolyline2D(points As List(Of Vector3), fermerForme As Boolean, calque As Layer) As netDxf.Entities.Polyline2D
        Dim vertices As New List(Of Polyline2DVertex)
        For Each pt In points
            vertices.Add(New Polyline2DVertex(pt.X, pt.Y))
        Next
        Dim polyline2D As New netDxf.Entities.Polyline2D(vertices) With {
            .IsClosed = fermerForme
        }
        polyline2D.Layer = calque
        Return polyline2D
    End Function

    ''' <summary>
    ''' Reads the sweep as a distance along the wing length and turns it into a leading-edge angle
    ''' for the export.
    ''' </summary>
    Private Sub DeltaWingFromLE_Click(sender As Object, e As EventArgs) Handles DeltaWingFromLE.Click
        Dim flecheMm As Double = 0

        ' Commas become dots before parsing with the invariant culture, so "12.5" and "12,5" both
        ' read as 12.5 whatever the system's decimal separator.
        If txtBackSweep IsNot Nothing AndAlso Double.TryParse(txtBackSweep.Text.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, flecheMm) Then

            Dim envergure As Double = 0
            Double.TryParse(txtWingLength.Text.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, envergure)

            ' Calcul de l’angle du Leading Edge
            Dim angleLEDegrees As Double = 0
            If envergure > 0 Then
                ' For example, a sweep of 100 over a length of 200 gives atan(0.5) ≈ 26.57°. An
                ' unreadable or zero length leaves the angle at 0.
                angleLEDegrees = Math.Atan(flecheMm / envergure) * (180 / Math.PI)
            End If

            ' Curseur d’attente
            Me.Cursor = Cursors.WaitCursor

            ' Any exception from the export is shown to the user, and Finally restores the cursor
            ' on both success and failure.
            Try
                ExporterDatProjeteDelta(angleLEDegrees)
            Catch ex As Exception
                MessageBox.Show(String.Format("Erreur : {0}", ex.Message))
            Finally
                Me.Cursor = Cursors.Default
            End Try

        Else
            MessageBox.Show("Valeur de flèche invalide.")
        End If
    End Sub
End Class
