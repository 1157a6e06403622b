Imports System.Globalization
Imports System.IO
Imports System.Text
Imports netDxf
Imports netDxf.Entities
Imports Clipper2Lib
Imports System.Drawing.Drawing2D
Imports netDxf.Blocks
Imports netDxf.Tables
Partial Public Class importProfiles
    Inherits Form

    ''' <summary>
    ''' Builds matching root and tip paths: walks the skin up to each cutout contact, loops the
    ''' cutout, returns to the contact point, then runs to the last skin point. Every point added to
    ''' outR gets a partner in outT, so both lists always have the same count.
    ''' </summary>
    Private Sub GenerateSegmentedPath(skinR As List(Of Point3D), skinT As List(Of Point3D),
                                   cutsR As List(Of List(Of Point3D)), cutsT As List(Of List(Of Point3D)),
                                   ByRef outR As List(Of Point3D), ByRef outT As List(Of Point3D), isTopSection As Boolean)

        outR = New List(Of Point3D)()
        outT = New List(Of Point3D)()

        If skinR.Count = 0 OrElse skinT.Count = 0 Then Exit Sub

        Dim currentSurfaceIdxR As Integer = 0
        Dim currentSurfaceIdxT As Integer = 0

        ' Indices d'insertion fiables (analyse de contour par jump)
        Dim insertionIndices As List(Of Integer) = GetInsertionIndices(skinR, cutsR, isTopSection)

        ' --- BOUCLE PRINCIPALE SUR LES CUTOUTS ---
        For i As Integer = 0 To Math.Min(insertionIndices.Count, cutsT.Count) - 1

            If i < cutsR.Count AndAlso i < cutsT.Count Then

                ' On identifie l'Index cible sur la surface source (R et T identiques)
                Dim targetIdx As Integer = insertionIndices(i)
                ' The tip reuses the root index, so skinT must have at least as many points as
                ' skinR, in matching order.
                Dim targetIdxT As Integer = targetIdx ' Index identique sur Tip car échantillonnage aligné

                ' --- SAMPLING DYNAMIQUE (Spacer entre Root et Tip) ---
                Dim distR_seg As Double = GetPathLength(skinR, currentSurfaceIdxR, targetIdx)
                Dim distT_seg As Double = GetPathLength(skinT, currentSurfaceIdxT, targetIdxT)
                Dim maxDistSeg As Double = Math.Max(distR_seg, distT_seg)
                ' One step count for both sides, taken from the longer segment, keeps root and tip
                ' points paired. Example: root 12, tip 8 and GcodeSampling 2 give 6 steps, t = 0,
                ' 1/6 … 5/6 on each side. A zero-length segment still gives one step.
                Dim numSteps As Integer = CInt(Math.Max(1, Math.Ceiling(maxDistSeg / GcodeSampling)))

                ' 1. Suivi de surface jusqu'au contact (Interpolation proportionnelle)
                For s As Integer = 0 To numSteps - 1
                    ' t never reaches 1; the contact point itself is added right after the loop.
                    Dim tSample As Double = s / numSteps

                    ' Point interpolé exact le long du segment sans dépasser la géométrie
                    Dim pR_step As Point3D = GetPointOnPathAt(skinR, currentSurfaceIdxR, targetIdx, tSample, distR_seg)
                    Dim pT_step As Point3D = GetPointOnPathAt(skinT, currentSurfaceIdxT, targetIdxT, tSample, distT_seg)

                    outR.Add(pR_step)
                    outT.Add(pT_step)
                Next

                ' 2. Ajout du point exact de contact sur le Skin
                outR.Add(skinR(targetIdx))
                outT.Add(skinT(targetIdxT))

                ' Détermination du HAUT de l'ouverture
                Dim targetX As Double = skinR(targetIdx).X
                Dim bestIdxR As Integer = -1
                Dim bestY As Double = If(isTopSection, Double.MinValue, Double.MaxValue)

                For pIdx As Integer = 0 To cutsR(i).Count - 1
                    ' Candidates are cutout points within 0.05 in X of the contact. The highest
                    ' (top) or lowest (bottom) wins. With none in range, the closest X is used.
                    ' The tip search below uses 0.1.
                    If Math.Abs(cutsR(i)(pIdx).X - targetX) < 0.05 Then
                        If (isTopSection AndAlso cutsR(i)(pIdx).Y > bestY) OrElse (Not isTopSection AndAlso cutsR(i)(pIdx).Y < bestY) Then
                            bestY = cutsR(i)(pIdx).Y
                            bestIdxR = pIdx
                        End If
                    End If
                Next
                If bestIdxR = -1 Then bestIdxR = FindClosestXIndex(cutsR(i), targetX)

                ' Détermination du HAUT de l'ouverture
                Dim bestIdxT As Integer = FindClosestXIndex(cutsT(i), skinT(targetIdxT).X)
                Dim targetXT As Double = skinT(targetIdxT).X
                Dim bestYT As Double = If(isTopSection, Double.MinValue, Double.MaxValue)
                For pIdx As Integer = 0 To cutsT(i).Count - 1
                    If Math.Abs(cutsT(i)(pIdx).X - targetXT) < 0.1 Then
                        If (isTopSection AndAlso cutsT(i)(pIdx).Y > bestYT) OrElse (Not isTopSection AndAlso cutsT(i)(pIdx).Y < bestYT) Then
                            bestYT = cutsT(i)(pIdx).Y
                            bestIdxT = pIdx
                        End If
                    End If
                Next

                ' Ouverture du cutout
                Dim reorderedCutR As List(Of Point3D) = ReorderListFromIndex(cutsR(i), bestIdxR)
                Dim reorderedCutT As List(Of Point3D) = ReorderListFromIndex(cutsT(i), bestIdxT)

                For p As Integer = 0 To Math.Min(reorderedCutR.Count, reorderedCutT.Count) - 1
                    outR.Add(reorderedCutR(p))
                    outT.Add(reorderedCutT(p))
                Next

                ' Fermeture du cutout
                outR.Add(reorderedCutR(0))
                outT.Add(reorderedCutT(0))

                ' 3. Retour au point de contact du skin R/T
                outR.Add(skinR(targetIdx))
                outT.Add(skinT(targetIdxT))

                ' The next skin segment starts at this contact point.
                currentSurfaceIdxR = targetIdx
                currentSurfaceIdxT = targetIdxT

            End If
        Next

        ' --- FIN DU PROFIL ---
        ' 1. Récupération des Indexes Max (jusqu'au bord)
        Dim lastIdxR As Integer = skinR.Count - 1
        Dim lastIdxT As Integer = skinT.Count - 1

        ' 2. Calcul des distances réelles restantes pour synchroniser
        Dim distFinalR As Double = GetPathLength(skinR, currentSurfaceIdxR, lastIdxR)
        Dim distFinalT As Double = GetPathLength(skinT, currentSurfaceIdxT, lastIdxT)

        Dim maxDistFin As Double = Math.Max(distFinalR, distFinalT)
        Dim numStepsEnd As Integer = CInt(Math.Max(1, Math.Ceiling(maxDistFin / GcodeSampling)))

        ' 3. Interpolation sur la queue de section
        For s As Integer = 0 To numStepsEnd - 1
            Dim tFin As Double = s / numStepsEnd
            Dim pREnd As Point3D = GetPointOnPathAt(skinR, currentSurfaceIdxR, lastIdxR, tFin, distFinalR)
            Dim pTEnd As Point3D = GetPointOnPathAt(skinT, currentSurfaceIdxT, lastIdxT, tFin, distFinalT)

            outR.Add(pREnd)
            outT.Add(pTEnd)
        Next

        ' Point final absolu garanti
        outR.Add(skinR(lastIdxR))
        outT.Add(skinT(lastIdxT))
    End Sub


    ''' <summary>
    ''' Point at fraction t of the arc length from startIdx to endIdx; totalDist must be
    ''' GetPathLength over the same range. Example: segments 3 and 4 with t = 0.5 give 3.5 along,
    ''' i.e. tLocal 0.125 on the second segment.
    ''' </summary>
    Private Function GetPointOnPathAt(path As List(Of Point3D), startIdx As Integer, endIdx As Integer,
                                   t As Double, totalDist As Double) As Point3D
        If t <= 0 Then Return path(startIdx)
        If t >= 1 Then Return path(endIdx)

        Dim targetDist As Double = t * totalDist
        Dim currentDist As Double = 0.0

        For i As Integer = startIdx To endIdx - 1
            Dim segLen As Double = GetDist(path(i), path(i + 1))
            If currentDist + segLen >= targetDist Then
                Dim tLocal As Double = (targetDist - currentDist) / segLen
                Return Lerp(path(i), path(i + 1), tLocal)
            End If
            currentDist += segLen
        Next
        ' Reached only when rounding leaves targetDist beyond the summed length.
        Return path(endIdx)
    End Function

    ''' <summary>
    ''' Returns 0 when endIdx is not greater than startIdx.
    ''' </summary>
    Private Function GetPathLength(path As List(Of Point3D), startIdx As Integer, endIdx As Integer) As Double
        Dim dist As Double = 0
        For i As Integer = startIdx To endIdx - 1
            dist += GetDist(path(i), path(i + 1))
        Next
        Return dist
    End Function

    ''' <summary>
    ''' Planar distance; Z is ignored.
    ''' </summary>
    Private Function GetDist(p1 As Point3D, p2 As Point3D) As Double
        Return Math.Sqrt(Math.Pow(p2.X - p1.X, 2) + Math.Pow(p2.Y - p1.Y, 2))
    End Function

    Private Function Lerp(p1 As Point3D, p2 As Point3D, t As Double) As Point3D
        ' Z is always 0 on interpolated points.
        Return New Point3D(p1.X + (p2.X - p1.X) * t, p1.Y + (p2.Y - p1.Y) * t, 0)
    End Function

    ''' <summary>
    ''' Rotates a closed contour: 5 points from index 3 give 3, 4, 0, 1, 2. An empty list gives an
    ''' empty result.
    ''' </summary>
    Private Function ReorderListFromIndex(list As List(Of Point3D), startIndex As Integer) As List(Of Point3D)
        Dim res As New List(Of Point3D)
        For j As Integer = 0 To list.Count - 1
            res.Add(list((startIndex + j) Mod list.Count))
        Next
        Return res
    End Function

    ''' <summary>
    ''' Joins two passes into one cycle: the left skin in increasing X, then the right skin reversed
    ''' to run back. fullRoot and fullTip must be existing lists; they are appended to, never
    ''' created.
    ''' </summary>
    Private Sub BuildFullCyclePathWithCutouts(ByRef fullRoot As List(Of Point3D), ByRef fullTip As List(Of Point3D))
        ' 1. SEPARATION physique des listes selon le Miroir 3D (isFlippedY)
        Dim skinRootLeft, skinTipLeft, skinRootRight, skinTipRight As List(Of Point3D)
        Dim cutoutsRootLeft, cutoutsTipLeft, cutoutsRootRight, cutoutsTipRight As List(Of List(Of Point3D))

        If isFlippedY = True Then
            ' Skins are copied so the Reverse calls below leave the fields untouched. Cutout lists
            ' are shared, but SortCutoutsForPath returns new lists.
            skinRootLeft = New List(Of Point3D)(Me.rootIntrados)
            skinTipLeft = New List(Of Point3D)(Me.tipIntrados)
            skinRootRight = New List(Of Point3D)(Me.rootExtrados)
            skinTipRight = New List(Of Point3D)(Me.tipExtrados)

            cutoutsRootLeft = Me.rootCutouts
            cutoutsTipLeft = Me.tipCutouts
            cutoutsRootRight = Me.rootCutoutsExtrados
            cutoutsTipRight = Me.tipCutoutsExtrados
        Else
            skinRootLeft = New List(Of Point3D)(Me.rootExtrados)
            skinTipLeft = New List(Of Point3D)(Me.tipExtrados)
            skinRootRight = New List(Of Point3D)(Me.rootIntrados)
            skinTipRight = New List(Of Point3D)(Me.tipIntrados)

            cutoutsRootLeft = Me.rootCutoutsExtrados
            cutoutsTipLeft = Me.tipCutoutsExtrados
            cutoutsRootRight = Me.rootCutouts
            cutoutsTipRight = Me.tipCutouts
        End If


        ' Orientation forcée de gauche à droite (X croissant) pour garantir la logique de parcours
        If skinRootLeft.Count > 1 AndAlso skinRootLeft(0).X > skinRootLeft.Last.X Then
            skinRootLeft.Reverse()
            skinTipLeft.Reverse()
        End If
        If skinRootRight.Count > 1 AndAlso skinRootRight(0).X > skinRootRight.Last.X Then
            skinRootRight.Reverse()
            skinTipRight.Reverse()
        End If


        ' 2. TRAITEMENT MOTEUR SEQUENTIEL quasi symétrique
        ' une base polyvalente est créée

        ' A. PASSE RACINE GAUCHE : De la gauche de la hausse jusqu'à l'index opposé à droite
        ProcessSection(skinRootLeft, skinTipLeft, cutoutsRootLeft, cutoutsTipLeft, fullRoot, fullTip, True)

        ' B. PASSE RACINE DROITE : Retour de droite à gauche à partir de l'Index du skin de droite
        skinRootRight.Reverse()
        skinTipRight.Reverse()

        ' 3. TRAITEMENT MOTEUR SEQUENTIEL quasi symétrique
        ' une autre base polyvalente est créée

        Dim returnPathR As New List(Of Point3D)
        Dim returnPathT As New List(Of Point3D)
        ProcessSection(skinRootRight, skinTipRight, cutoutsRootRight, cutoutsTipRight, returnPathR, returnPathT, False)


        ' le chemin de retour est ajouté, en éliminant le doublon
        If returnPathR.Count > 0 Then
            If fullRoot.Count > 0 Then
                ' The first return point is dropped on both lists together, keeping root and tip
                ' the same length.
                fullRoot.AddRange(returnPathR.Skip(1))
                fullTip.AddRange(returnPathT.Skip(1))
            Else
                ' Cas spécial où la première section est vide
                fullRoot.AddRange(returnPathR)
                fullTip.AddRange(returnPathT)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends to outR and outT without creating them. Any exception shows the message box and
    ''' leaves the points appended so far in place.
    ''' </summary>
    Private Sub ProcessSection(skinR As List(Of Point3D), skinT As List(Of Point3D),
                            cutsR As List(Of List(Of Point3D)), cutsT As List(Of List(Of Point3D)),
                            ByRef outR As List(Of Point3D), ByRef outT As List(Of Point3D), isTop As Boolean)

        ' Sécurité pour éviter le Overflow si les listes sont mal alignées
        Try
            ' isTop also selects the sort: ascending X for the left pass, descending for the
            ' reversed right pass.
            Dim currentRootCuts = SortCutoutsForPath(cutsR, isTop)
            Dim currentTipCuts = SortCutoutsForPath(cutsT, isTop)

            Dim lastRootIdx As Integer = 0

            ' Boucle protégée : on s'assure de ne pas dépasser le nombre de cutouts disponibles
            For i As Integer = 0 To Math.Min(currentRootCuts.Count, currentTipCuts.Count) - 1
                Dim startIdx As Integer = GetVerticalEntryIndex(currentRootCuts(i), isTop)
                Dim orderedRootCut As List(Of Point3D) = ReorderListFromIndex(currentRootCuts(i), startIdx)
                ' The root's start index is reused for the tip so paired points stay paired.
                ' ReorderListFromIndex wraps it, so a shorter tip list does not throw here.
                Dim orderedTipCut As List(Of Point3D) = ReorderListFromIndex(currentTipCuts(i), startIdx)

                ' FERMETURE DES CIRCUITS
                If orderedRootCut.Count > 0 Then
                    Dim firstR = orderedRootCut(0)
                    Dim lastR = orderedRootCut.Last()
                    ' A closing point is added only when first and last differ by more than 0.0001
                    ' in X or Y.
                    If Math.Abs(firstR.X - lastR.X) > 0.0001 OrElse Math.Abs(firstR.Y - lastR.Y) > 0.0001 Then
                        orderedRootCut.Add(New Point3D(firstR.X, firstR.Y, 0))
                    End If
                End If
                If orderedTipCut.Count > 0 Then
                    Dim firstT = orderedTipCut(0)
                    Dim lastT = orderedTipCut.Last()
                    If Math.Abs(firstT.X - lastT.X) > 0.0001 OrElse Math.Abs(firstT.Y - lastT.Y) > 0.0001 Then
                        orderedTipCut.Add(New Point3D(firstT.X, firstT.Y, 0))
                    End If
                End If

                ' Détermination du point de contact sur la Skin R (le récepteur de l'effecteur)
                ' R est la "Référence Maître" pour le point de départ de l'écran
                Dim targetX As Double = orderedRootCut(0).X
                Dim skinEntryIdx As Integer = FindClosestXIndex(skinR, targetX)

                ' JUNCTION INTER-MOULISSE
                ' Point de removal (décollage), ON FOURNI LES POINTS DE LA SKIN POUR LE CHEMIN DE RETOUR VERS LE CUTOUT SUIVANT
                ' Sortie pour aligner les deux écrans sur le Skin suivant
                For idx As Integer = lastRootIdx To skinEntryIdx
                    outR.Add(skinR(idx))
                    outT.Add(skinT(idx))
                Next

                ' CIRCULARISATION
                For p As Integer = 0 To Math.Min(orderedRootCut.Count, orderedTipCut.Count) - 1
                    outR.Add(orderedRootCut(p))
                    outT.Add(orderedTipCut(p))
                Next

                ' FORÇAGE DE LA SORTIE (Contact exact avec le Skin)
                outR.Add(skinR(skinEntryIdx))
                outT.Add(skinT(skinEntryIdx))

                ' Plus 1 because the entry point was already emitted as the exit point.
                lastRootIdx = skinEntryIdx + 1
            Next

            ' VOL LIBRE FINAL
            ' Sortie vers le skin
            For idx As Integer = lastRootIdx To skinR.Count - 1
                outR.Add(skinR(idx))
                outT.Add(skinT(idx))
            Next
        Catch ex As Exception
            ' En cas d'erreur de surface, on affiche le message de sécurité
            MessageBox.Show(My.Resources.Resource.inconsistencyDetected_, My.Resources.Resource.SynchronisationPb, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Index of the highest (isTop) or lowest Y point. The strict comparison keeps the first of
    ''' equal extremes. Nothing or empty gives 0.
    ''' </summary>
    Private Function GetVerticalEntryIndex(points As List(Of Point3D), isTop As Boolean) As Integer
        'cible le point extrême du cutout pour harmoniser

        If points Is Nothing OrElse points.Count = 0 Then Return 0

        Dim extremeIdx As Integer = 0
        Dim extremeY As Double = If(isTop, Double.MinValue, Double.MaxValue)

        ' Scan de tous les points du cutout pour trouver le point le plus haut (ou bas)
        For i As Integer = 0 To points.Count - 1
            If isTop Then
                If points(i).Y > extremeY Then
                    extremeY = points(i).Y
                    extremeIdx = i
                End If
            Else
                If points(i).Y < extremeY Then
                    extremeY = points(i).Y
                    extremeIdx = i
                End If
            End If
        Next

        Return extremeIdx ' On retourne l'index du point VRAIMENT extrême
    End Function

    ''' <summary>
    ''' An empty path returns 0; ties keep the lowest index.
    ''' </summary>
    Private Function FindClosestXIndex(path As List(Of Point3D), targetX As Double) As Integer
        'ajout de la stabilise sur la gauche
        Dim bestIdx As Integer = 0
        Dim minDiff As Double = Double.MaxValue
        For i As Integer = 0 To path.Count - 1
            Dim currentDiff As Double = Math.Abs(path(i).X - targetX)
            If currentDiff < minDiff Then
                minDiff = currentDiff
                bestIdx = i
            End If
        Next
        Return bestIdx
    End Function

    ''' <summary>
    ''' Ordered by each cutout's first point X. Nothing or empty gives an empty list.
    ''' </summary>
    Private Function SortCutoutsForPath(cutouts As List(Of List(Of Point3D)), ascending As Boolean) As List(Of List(Of Point3D))
        If cutouts Is Nothing OrElse cutouts.Count = 0 Then Return New List(Of List(Of Point3D))()
        Return If(ascending,
              cutouts.OrderBy(Function(c) c(0).X).ToList(),
              cutouts.OrderByDescending(Function(c) c(0).X).ToList())
    End Function

    Private Function GenerateCutoutsGCode(cutoutsRoot As List(Of List(Of Point3D)), cutoutsTip As List(Of List(Of Point3D)),
                                      stockHeight As Double, feedBase As Double, tempValue As Double, projectionRatio As Double) As String

        ' Cutouts are paired by index, so unequal counts abort with an empty string.
        If cutoutsRoot.Count <> cutoutsTip.Count Then
            MessageBox.Show(My.Resources.Resource.RootTipCutOuts, My.Resources.Resource.SynchronisationPb, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ""
        End If

        Dim sb As New System.Text.StringBuilder()
        ' Clearance 5 above the stock, used for both Y and Z on every rapid.
        Dim clearanceY As Double = stockHeight + 5.0

        sb.AppendLine("(--- SECTION: CUTOUTS INDEPENDANTS ---)")
        sb.AppendLine("G90 G21")
        ' On reste en G94 (Feedrate constant) pour la descente/remontée
        sb.AppendLine("G94 (Start in Constant Feedrate Mode for approach)")
        sb.AppendLine("M5 (Heater OFF for safe travel)")
        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "G0 Y{0:F3} Z{1:F3}", clearanceY, clearanceY))

        ' --- BOUCLE PRINCIPALE SUR LES CUTOUTS ---
        For i As Integer = 0 To cutoutsRoot.Count - 1
            Dim curRoot = cutoutsRoot(i)
            Dim curTip = cutoutsTip(i)

            ' Cutouts with fewer than two points on either side are skipped and emit nothing.
            If curRoot.Count < 2 OrElse curTip.Count < 2 Then Continue For

            ' 1. Détermination du point d'entrée (le HAUT de l'ouverture)
            Dim entryIdx As Integer = 0

            ' Holds the highest root Y found so far; the strict > keeps the first of equal maxima.
            ' Only indexes the tip also has are searched, since the tip entry point shares it.
            Dim maxY As Double = curRoot(0).Y
            For k As Integer = 1 To Math.Min(curRoot.Count, curTip.Count) - 1
                If curRoot(k).Y > maxY Then
                    maxY = curRoot(k).Y
                    entryIdx = k
                End If
            Next

            ' Points d'entrée projetés (avec projectionRatio pour l'inclinaison)
            Dim enterX As Double = curRoot(entryIdx).X + (curRoot(entryIdx).X - curTip(entryIdx).X) * projectionRatio
            Dim enterY As Double = curRoot(entryIdx).Y + (curRoot(entryIdx).Y - curTip(entryIdx).Y) * projectionRatio
            Dim enterA As Double = curTip(entryIdx).X + (curTip(entryIdx).X - curRoot(entryIdx).X) * projectionRatio
            Dim enterZ As Double = curTip(entryIdx).Y + (curTip(entryIdx).Y - curRoot(entryIdx).Y) * projectionRatio

            ' 2. Entrée dans le Cutout (avec inclinaison projetée)
            sb.AppendLine(String.Format("(--- START CUTOUT {0} ---)", i + 1))
            sb.AppendLine("G94 (Ensure G94 for rapid/approach)")
            ' L'entrée est forcée à PROJECTION RATIO pour garantir la déportation en X/Y/A/Z
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "G0 X{0:F3} Y{1:F3} A{2:F3} Z{1:F3}", enterX, clearanceY, enterA))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "M3 S{0:F0} (Heater ON)", tempValue))
            sb.AppendLine("G4 P2 (Dwell for heat stabilization)")

            ' 3. Descente verticale (avec inclinaison projetée)
            ' F prend la valeur de vitesse globale utilisée en G94
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "G1 X{0:F3} Y{1:F3} A{2:F3} Z{3:F3} F{4:F1}", enterX, enterY, enterA, enterZ, feedBase))

            ' 4. Parcours autour du cutout
            ' On utilise un mode G93 temporaire si sélectionné par l'utilisateur
            If Me.feedRateMode = "G93" Then
                sb.AppendLine("G93")
            Else
                ' On est déjà en G94 (Point 2)
                sb.AppendLine("G94")
            End If

            ' Initialisation des variables de position pour le calcul du Feedrate
            Dim lastX As Double = enterX
            Dim lastY As Double = enterY
            Dim lastA As Double = enterA
            Dim lastZ As Double = enterZ

            ' --- BOUCLE DE PARCOURS FERMÉE ET PROJECTION ---
            Dim totalPoints As Integer = Math.Min(curRoot.Count, curTip.Count)

            ' NOTE: Le circuit est fermé en bouclant de entryIdx à entryIdx (qui est le point d'entrée)
            For k As Integer = 0 To totalPoints - 1
                ' Root and tip share one index, so matching points must sit at the same position
                ' in both lists; totalPoints caps it at the shorter list.
                Dim iR As Integer = (entryIdx + k) Mod totalPoints
                Dim iR_Next As Integer = (entryIdx + k + 1) Mod totalPoints

                Dim pR = curRoot(iR)
                Dim pR_Next = curRoot(iR_Next)
                Dim pT = curTip(iR)
                Dim pT_Next = curTip(iR_Next)

                ' --- SÉCURITÉ : Calcul de la géométrie projetée (vers l'avant) pour s'assurer que la fin de segment est projetée
                Dim xR_proj = pR.X + (pR.X - pT.X) * projectionRatio
                Dim yR_proj = pR.Y + (pR.Y - pT.Y) * projectionRatio
                Dim xR_next_proj = pR_Next.X + (pR_Next.X - pT_Next.X) * projectionRatio
                Dim yR_next_proj = pR_Next.Y + (pR_Next.Y - pT_Next.Y) * projectionRatio

                Dim segDist As Double = Math.Sqrt(Math.Pow(xR_next_proj - xR_proj, 2) + Math.Pow(yR_next_proj - yR_proj, 2))
                ' The step count comes from the projected root segment only; the tip side gets the
                ' same count whatever its length. A zero GcodeSampling makes the count infinite
                ' and CInt throws.
                Dim numSteps As Integer = CInt(Math.Max(1, Math.Ceiling(segDist / GcodeSampling)))

                ' s starts at 1 because the start point is already the current position; s =
                ' numSteps lands exactly on the next point.
                For s As Integer = 1 To numSteps
                    Dim t As Double = s / numSteps

                    ' Interpolation des 4 axes (les coordonnées interpolées suivent le profil 3D)
                    Dim xR_int = pR.X + (pR_Next.X - pR.X) * t
                    Dim yR_int = pR.Y + (pR_Next.Y - pR.Y) * t
                    Dim xT_int = pT.X + (pT_Next.X - pT.X) * t
                    Dim yT_int = pT.Y + (pT_Next.Y - pT.Y) * t

                    ' --- INCLINAISON FINALE A CONFIRMER: Projection des Coordonnées Interpolées ---
                    Dim xR_step = xR_int + (xR_int - xT_int) * projectionRatio
                    Dim yR_step = yR_int + (yR_int - yT_int) * projectionRatio
                    Dim xT_step = xT_int + (xT_int - xR_int) * projectionRatio
                    Dim yT_step = yT_int + (yT_int - yR_int) * projectionRatio

                    ' Calcul du Feedrate si l'utilisateur l'a choisi (G93)
                    Dim fStr As String = ""
                    If Me.feedRateMode = "G93" Then
                        ' Inverse-time feed: F is feedBase divided by the four-axis step length,
                        ' so the combined speed of all four axes equals feedBase. Example:
                        ' feedBase 300 and a 2.0 step give F150.0000, i.e. 1/150 minute. Steps of
                        ' 0.0001 or less, such as the closing point of a closed cutout, move
                        ' nothing and are not written.
                        Dim distStep As Double = Math.Sqrt(Math.Pow(xR_step - lastX, 2) + Math.Pow(yR_step - lastY, 2) + Math.Pow(xT_step - lastA, 2) + Math.Pow(yT_step - lastZ, 2))
                        If distStep > 0.0001 Then
                            Dim inverseTimeValue As Double = feedBase / distStep
                            fStr = String.Format(CultureInfo.InvariantCulture, " F{0:F4}", inverseTimeValue)
                        Else
                            Continue For
                        End If
                    End If

                    ' No G word here: these moves rely on the modal G1 set by the descent line.
                    sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}{4}",
                                              xR_step, yR_step, xT_step, yT_step, fStr))

                    ' Mise à jour du point précédent pour le prochain calcul de Feedrate
                    lastX = xR_step
                    lastY = yR_step
                    lastA = xT_step
                    lastZ = yT_step
                Next
            Next

            ' 5. Retour à G94 et Remontée rapide
            sb.AppendLine("G94 (Switch back to G94 for safety lift)")
            sb.AppendLine("M5 (Heater OFF)")
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "G0 Y{0:F3} Z{0:F3} (Quick Lift)", clearanceY))

        Next

        sb.AppendLine("(--- END OF CUTOUTS ---)")
        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "G0 X-10 A-10 (Return to Start X)"))

        Return sb.ToString()
    End Function

    Private Sub DatToDxfSpline_Click(sender As Object, e As EventArgs) Handles DatToDxfSpline.Click
        Dim ofd As New OpenFileDialog()
        ofd.Filter = "Profiles Airfoil (*.dat)|*.dat|Tous les fichiers (*.*)|*.*"
        ofd.Title = My.Resources.Resource.ConvertToSpline

        If ofd.ShowDialog() = DialogResult.OK Then
            Try
                Dim success As Boolean = ConvertirDatEnDxfSpline(ofd.FileName)

                If success Then
                    txtStats.AppendText("✓ " & My.Resources.Resource.ConvertToSpline & " Ok" & vbCrLf)
                Else
                    MessageBox.Show(My.Resources.Resource.badDat, My.Resources.Resource._Error, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            Catch ex As Exception
                MessageBox.Show("Erreur critique : " & ex.Message, My.Resources.Resource._Error, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    Private Sub DatToDxfPolyHD_Click(sender As Object, e As EventArgs) Handles DatToDxfPolyHD.Click
        Dim ofd As New OpenFileDialog()
        ofd.Filter = "Profiles Airfoil (*.dat)|*.dat"
        ofd.Title = My.Resources.Resource.ConvertToPolylinesHD
        If ofd.ShowDialog() = DialogResult.OK Then
            Try
                Dim success As Boolean = ExportDensifiedPolyline(ofd.FileName, profileSampling)
                If success Then
                    txtStats.AppendText("✓ " & My.Resources.Resource.ConvertToPolylinesHD & " Ok" & vbCrLf)
                Else
                    MessageBox.Show(My.Resources.Resource.badDat, My.Resources.Resource._Error, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            Catch ex As Exception
                MessageBox.Show("Erreur critique : " & ex.Message, "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    Private Sub DatToDxfPoly_Click(sender As Object, e As EventArgs) Handles DatToDxfPoly.Click
        Dim ofd As New OpenFileDialog()
        ofd.Filter = "Profiles Airfoil (*.dat)|*.dat"
        ofd.Title = My.Resources.Resource.ConvertToPolylines

        If ofd.ShowDialog() = DialogResult.OK Then
            Try
                Dim success As Boolean = ConvertirDatEnDxfPoly(ofd.FileName)
                If success Then
                    txtStats.AppendText("✓ " & My.Resources.Resource.ConvertToPolylines & " Ok " & vbCrLf)
                Else
                    MessageBox.Show(My.Resources.Resource.badDat, My.Resources.Resource._Error, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            Catch ex As Exception
                MessageBox.Show("critical error : " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    Private Function ConvertirDatEnDxfSpline(fullPath As String) As Boolean
        Try
            Dim dxfPoints As New List(Of netDxf.Vector3)
            Dim invCult = System.Globalization.CultureInfo.InvariantCulture

            Dim fileLines As String() = System.IO.File.ReadAllLines(fullPath)
            ' Starts at 1, so the first line is always skipped. Lines without two parsable numbers
            ' are ignored.
            For i As Integer = 1 To fileLines.Length - 1
                Dim line As String = fileLines(i).Trim()
                If String.IsNullOrWhiteSpace(line) Then Continue For

                Dim parts() As String = line.Split(New Char() {" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length >= 2 Then
                    Dim x As Double, y As Double
                    If Double.TryParse(parts(0), Globalization.NumberStyles.Any, invCult, x) AndAlso
                   Double.TryParse(parts(1), Globalization.NumberStyles.Any, invCult, y) Then
                        ' Scaled by 100, so a chord of 1.0 becomes 100 drawing units.
                        dxfPoints.Add(New netDxf.Vector3(x * 100.0, y * 100.0, 0))
                    End If
                End If
            Next

            ' Fewer than 3 points returns False.
            If dxfPoints.Count < 3 Then Return False

            Dim pStart As netDxf.Vector3 = dxfPoints.First()
            Dim pEnd As netDxf.Vector3 = dxfPoints.Last()

            ' On crée la spline à partir des points du profil
            Dim spline As New netDxf.Entities.Spline(dxfPoints)

            ' C'est ICI qu'on décide du nombre de segments
            Dim vertexCount As Integer = 150
            ' The first and last of these vertices are replaced below by the file's exact end
            ' points.
            Dim vertexes As List(Of netDxf.Vector3) = spline.PolygonalVertexes(vertexCount)
            Dim lwVertexes As New List(Of netDxf.Entities.Polyline2DVertex)

            ' Premier point forcé pour la source de rotation
            lwVertexes.Add(New netDxf.Entities.Polyline2DVertex(pStart.X, pStart.Y))

            ' Densification de la courbe réelle
            For j As Integer = 1 To vertexes.Count - 2
                lwVertexes.Add(New netDxf.Entities.Polyline2DVertex(vertexes(j).X, vertexes(j).Y))
            Next

            ' Dernier point forcé
            lwVertexes.Add(New netDxf.Entities.Polyline2DVertex(pEnd.X, pEnd.Y))

            ' AXE DE ROTATION FERMÉ ---
            ' 1. On calcule le point médian entre le premier et le dernier point
            Dim centerX As Double = (pStart.X + pEnd.X) / 2.0
            Dim centerY As Double = (pStart.Y + pEnd.Y) / 2.0

            ' 2. On ajoute le "faux" point médian, à peine décalé en X
            Dim fauxMilieuX As Double = centerX + 0.01
            Dim fauxMilieuY As Double = centerY
            lwVertexes.Add(New netDxf.Entities.Polyline2DVertex(fauxMilieuX, fauxMilieuY))

            ' 3. On crée une Polyline fermée qui referme la section
            Dim doc As New netDxf.DxfDocument(netDxf.Header.DxfVersion.AutoCad2000)
            Dim poly As New netDxf.Entities.Polyline2D(lwVertexes)
            poly.IsClosed = True
            doc.Entities.Add(poly)
            ' ChangeExtension adds the missing dot: wing.dat is saved as wing._spline.dxf beside
            ' it.
            doc.Save(System.IO.Path.ChangeExtension(fullPath, "_spline.dxf"))

            Return True
        Catch ex As Exception When TypeOf ex IsNot IO.IOException AndAlso TypeOf ex IsNot UnauthorizedAccessException
            ' A file that cannot be read or written is the caller's critical error, not a bad DAT.
            Return False
        End Try
    End Function

End Class
