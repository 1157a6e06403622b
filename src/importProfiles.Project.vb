' Draws the hot-wire preview, saves and loads projects, and finds where cutouts meet a wing skin.
' RenderInterpolatedWire reads the wing and wire lengths, sets up a shared oblique projection, and
' draws three layers on a fresh bitmap: the static background, the trail up to currentStepIndex,
' then the current wire. It hands the bitmap to picVisu3d. SaveProject writes a text file of
' "[SECTION]" header lines, each followed by one data line. OpenProject clears all data first,
' then refills text boxes and lists by tracking the current header, and only then recomputes
' geometry while _isUpdating is set. GetInsertionIndices maps each cutout to one skin index.
Imports System.IO
Imports IxMilia.Dxf
Imports IxMilia.Dxf.Entities
Imports netDxf
Imports netDxf.Entities
Imports Clipper2Lib
Imports System.Text
Imports System.Globalization


Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' posG and posD are the two wire ends, drawn at depths zG and zD outside the wing faces. Each
    ''' call builds a complete new frame and swaps it into picVisu3d.
    ''' </summary>
    Private Sub RenderInterpolatedWire(posG As Point3D, posD As Point3D)
        ' GetDouble yields 0 for empty or unparseable text, so a blank field acts as a zero
        ' length.
        Dim wingLength = GetDouble(txtWingLength.Text)
        Dim wireLength = GetDouble(txtWireLength.Text)

        ' L'excédent est la différence entre le fil et l'aile
        ' On répartit l'excédent de facon égale sur chaque borne de filament
        ' L'excédent se fait vers l'extérieur.
        Dim dr = (wireLength - wingLength) / 2
        ' The wire ends sit outside the wing faces. Example: wire 1000 and wing 800 give zG = -100
        ' and zD = 900, so the root face at 0 and the tip face at 800 lie between them.
        Dim zG As Double = -dr
        Dim zD As Double = wingLength + dr
        ' 2. PRÉPARATION DU DESSIN (Bitmap temporaire)
        Dim img As New Bitmap(picVisu3d.Width, picVisu3d.Height)
        ' Using disposes only the Graphics; img outlives this block because it becomes the
        ' PictureBox image.
        Using g As Graphics = Graphics.FromImage(img)
            g.Clear(Color.FromArgb(20, 20, 20))
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            ' Configuration de la vue 3D
            Dim cx As Double = picVisu3d.Width / 2 + offset3D.X
            ' cx and cy are the screen origin: the picture centre shifted by the pan offset3D.
            Dim cy As Double = picVisu3d.Height / 2 + offset3D.Y
            ' zoom3D is damped by 0.8 to give the pixels per model unit.
            Dim sc As Double = zoom3D * 0.8

            ' This is an oblique projection: X goes right, while Y, the point's own Z and the
            ' depth zabs all add upward, since screen Y grows downward. Example: with sc 1, point
            ' (10, 5, 0) at zabs 900 lands at (cx + 10, cy - 905).
            Dim Project = Function(p3d As Point3D, zabs As Double) As PointF
                              Return New PointF(cx + (p3d.X * sc), cy - ((p3d.Y + p3d.Z + zabs) * sc))
                          End Function

            ' 3. DESSINER LES ÉLÉMENTS STATIQUES (Ailes, guides...)
            DrawStaticBackground(g, Project, wingLength, zG, zD)

            ' 4. CALCUL DE L'INTERPOLATION (Opposé linéaire)
            Dim ratio As Double = dr / wireLength
            ' ratio is the share of the wire outside each wing face. Example: wire 1000 and wing
            ' 800 give dr 100 and ratio 0.1. Moving that share in from each end lands where the
            ' wire crosses the root plane (z = 0) and the tip plane (z = wingLength).
            Dim xG_opp As Double = posG.X + (posD.X - posG.X) * ratio
            ' Each side moves toward the other by the same ratio, so both face points lie on the
            ' straight wire between posG and posD.
            Dim yG_opp As Double = posG.Y + (posD.Y - posG.Y) * ratio
            Dim xD_opp As Double = posD.X + (posG.X - posD.X) * ratio
            Dim yD_opp As Double = posD.Y + (posG.Y - posD.Y) * ratio

            ' 5. DESSINER LES TRACÉS RÉELS (Pendant le GCode)
            ' Note : On synchronise avec l'index de la simulation (currentStepIndex)
            If currentStepIndex > 1 Then
                ' The trail is drawn only from step 2 onward, so it starts with at least three
                ' points per side.
                DrawRealPaths(g, Project, ratio, wingLength, zG, zD)
            End If

            ' 6. DESSINER LE FIL DE COUPE (Opposé)
            ' C'est ce que l'utilisateur doit surveiller pour ne pas toucher l'extrados
            Using fOpp As New Pen(Color.White, 1.2F)
                Using trailPen As New Pen(Color.FromArgb(100, Color.Cyan), 1.5F) ' Transparence pour l'effet de traîne
                    ' The wire itself joins the true ends, placed at their outside depths zG and
                    ' zD.
                    Dim ptGF As PointF = Project(posG, zG)
                    Dim ptDF As PointF = Project(posD, zD)

                    ' The interpolated points are placed on the faces: the root at depth 0 and the
                    ' tip at wingLength.
                    Dim ptGOpp As PointF = Project(New Point3D(xG_opp, yG_opp, 0), 0)
                    Dim ptDOpp As PointF = Project(New Point3D(xD_opp, yD_opp, 0), wingLength)

                    ' Ligne de coupe perpendiculaire
                    g.DrawLine(fOpp, ptGF, ptDF)

                    ' Points de contact sur l'emplanture
                    g.FillEllipse(Brushes.Yellow, ptGF.X - 2, ptGF.Y - 2, 4, 4)
                    ' Each dot is a 4-pixel circle; the -2 offset centres it on the point.
                    g.FillEllipse(Brushes.Yellow, ptDF.X - 2, ptDF.Y - 2, 4, 4)

                    ' Points de contact sur l'aile opposée (Interpolés)
                    g.FillEllipse(Brushes.Cyan, ptGOpp.X - 2, ptGOpp.Y - 2, 4, 4)
                    ' Cyan dots mark where the wire crosses the wing faces; yellow dots mark its
                    ' ends.
                    g.FillEllipse(Brushes.Cyan, ptDOpp.X - 2, ptDOpp.Y - 2, 4, 4)
                End Using
            End Using
        End Using

        ' 7. AFFICHAGE
        If picVisu3d.Image IsNot Nothing Then picVisu3d.Image.Dispose()
        ' The previous bitmap is disposed before the new one is assigned, so each frame frees the
        ' last one.
        picVisu3d.Image = img
    End Sub

    ''' <summary>
    ''' Builds the trail of face crossings for every step from 0 through currentStepIndex.
    ''' gcodePathG and gcodePathD must each hold at least currentStepIndex + 1 points. It uses the
    ''' same interpolation as RenderInterpolatedWire, so a change to one must be mirrored in the
    ''' other.
    ''' </summary>
    Private Sub DrawRealPaths(g As Graphics, projectFunc As Func(Of Point3D, Double, PointF), ratio As Double, wSpan As Double, zG As Double, zD As Double)
        Dim pListG As New List(Of PointF)
        Dim pListD As New List(Of PointF)

        ' On récupère les positions interpolées jusqu'à l'index actuel
        For i As Integer = 0 To currentStepIndex
            Dim tG As Point3D = gcodePathG(i)
            Dim tD As Point3D = gcodePathD(i)

            ' Interpolation à la volée
            Dim xG_o As Double = tG.X + (tD.X - tG.X) * ratio
            Dim yG_o As Double = tG.Y + (tD.Y - tG.Y) * ratio
            Dim xD_o As Double = tD.X + (tG.X - tD.X) * ratio
            Dim yD_o As Double = tD.Y + (tG.Y - tD.Y) * ratio

            ' Left crossings go on the root face at depth 0, and right crossings on the tip face
            ' at wSpan.
            pListG.Add(projectFunc(New Point3D(xG_o, yG_o, 0), 0))
            pListD.Add(projectFunc(New Point3D(xD_o, yD_o, 0), wSpan))
        Next

        Using pPath As New Pen(Color.FromArgb(150, Color.Cyan), 1.0F)
            ' DrawLines needs at least two points, hence the count guards.
            If pListG.Count > 1 Then g.DrawLines(pPath, pListG.ToArray())
            If pListD.Count > 1 Then g.DrawLines(pPath, pListD.ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' Draws the full carriage paths at their outside depths zG and zD in translucent lime. It
    ''' draws the root and tip extrados outlines on their faces, at 0 and wSpan, in gray.
    ''' </summary>
    Private Sub DrawStaticBackground(g As Graphics, projectFunc As Func(Of Point3D, Double, PointF), wSpan As Double, zG As Double, zD As Double)
        ' Trajectoire centrale (Vert fluo)
        ' Contours des ailes (Gris)
        Using pPath As New Pen(Color.FromArgb(80, Color.Lime), 1.0F)
            Using pBorderWing As New Pen(Color.FromArgb(60, Color.Gray), 1.0F)
                ' The right path is drawn whenever the left path has more than one point.
                If gcodePathG IsNot Nothing AndAlso gcodePathG.Count > 1 Then
                    g.DrawLines(pPath, gcodePathG.Select(Function(p) projectFunc(p, zG)).ToArray())
                    g.DrawLines(pPath, gcodePathD.Select(Function(p) projectFunc(p, zD)).ToArray())
                End If
                If rootExtrados.Count > 1 Then
                    g.DrawLines(pBorderWing, rootExtrados.Select(Function(p) projectFunc(p, 0)).ToArray())
                    g.DrawLines(pBorderWing, tipExtrados.Select(Function(p) projectFunc(p, wSpan)).ToArray())
                End If
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Commas become dots before an invariant-culture parse, so "1,5" and "1.5" both give 1.5. On
    ''' failure, TryParse leaves r at 0.
    ''' </summary>
    Private Function GetDouble(txt As String) As Double
        Dim r As Double = 0
        Double.TryParse(txt.Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, r)
        Return r
    End Function

    ''' <summary>
    ''' Settings are stored as the raw text of the boxes, as key=value lines. Point lists become one
    ''' line of "x,y" pairs joined by ";", and cutout groups are joined by "|". Only X and Y are
    ''' kept, so Z is reloaded as 0. An empty list writes an empty line, which the loader treats as
    ''' leaving the section.
    ''' </summary>
    Private Sub SaveProject()
        Using d As New SaveFileDialog() With {.Filter = "Project WihoWi|*.whw", .Title = My.Resources.Resource.SaveProject}
            If d.ShowDialog() <> DialogResult.OK Then Return

            Dim sb As New StringBuilder()

            ' --- 1. SECTION SETTINGS ---
            sb.AppendLine("[SETTINGS]")
            sb.AppendLine($"BackSweep={txtBackSweep.Text}")
            sb.AppendLine($"Dihedral={txtDihedral.Text}")
            sb.AppendLine($"LeftKerf={txtLeftkerf.Text}")
            sb.AppendLine($"RightKerf={txtRightkerf.Text}")
            sb.AppendLine($"StockMarginLR={txtStockRLMargin.Text}")
            sb.AppendLine($"StockMarginBottom={txtBottomMargin.Text}")
            sb.AppendLine($"StockSafetyClearance={txtSafety.Text}")
            sb.AppendLine($"WireLength={txtWireLength.Text}")
            sb.AppendLine($"Feedrate={txtFeedRate.Text}")
            sb.AppendLine($"Temperature={txtTemperature.Text}")
            sb.AppendLine($"WingLength={txtWingLength.Text}")
            ' The Booleans are written as "True" or "False", which Boolean.TryParse reads back.
            sb.AppendLine($"IsFlippedX={isFlippedX}")
            sb.AppendLine($"IsFlippedY={isFlippedY}")
            sb.AppendLine($"WashOUt={txtTipWashout.Text}")
            sb.AppendLine($"WashOUtOrig={_originalTipAngle}")

            ' --- 2. SECTION DATA_ROOT_ORIG (Contour original Root) ---
            sb.AppendLine("[DATA_ROOT_ORIG]")
            sb.AppendLine(SerializePoints(rootPointsOriginal))

            ' --- 3. SECTION DATA_TIP_ORIG (Contour original Tip) ---
            sb.AppendLine("[DATA_TIP_ORIG]")
            sb.AppendLine(SerializePoints(tipPointsOriginal))

            ' --- 4. SECTION DATA_ROOT (Contour modifié/Transformé Root) ---
            sb.AppendLine("[DATA_ROOT_SYNC]")
            ' The loader has no case for DATA_ROOT_SYNC or DATA_TIP_SYNC, so these lines are
            ' ignored on reading.
            sb.AppendLine(SerializePoints(rootPoints))

            ' --- 5. SECTION DATA_TIP_SYNC ---
            sb.AppendLine("[DATA_TIP_SYNC]")
            sb.AppendLine(SerializePoints(tipPoints))

            ' --- 6. SECTIONS CUTOUTS (Arrays of Arrays sérialisés) ---
            sb.AppendLine("[CUTOUTS_ROOT_INT_ORIG]")
            sb.AppendLine(SerializeCutouts(rootCutoutsOriginal))

            sb.AppendLine("[CUTOUTS_ROOT_EXT_ORIG]")
            sb.AppendLine(SerializeCutouts(rootCutoutsExtradosOriginal))

            sb.AppendLine("[CUTOUTS_TIP_INT_ORIG]")
            sb.AppendLine(SerializeCutouts(tipCutoutsOriginal))

            sb.AppendLine("[CUTOUTS_TIP_EXT_ORIG]")
            sb.AppendLine(SerializeCutouts(tipCutoutsExtradosOriginal))

            ' --- 7. SECTIONS CUTOUTS (Arrays of Arrays sérialisés) ---
            sb.AppendLine("[CUTOUTS_ROOT_INT]")
            sb.AppendLine(SerializeCutouts(rootCutouts))

            sb.AppendLine("[CUTOUTS_ROOT_EXT]")
            sb.AppendLine(SerializeCutouts(rootCutoutsExtrados))

            sb.AppendLine("[CUTOUTS_TIP_INT]")
            sb.AppendLine(SerializeCutouts(tipCutouts))

            sb.AppendLine("[CUTOUTS_TIP_EXT]")
            sb.AppendLine(SerializeCutouts(tipCutoutsExtrados))

            ' --- 8. SECTIONS Sync ext et int (Map de points Synchro sérialisés) ---

            If rootDxfData IsNot Nothing Then
                sb.AppendLine("[SYNC_ROOT_EXT]")
                sb.AppendLine(SerializePoints(rootDxfData.SyncPointsExtrados))

                sb.AppendLine("[SYNC_ROOT_INT]")
                sb.AppendLine(SerializePoints(rootDxfData.SyncPointsIntrados))
            End If

            If tipDxfData IsNot Nothing Then

                sb.AppendLine("[SYNC_TIP_EXT]")
                sb.AppendLine(SerializePoints(tipDxfData.SyncPointsExtrados))

                sb.AppendLine("[SYNC_TIP_INT]")
                sb.AppendLine(SerializePoints(tipDxfData.SyncPointsIntrados))
            End If

            ' WriteAllText replaces any existing file at that path.
            File.WriteAllText(d.FileName, sb.ToString())

        End Using
    End Sub

    ''' <summary>
    ''' Every line belongs to the last header seen. A point section is cleared on each line, so if a
    ''' section had several lines, the last one would win.
    ''' </summary>
    Private Sub OpenProject()
        Using d As New OpenFileDialog() With {.Filter = "Project WihoWi|*.whw", .Title = My.Resources.Resource.OpenProject}
            If d.ShowDialog <> DialogResult.OK Then Return
            ' The washout is held in t and written to its text box only after the loop, once
            ' _isUpdating blocks events.
            Dim t = 0.0
            Dim lines = File.ReadAllLines(d.FileName)
            Dim currentSection As String = ""
            ' The old data is cleared first. New WingDxfData objects are then created so the SYNC
            ' sections have lists to fill.
            ClearAllData()

            rootDxfData = New WingDxfData
            tipDxfData = New WingDxfData

            For Each line In lines
                Dim trimLine = line.Trim()

                ' Détection de la section
                If String.IsNullOrWhiteSpace(trimLine) OrElse trimLine.StartsWith("[") Then
                    currentSection = trimLine
                    Continue For
                End If

                Select Case currentSection
                    Case "[SETTINGS]"
                        ' Only the part before the second "=" is kept as the value. Keys must
                        ' match exactly, including case; unknown keys are ignored.
                        Dim p = trimLine.Split("="c)
                        If p.Length < 2 Then Continue For
                        Select Case p(0)
                            Case "BackSweep" : txtBackSweep.Text = p(1)
                            Case "Dihedral" : txtDihedral.Text = p(1)
                            Case "LeftKerf" : txtLeftkerf.Text = p(1)
                            Case "RightKerf" : txtRightkerf.Text = p(1)
                            Case "StockMarginLR" : txtStockRLMargin.Text = p(1)
                            Case "StockMarginBottom" : txtBottomMargin.Text = p(1)
                            Case "StockSafetyClearance" : txtSafety.Text = p(1)
                            Case "WireLength" : txtWireLength.Text = p(1)
                            Case "Feedrate" : txtFeedRate.Text = p(1)
                            Case "Temperature" : txtTemperature.Text = p(1)
                            Case "WingLength" : txtWingLength.Text = p(1)
                            ' If parsing fails, TryParse sets the flag to False.
                            Case "IsFlippedX" : Boolean.TryParse(p(1), isFlippedX)
                            Case "IsFlippedY" : Boolean.TryParse(p(1), isFlippedY)
                            Case "WashOUt" : t = GetSafeDouble(p(1))
                            Case "WashOUtOrig" : _originalTipAngle = GetSafeDouble(p(1))
                        End Select


                    Case "[DATA_ROOT_ORIG]"
                        DeserializePoints(trimLine, rootPointsOriginal)
                    Case "[DATA_TIP_ORIG]"
                        DeserializePoints(trimLine, tipPointsOriginal)

                    Case "[SYNC_ROOT_EXT]" : DeserializePoints(trimLine, rootDxfData.SyncPointsExtrados)
                    Case "[SYNC_ROOT_INT]" : DeserializePoints(trimLine, rootDxfData.SyncPointsIntrados)
                    Case "[SYNC_TIP_EXT]" : DeserializePoints(trimLine, tipDxfData.SyncPointsExtrados)
                    Case "[SYNC_TIP_INT]" : DeserializePoints(trimLine, tipDxfData.SyncPointsIntrados)

                    Case "[CUTOUTS_ROOT_INT_ORIG]"
                        DeserializeCutouts(trimLine, rootCutoutsOriginal)
                    Case "[CUTOUTS_ROOT_EXT_ORIG]"
                        DeserializeCutouts(trimLine, rootCutoutsExtradosOriginal)
                    Case "[CUTOUTS_TIP_INT_ORIG]"
                        DeserializeCutouts(trimLine, tipCutoutsOriginal)
                    Case "[CUTOUTS_TIP_EXT_ORIG]"
                        DeserializeCutouts(trimLine, tipCutoutsExtradosOriginal)

                    Case "[CUTOUTS_ROOT_INT]"
                        DeserializeCutouts(trimLine, rootCutouts)
                    Case "[CUTOUTS_ROOT_EXT]"
                        DeserializeCutouts(trimLine, rootCutoutsExtrados)
                    Case "[CUTOUTS_TIP_INT]"
                        DeserializeCutouts(trimLine, tipCutouts)
                    Case "[CUTOUTS_TIP_EXT]"
                        DeserializeCutouts(trimLine, tipCutoutsExtrados)

                End Select
            Next

            ' 2. Finalisation du chargement
            _isUpdating = True ' Bloque les événements TextChanged

            ' The field gets the saved washout t; _originalTipAngle keeps the WashOUtOrig value
            ' read in the loop.
            txtTipWashout.Text = t.ToString()


            ' Calcul des paths
            ComputeGeometry()

            ' Lancement de l'affichage, sans le recalcul
            UpdateFinalPaths()
            _isUpdating = False

        End Using

    End Sub

    ' --- FONCTIONS DE SÉRIALISATION / DÉSÉRIALISATION ---

    Private Function SerializePoints(pts As List(Of Point3D)) As String
        ' A null or empty list gives "". Example: (1.5, 2, 7) and (3, -0.25, 0) give
        ' "1.5,2;3,-0.25", always with invariant dots.
        If pts Is Nothing OrElse pts.Count = 0 Then Return ""
        Return String.Join(";", pts.Select(Function(p) $"{p.X.ToString(CultureInfo.InvariantCulture)},{p.Y.ToString(CultureInfo.InvariantCulture)}").ToArray())
    End Function

    ''' <summary>
    ''' Example: two groups give "1,2;3,4|5,6". An empty group leaves nothing between two pipes, and
    ''' that gap is dropped on loading.
    ''' </summary>
    Private Function SerializeCutouts(list As List(Of List(Of Point3D))) As String
        If list Is Nothing OrElse list.Count = 0 Then Return ""
        Dim groupStrings As New List(Of String)
        For Each grp In list
            groupStrings.Add(SerializePoints(grp))
        Next
        ' On sépare les groupes par des pipes
        Return String.Join("|", groupStrings.ToArray())
    End Function

    ''' <summary>
    ''' The target is cleared before parsing, so each call replaces the previous content. Any piece
    ''' that does not split into exactly two parts is skipped, including the empty piece left by a
    ''' trailing ";". Z is always 0.
    ''' </summary>
    Private Sub DeserializePoints(data As String, ByRef target As List(Of Point3D))
        target.Clear()
        If String.IsNullOrWhiteSpace(data) Then Return
        Dim pairs = data.Split(";"c)
        For Each pStr In pairs
            Dim coords = pStr.Split(","c)
            ' Vérification robuste contre les virgules décimales de différentes cultures
            If coords.Length = 2 Then
                target.Add(New Point3D(GetSafeDouble(coords(0)), GetSafeDouble(coords(1)), 0))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Groups that parse to no points are dropped, so the loaded group count can be lower than the
    ''' saved one.
    ''' </summary>
    Private Sub DeserializeCutouts(data As String, ByRef target As List(Of List(Of Point3D)))
        target.Clear()
        If String.IsNullOrWhiteSpace(data) Then Return
        Dim groups = data.Split("|"c)
        For Each gStr In groups
            Dim pList As New List(Of Point3D)
            DeserializePoints(gStr, pList)
            If pList.Count > 0 Then target.Add(pList)
        Next
    End Sub

    ''' <summary>
    ''' For each cutout, this takes the midpoint of its X range. Among skin points within 0.3 of
    ''' that X, it picks the one with the highest Y when lookForTop is set, otherwise the lowest Y.
    ''' If no point is that close, it falls back to the nearest X on the whole skin. Example: cutout
    ''' X 10 to 20 gives centre 15; with skin points (14.8, 3) and (15.1, -2), top picks the first
    ''' and bottom the second.
    ''' </summary>
    Private Function GetInsertionIndices(skin As List(Of Point3D), cuts As List(Of List(Of Point3D)), lookForTop As Boolean) As List(Of Integer)
        Dim indices As New List(Of Integer)
        Try
            For Each cutOut In cuts
                ' Min plus Max, halved on the next line, gives the X centre. An empty cutout
                ' throws here.
                Dim centerX As Double = (Aggregate p In cutOut Into Min(p.X)) + Aggregate p In cutOut Into Max(p.X)
                centerX /= 2

                Dim bestIdx As Integer = -1
                Dim bestY = If(lookForTop, Double.MinValue, Double.MaxValue)

                For i As Integer = 0 To skin.Count - 1
                    If Math.Abs(skin(i).X - centerX) < 0.3 Then
                        If lookForTop Then
                            If skin(i).Y > bestY Then
                                bestY = skin(i).Y
                                bestIdx = i
                            End If
                        Else
                            If skin(i).Y < bestY Then
                                bestY = skin(i).Y
                                bestIdx = i
                            End If
                        End If
                    End If
                Next

                ' If the skin is empty, the fallback returns -1, and that value is added as is.
                If bestIdx = -1 Then
                    bestIdx = FindClosestIndexOnFullSkin(skin, centerX)
                End If
                indices.Add(bestIdx)
            Next
        Catch ex As Exception
            ' After an exception, the indices found so far are still returned, sorted.
            MessageBox.Show(My.Resources.Resource.kerfTooBigForCutout, My.Resources.Resource.SynchronisationPb, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' The result is in skin order, not cutout order, so position k does not always belong to
        ' cut k.
        Return indices.OrderBy(Function(i) i).ToList()
    End Function

    ' --- Utilitaire de recherche sécurisée sur le Skin complet ---
    Private Function FindClosestIndexOnFullSkin(skin As List(Of Point3D), centerX As Double) As Integer
        Dim bestIdx As Integer = -1
        Dim minDist As Double = Double.MaxValue

        For i As Integer = 0 To skin.Count - 1
            Dim dist = Math.Abs(skin(i).X - centerX)
            If dist < minDist Then
                minDist = dist
                bestIdx = i
            End If
        Next
        Return bestIdx
    End Function

End Class
