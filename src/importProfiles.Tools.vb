Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Clipper2Lib
Imports IxMilia.Stl
Imports netDxf
Imports netDxf.Entities
Imports netDxf.Tables

Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form

#Region "HD"

    ' --- FONCTION 1 : DAT vers DXF (Brute 13 cm) ---
    Private Function ConvertirDatEnDxfPoly(ByVal fullPath As String) As Boolean


        Try


            Dim polylineVertices As New List(Of Polyline2DVertex)
            Dim ci As CultureInfo = CultureInfo.InvariantCulture

            'calcul du chord pour la fermeture
            Dim xFirst As Double = 0, yFirst As Double = 0
            Dim xLast As Double = 0, yLast As Double = 0
            Dim firstDone As Boolean = False

            Dim lines As String() = File.ReadAllLines(fullPath)

            ' On commence à la ligne 1 (skip header)
            For i As Integer = 1 To lines.Length - 1
                Dim line As String = lines(i).Trim()
                If String.IsNullOrWhiteSpace(line) Then Continue For

                Dim parts As String() = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)

                If parts.Length >= 2 Then
                    Dim u As Double, v As Double

                    ' Lines whose first two fields do not parse as invariant numbers are dropped
                    ' silently. A comma is not read as a decimal separator.
                    If Double.TryParse(parts(0), NumberStyles.Any, ci, u) AndAlso Double.TryParse(parts(1), NumberStyles.Any, ci, v) Then
                        ' Unit-chord coordinates are multiplied by 100, so 0.25 becomes 25.
                        Dim x_brut As Double = u * 100.0
                        Dim y_brut As Double = v * 100.0

                        'calcul du chord pour la fermeture
                        If Not firstDone Then
                            xFirst = x_brut ' Le premier point est le bord d'attaque (X=0)
                            yFirst = y_brut
                            firstDone = True
                        End If
                        xLast = x_brut ' Le dernier point lu est le bord de fuite
                        yLast = y_brut

                        polylineVertices.Add(New Polyline2DVertex(x_brut, y_brut))
                    End If
                End If
            Next

            ' Fewer than two parsed points writes nothing and returns False.
            If polylineVertices.Count > 1 Then

                'calcul du chord pour la fermeture
                Dim xAvg As Double = ((xFirst + xLast) / 2)
                Dim yAvg = (yFirst + yLast) / 2
                ' On déplace la pointe vers l'extérieur (Droite pour l'intrados)
                ' On garde l'Y moyen pour ne pas toucher l'épaisseur du bord de fuite
                Dim xTip As Double = xAvg + 0.01
                ' Closing vertex at the midpoint of the first and last points, moved 0.01 in x.
                ' Example: ends (100, 0.2) and (100, -0.2) give (100.01, 0). The closed outline
                ' then runs last point, this vertex, first point.
                polylineVertices.Add(New Polyline2DVertex(xTip, yAvg))

                Dim doc As New DxfDocument(netDxf.Header.DxfVersion.AutoCad2000)
                Dim poly As New Polyline2D(polylineVertices) With {.IsClosed = True}
                doc.Entities.Add(poly)
                ' Output goes beside the source, with the same name and a .dxf extension.
                doc.Save(System.IO.Path.ChangeExtension(fullPath, ".dxf"))
                Return True
            Else
                Return False


            End If
        Catch ex As Exception

            ' Read, parse and save errors all come back as False without a message.
            Return False
        End Try

    End Function

    ' --- FONCTION 2 : Export DAT HD (Densifié à 1 cm) ---
    Private Function ExportDensifiedPolyline(ByVal fullPath As String, ByVal targetStep As Double) As Boolean
        Try
            Dim originalPoints As New List(Of Vector3)
            Dim ci As CultureInfo = CultureInfo.InvariantCulture
            ' Lecture des points (Standard 360 points)
            Dim lines As String() = File.ReadAllLines(fullPath)
            For i As Integer = 1 To lines.Length - 1
                Dim line As String = lines(i).Trim()
                If String.IsNullOrWhiteSpace(line) Then Continue For
                Dim parts As String() = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length >= 2 Then
                    Dim u As Double, v As Double
                    If Double.TryParse(parts(0), NumberStyles.Any, ci, u) AndAlso
                       Double.TryParse(parts(1), NumberStyles.Any, ci, v) Then
                        originalPoints.Add(New Vector3(u * 100.0, v * 100.0, 0))
                    End If
                End If
            Next

            If originalPoints.Count < 3 Then Return False

            'Following only required if exit is tip only without TE point
            Dim pStart As Vector3 = originalPoints.First() ' B1
            Dim pEnd As Vector3 = originalPoints.Last()    ' B2
            Dim splineSource As New Spline(originalPoints)
            ' Étape 2 : On calcule la longueur ACTUELLE de la spline
            Dim currentLength As Double = 0
            ' Length is measured along the straight segments between the read points, not along
            ' the spline, and only sets the vertex count. Example: a length of 250 with targetStep
            ' 1 gives 250. Any result under 100 becomes 100.
            For i As Integer = 0 To originalPoints.Count - 2
                currentLength += Vector3.Distance(originalPoints(i), originalPoints(i + 1))
            Next

            ' Étape 3 : Calcul du nombre de vertices pour obtenir targetStep
            ' Exempel: 120mm de corde / 1mm de pas = 120 segments
            Dim nbVertices As Integer = CInt(Math.Ceiling(currentLength / targetStep))

            ' Par sécurité pour la fermeture aux bords, on garde un minimum
            If nbVertices < 100 Then nbVertices = 100

            Dim extractedPoints As List(Of Vector3) = splineSource.PolygonalVertexes(nbVertices)
            ' --- CONVERSION EN POLYLINE2D (Logic DXF 2000) ---
            Dim dxfVertices As New List(Of Polyline2DVertex)

            ' 1. Ajouter le Trailing Edge
            dxfVertices.Add(New Polyline2DVertex(pStart.X, pStart.Y))

            ' 2. Ajouter les points subdivisés
            ' On boucle en évitant de doubler les extrémités
            For i As Integer = 1 To extractedPoints.Count - 2
                ' The first and last spline vertices are skipped and replaced by the file's own
                ' end points, so the outline begins and ends exactly on them.
                dxfVertices.Add(New Polyline2DVertex(extractedPoints(i).X, extractedPoints(i).Y))
            Next

            ' 3. Ajouter le Leading Edge
            dxfVertices.Add(New Polyline2DVertex(pEnd.X, pEnd.Y))

            ' (IMPORTANT) : Calculer les coordonnées du point de sécurité pour la pointe
            Dim midXCoord As Double = (pStart.X + pEnd.X) / 2.0
            Dim midYCoord As Double = (pStart.Y + pEnd.Y) / 2.0
            Dim tipXCoord As Double = midXCoord + 0.01 ' +0.1mm = +0.01cm

            ' On AJOUTE ce point à la liste des sommets de la Polyline2D
            dxfVertices.Add(New Polyline2DVertex(tipXCoord, midYCoord))

            ' --- CRÉATION DU DOCUMENT DXF 2000 ---

            Dim doc As New DxfDocument(netDxf.Header.DxfVersion.AutoCad2000)

            ' Création de l'entité 2D
            Dim poly As New Polyline2D(dxfVertices)
            poly.IsClosed = True
            doc.Entities.Add(poly)

            ' "naca.dat" becomes "naca_HD.dxf". ChangeExtension with "" leaves a trailing dot,
            ' which TrimEnd removes.
            Dim dxfPath As String = System.IO.Path.ChangeExtension(fullPath, "").TrimEnd("."c) & "_HD.dxf"
            doc.Save(dxfPath)

            'Results
            txtStats.Clear()

            txtStats.AppendText($"✓ .dat HD convertion  : {nbVertices} segments ({targetStep}mm).{vbCrLf}")


            Return True

        Catch ex As Exception

            ' Errors return False with no message and leave txtStats as it was.
            Return False
        End Try
    End Function

    Private Function ExportDensifiedDat(ByVal fullPath As String, ByVal targetStep As Double) As Boolean
        Try
            Dim originalPoints As New List(Of Vector3)
            Dim ci As CultureInfo = CultureInfo.InvariantCulture

            ' 1. Lecture des points (Standard 360 points)
            Dim lines As String() = File.ReadAllLines(fullPath)
            For i As Integer = 1 To lines.Length - 1
                Dim line As String = lines(i).Trim()
                If String.IsNullOrWhiteSpace(line) Then Continue For
                Dim parts As String() = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length >= 2 Then
                    Dim u As Double, v As Double
                    If Double.TryParse(parts(0), NumberStyles.Any, ci, u) AndAlso
                       Double.TryParse(parts(1), NumberStyles.Any, ci, v) Then
                        ' The ×100 here is undone on writing, so the output keeps the file's
                        ' units. Its only effect is that targetStep counts in hundredths of a file
                        ' unit: a step of 1 means 0.01.
                        originalPoints.Add(New Vector3(u * 100.0, v * 100.0, 0))
                    End If
                End If
            Next

            If originalPoints.Count < 3 Then Return False

            Dim pStart As Vector3 = originalPoints.First()
            Dim pEnd As Vector3 = originalPoints.Last()

            ' Utilisation de la spline pour le rééchantillonnage (Identique DXF mais pas en cm)
            Dim splineSource As New Spline(originalPoints)
            Dim currentLength As Double = 0
            For i As Integer = 0 To originalPoints.Count - 2
                currentLength += Vector3.Distance(originalPoints(i), originalPoints(i + 1))
            Next

            Dim nbVertices As Integer = CInt(Math.Ceiling(currentLength / targetStep))
            If nbVertices < 100 Then nbVertices = 100
            Dim extractedPoints As List(Of Vector3) = splineSource.PolygonalVertexes(nbVertices)

            ' 2. Ecriture du fichier .dat au format Selig (standard profil avion)
            Dim outputPath As String = System.IO.Path.ChangeExtension(fullPath, "").TrimEnd("."c) & "_HD.dat"

            Using writer As New StreamWriter(outputPath)
                ' La première ligne doit être le nom du profil (Header)
                writer.WriteLine(System.IO.Path.GetFileNameWithoutExtension(outputPath))

                For i As Integer = 0 To extractedPoints.Count - 1
                    Dim pt As Vector3 = extractedPoints(i)

                    ' Forçage des points extrémités pour la fermeture
                    If i = 0 Then
                        ' The first and last samples are replaced by the original end points, so
                        ' both ends match the input exactly.
                        pt = pStart
                    ElseIf i = extractedPoints.Count - 1 Then
                        pt = pEnd
                    End If

                    ' On divise par 100 pour repasser au format Dat (0.0 à 1.0)
                    writer.WriteLine(String.Format(ci, "{0:F7}   {1:F7}", pt.X / 100.0, pt.Y / 100.0))
                Next
            End Using

            txtStats.Clear()
            txtStats.AppendText($"✓ .dat HD généré : {nbVertices + 1} points (Pas: {targetStep}mm).{vbCrLf}")

            Return True

        Catch ex As Exception
            ' Unlike the other exporters, this one reports failure in a message box.
            MessageBox.Show("Erreur conversion DAT HD : " & ex.Message)
            Return False
        End Try
    End Function


    ' --- CONNECTEUR 1 : DAT TO DAT HD (1cm) ---
    Private Sub DatToDatHD_Click(sender As Object, e As EventArgs) Handles DatToDatHD.Click
        Using ofd As New OpenFileDialog()
            ofd.Filter = "Profils DAT (*.dat)|*.dat"
            ofd.Title = "Sélectionner un profil à densifier"

            If ofd.ShowDialog() = DialogResult.OK Then
                ' The return value is ignored because failures are already shown inside.
                ' profileSampling sets the step.
                ExportDensifiedDat(ofd.FileName, profileSampling)
            End If
        End Using
    End Sub


    Private Sub ClearProfiles_Click(sender As Object, e As EventArgs) Handles ClearProfiles.Click
        ' After clearing, the chord and washout fields are unlocked and geometry and paths are
        ' recomputed.
        ClearAllData()

        ' Les champs de saisie manuelle redeviennent modifiables
        txtRootChord.ReadOnly = False
        txtTipChord.ReadOnly = False
        txtTipWashout.ReadOnly = False

        ' On force la mise à jour
        ComputeGeometry()
        UpdateFinalPaths()
    End Sub


    ''' <summary>
    ''' Génère le fichier HD DXF 2000 avec NORMALISATION X/C, simulation du cintre /chord "Helih"
    ''' </summary>
    Private Function ConvertDatToHDPolylineDxf(ByVal fullPath As String, ByVal targetChord As Double, ByVal washout As Double, ByVal label As String, ByVal targetStep As Double) As String
        Try
            Dim datPoints As New List(Of Vector3)
            Dim ci As CultureInfo = CultureInfo.InvariantCulture

            Dim lines As String() = File.ReadAllLines(fullPath)

            For i As Integer = 1 To lines.Length - 1
                Dim line As String = lines(i).Trim()
                If String.IsNullOrWhiteSpace(line) Then Continue For
                Dim parts As String() = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)

                If parts.Length >= 2 Then
                    Dim u As Double, v As Double
                    If Double.TryParse(parts(0), NumberStyles.Any, ci, u) AndAlso
                       Double.TryParse(parts(1), NumberStyles.Any, ci, v) Then
                        datPoints.Add(New Vector3(u, v, 0))
                    End If
                End If
            Next

            ' Returns "" when fewer than three points parse or on any error, so callers must treat
            ' "" as failure.
            If datPoints.Count < 3 Then Return ""

            ' --- ÉTAPE 1 : NORMALISATION (Extrados/Intrados) ---
            Dim minX As Double = datPoints.Min(Function(p) p.X)
            Dim maxX As Double = datPoints.Max(Function(p) p.X)
            Dim datChord As Double = maxX - minX


            ' Corde normalisée de 0 à 1, conserve l'épaisseur du profil
            Dim normalizedPoints As New List(Of Vector3)
            For Each p In datPoints
                ' Shifts x to start at 0 and divides both axes by the x range, so the chord
                ' becomes 1 and thickness keeps its ratio. Y is not shifted. Example: with x
                ' running from 0 to 0.98, (0.49, 0.06) becomes (0.5, about 0.0612).
                normalizedPoints.Add(New Vector3((p.X - minX) / datChord, p.Y / datChord, 0))
            Next

            ' Points de fermeture
            Dim pEndUp As Vector3 = normalizedPoints.First() ' Point extrados Bord Fuite
            Dim pEndLow As Vector3 = normalizedPoints.Last() ' Point intrados bord fuite

            ' Simulation Cintre Helich
            Dim incrementX = targetStep / targetChord

            ' --- ÉTAPE 2 : RÉÉCHANTILLONNAGE SUR CHORD UNITAIRE ---
            Dim splineSource As New Spline(normalizedPoints)
            ' The count covers the whole outline, not one surface. Example: a step of 1 on a 200
            ' chord gives incrementX 0.005 and Ceiling(2.1 / 0.005) = 420 vertices. Anything below
            ' 200 is raised to 200.
            Dim numPointsPerSurface As Integer = CInt(Math.Ceiling(2.1 / incrementX))
            If numPointsPerSurface < 200 Then numPointsPerSurface = 200
            Dim extractedPoints As List(Of Vector3) = splineSource.PolygonalVertexes(numPointsPerSurface)

            ' --- ÉTAPE 3 : MISE À L'ÉCHELLE, ROTATION WASHOUT ---
            Dim washoutRad As Double = washout * (Math.PI / 180.0)
            Dim scaledPoints As New List(Of Polyline2DVertex)

            ' 1. On adapte les points du profil à la corde de travail et au washout
            For Each p In extractedPoints
                ' Mise à l'échelle de la corde et des ordonnées
                Dim xPos As Double = p.X * targetChord
                Dim yPos As Double = p.Y * targetChord

                ' Rotation du Washout (si applicable)
                Dim xRot As Double = xPos * Math.Cos(washoutRad) - yPos * Math.Sin(washoutRad)
                Dim yRot As Double = xPos * Math.Sin(washoutRad) + yPos * Math.Cos(washoutRad)

                scaledPoints.Add(New Polyline2DVertex(xRot, yRot))
            Next


            ' 2. CALCUL ET MISE EN PLACE DE LA PLAQUETTE AMÉLIORÉE (TIP)
            Dim xEndUp As Double = (pEndUp.X + pEndLow.X) / 2 * targetChord
            Dim yEndUp As Double = (pEndUp.Y + pEndLow.Y) / 2 * targetChord
            Dim chord As Double = xEndUp
            Dim xIn = chord + 0.01
            Dim yIn = yEndUp

            ' Application du Washout à ce point spécifique avant de l'ajouter
            Dim xEndTip As Double = xIn * Math.Cos(washoutRad) - yIn * Math.Sin(washoutRad)
            Dim yEndTip As Double = xIn * Math.Sin(washoutRad) + yIn * Math.Cos(washoutRad)
            scaledPoints.Add(New Polyline2DVertex(xEndTip, yEndTip))

            ' --- 4. Après la boucle de création scaledPoints (VÉRIFICATION DE SÉCURITÉ) ---

            ' Trouver la distance maximale entre deux points quelconques dans la liste
            Dim maxDistSq As Double = 0
            ' The span is the largest distance between any two vertices, checked over all pairs.
            ' Cost grows with the square of the count: 420 vertices means about 88,000 pairs. The
            ' closing vertex, 0.01 past the chord, is left out.
            For p1Idx = 0 To scaledPoints.Count - 1
                For p2Idx = p1Idx + 1 To scaledPoints.Count - 2
                    Dim distSq = (scaledPoints(p1Idx).Position.X - scaledPoints(p2Idx).Position.X) ^ 2 +
                             (scaledPoints(p1Idx).Position.Y - scaledPoints(p2Idx).Position.Y) ^ 2
                    If distSq > maxDistSq Then maxDistSq = distSq
                Next
            Next
            Dim currentChord As Double = Math.Sqrt(maxDistSq)

            ' Si l'écart dépasse la tolérance, c'est que la forme s'est déformée (saut de rescale)
            If currentChord > 0 AndAlso Math.Abs(currentChord - targetChord) > 0.001 Then
                Dim scaleFix = targetChord / currentChord
                For i As Integer = 0 To scaledPoints.Count - 1
                    Dim fixedX As Double = scaledPoints(i).Position.X * scaleFix
                    Dim fixedY As Double = scaledPoints(i).Position.Y * scaleFix
                    scaledPoints(i) = New Polyline2DVertex(fixedX, fixedY)
                Next
            End If

            ' --- ÉTAPE 4 : EXPORTATION DXF (DXF 2000) ---
            Dim dxfDoc As New DxfDocument(netDxf.Header.DxfVersion.AutoCad2000)
            Dim poly2D As New Polyline2D(scaledPoints) With {.IsClosed = True}
            dxfDoc.Entities.Add(poly2D)

            Dim cleanName As String = IO.Path.GetFileNameWithoutExtension(fullPath)
            ' targetChord is written with the current culture, so 200.5 can appear as "200,5" in
            ' the file name.
            Dim newFileName As String = $"{cleanName}_{label}_{targetChord}_HD.dxf"
            Dim outputPath As String = System.IO.Path.Combine(IO.Path.GetDirectoryName(fullPath), newFileName)

            dxfDoc.Save(outputPath)

            ' 1. Récupération du nom formaté dans la langue réelle de l'exécution
            Dim chordDisplay As String = My.Resources.Resource.ResourceManager.GetString(label)
            ' 2. Injection du nom dynamique à l'intérieur du template de phrase
            Dim formattedMsg As String = String.Format(My.Resources.Resource.SegmentsLoaded, chordDisplay, numPointsPerSurface)

            txtStats.AppendText(formattedMsg & vbCrLf)

            Return outputPath

        Catch ex As Exception
            ' This method only appends to txtStats and never clears it, so reports from successive
            ' calls stay together.
            txtStats.AppendText($"Error conversion to HD ({label}): " & ex.Message & vbCrLf)
            Return ""
        End Try
    End Function

#End Region


    Private Sub About_Click(sender As Object, e As EventArgs) Handles About.Click
        Try
            Dim url As String = "https://project-page.example/wing-cutter"

            Dim result As DialogResult = MessageBox.Show(versionNumber & " --> " & My.Resources.Resource.about_version, "WihoWi", MessageBoxButtons.OKCancel, MessageBoxIcon.Information)

            If result = DialogResult.OK Then
                ' UseShellExecute is needed to open a URL in the default browser on .NET. Choosing
                ' Cancel skips opening.
                Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
            End If
        Catch ex As Exception
            MessageBox.Show(My.Resources.Resource.UnableOpenLink & ex.Message, My.Resources.Resource._Error, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub Language_Click(sender As Object, e As EventArgs) Handles Language.Click
        Try
            Dim sysLang As String = System.Globalization.CultureInfo.InstalledUICulture.TwoLetterISOLanguageName.ToUpper()

            ' 1. Calcul du nouveau statut de la langue
            If Lang = "EN" Then
                Lang = sysLang
            Else
                Lang = "EN"
            End If

            ' 2. Sauvegarde INI
            Dim ini As New IniFile(Application.StartupPath & "\config.ini")
            ' Nothing here reloads the interface. The new choice is only written to config.ini in
            ' the program folder.
            ini.Write("Settings", "Language", Lang)

            ' 3. Gestion du message par langue (sans CultureInfo)
            Dim msgChangeLanguage As String
            ' Only FR and EN have their own text. Any other code gets a mixed English and French
            ' message.
            If Lang = "FR" Then
                msgChangeLanguage = "L'application est maintenant configurée en Français. Veuillez redémarrer."
            ElseIf Lang = "EN" Then
                msgChangeLanguage = "Application is now set to English. Please restart."
            Else
                msgChangeLanguage = "Language set to " & Lang & ". Please restart / Langue réglée sur " & Lang & ". Veuillez redémarrer."
            End If

            MessageBox.Show(msgChangeLanguage, My.Resources.Resource.Language, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(My.Resources.Resource._Error & ex.Message)
        End Try
    End Sub

    Public Sub CalibrateKerfs()
        ' Rectangle de calibration 50 x 10 mm
        Dim rectHeight = 10.0 ' Hauteur du rectangle (mm)
        Dim rectLength = 50.0 ' Longueur du rectangle (mm)

        ' Configuration fixe
        Dim ci As CultureInfo = CultureInfo.InvariantCulture

        ' 1. Récupération des dimensions
        Dim currWire As Double = 800
        Dim currSpan As Double = 500

        ' These fields are parsed with the current culture, unlike the profile files.
        If Not Double.TryParse(txtWireLength.Text, currWire) Then currWire = 800
        If Not Double.TryParse(txtWingLength.Text, currSpan) Then currSpan = 500

        ' Wire overhang on each side. Example: wire 800 and span 500 give 150, keepX_root 1.3 and
        ' keepX_tip 0.3.
        Dim netXOverhang As Double = (currWire - currSpan) / 2
        Dim keepX_root As Double = (netXOverhang + currSpan) / currSpan
        Dim keepX_tip As Double = netXOverhang / currSpan

        ' Marges de sécurité récupérées du formulaire
        Dim marginX As Double = 0
        Dim marginY As Double = 0
        Double.TryParse(txtStockRLMargin.Text, marginX)
        Double.TryParse(txtBottomMargin.Text, marginY)
        ' This also overwrites the class-level safety value.
        Double.TryParse(txtSafety.Text, safety)

        ' --- KERF SETTINGS ---
        Dim rightKerfValue As Double : Double.TryParse(txtRightkerf.Text, rightKerfValue)
        Dim leftKerfValue As Double : Double.TryParse(txtLeftkerf.Text, leftKerfValue)

        ' Calcul de l'Offset latéral
        Dim rightKerf = rightKerfValue / 2
        Dim leftKerf = leftKerfValue / 2

        ' Vitesse d'avance ajustée au côté le plus long du fil
        Dim typedFeed As Double = 1000
        If Not Double.TryParse(txtFeedRate.Text, typedFeed) Then typedFeed = 1000
        ' The typed feed is multiplied by the larger ratio and rounded: 1000 × 1.3 gives "1300".
        Dim feed = typedFeed * Math.Max(keepX_root, keepX_tip)
        Dim feedText As String = feed.ToString("F0", ci)

        Dim tempRef = txtTemperature.Text.Trim()

        ' --- CALCUL DE RAPPORT POUR L'ÉPAISSEUR ---
        Dim tipRatio As Double = 1.0
        Try
            ' Si l'utilisateur a choisi un profil .DAT, ces boîtes contiennent déjà les mm calculés
            Dim dRoot As String = txtRootChord.Text
            Dim dTip As String = txtTipChord.Text

            ' An unparsable chord, or a root of zero or less, keeps the ratio at 1. Otherwise the
            ' tip side is shortened: root 200 and tip 150 give a 37.5 mm side.
            If CDbl(dRoot) > 0 Then
                tipRatio = CDbl(dTip) / CDbl(dRoot)
            End If
        Catch
            tipRatio = 1.0 ' Sécurité par défaut
        End Try

        Dim dxTip As Double = rectLength * tipRatio

        ' --- COORDONNÉES DU RECTANGLE ---
        ' Côté X/Y : kerf droit, côté A/Z : kerf gauche
        Dim startX = marginX
        ' X/Y use the right kerf and A/Z the left. The top, the bottom and the far side grow by
        ' half the kerf; the start side does not.
        Dim dyBot As Double = marginY - rightKerf
        Dim dyTop As Double = marginY + rectHeight + rightKerf
        Dim dzBot As Double = marginY - leftKerf
        Dim dzTop As Double = marginY + rectHeight + leftKerf

        ' --- CONSTRUCTION DES COORDONNÉES POUR LE FICHIER G-CODE ---
        ' Structure Item1=X_target , Item2=Y_target , Item3=A_target , Item4=Z_target
        Dim rectCoords = New (Double, Double, Double, Double)() {
            (startX, dyTop, startX, dzTop),
            (startX + rectLength + rightKerf, dyTop, startX + dxTip + leftKerf, dzTop),
            (startX + rectLength + rightKerf, dyBot, startX + dxTip + leftKerf, dzBot),
            (startX, dyBot, startX, dzBot)
        }

        ' --- CONSTRUCTION DU CONTENU DU FICHIER G-CODE ---
        Dim sb As New StringBuilder()

        ' 1. CRITIQUE : Mode Absolu et Unités
        sb.AppendLine("(--- WiHoWI : CALIBRATION KERF (rectangle 50 x 10 mm) ---)")
        sb.AppendLine("G90 (Absolute)")
        sb.AppendLine("G21 (mm)")

        ' --- EN-TÊTE D'IDENTIFICATION ---
        sb.AppendLine("%")
        sb.AppendLine("(--- Wing Cutting Project ---)")
        sb.AppendLine($"(Generated: {Date.Now:yyyy-MM-dd HH:mm})")
        ' The raw field text is written here, not the parsed values.
        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Wire Length: {0} mm) (Wing Length: {1} mm)", txtWireLength.Text, txtWingLength.Text))
        ' These header labels report the rectangle sides, 50 mm and the tip side, not wing chords.
        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Root Chord: {0:F2} mm) (Tip Chord: {1:F2} mm)", rectLength, dxTip))
        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Backsweep: {0} mm) (Dihedral: {1} deg)", 0, 0))
        sb.AppendLine("(---------------------------)")

        ' --- 2. CONFIGURATION MACHINE ET TEMPÉRATURE ---
        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Temperature: {0})", txtTemperature.Text))

        ' --- VITESSE DE DÉCOUPE ---
        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Target Feedrate: {0} mm/min)", txtFeedRate.Text))
        sb.AppendLine("(Mode: G94 Constant Feedrate)")
        sb.AppendLine("(---------------------------)")

        ' Point initial du stock
        sb.AppendLine("(Start Stock edge projected)")
        ' Rapid move to X0/A0 at the bottom heights, before the heater starts.
        sb.AppendLine(String.Format(ci, "G0 X0.000 Y{0:F3} A0.000 Z{1:F3}", dyBot, dzBot))

        ' Démarrage et montée en température (Heater)
        sb.AppendLine($"M3 S{tempRef} (heater)")
        sb.AppendLine("G4 P2 (Stabilisation)")

        ' Approche horizontale
        sb.AppendLine("(Horizontal leadin projected)")
        ' Feed is given only on this first G1. Because G-code feed is modal, it carries over to
        ' the following moves.
        sb.AppendLine(String.Format(ci, "G1 X{0:F3} Y{1:F3} A{2:F3} Z{3:F3} F{4}", startX, dyBot, startX, dzBot, feedText))

        ' Exécution du rectangle
        sb.AppendLine("(Rectangle projected)")
        ' The path climbs the start side, runs along the top, drops at the far side and returns
        ' along the bottom to the lead-in point.
        For i As Integer = 0 To rectCoords.Length - 1
            sb.AppendLine(String.Format(ci, "G1 X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", rectCoords(i).Item1, rectCoords(i).Item2, rectCoords(i).Item3, rectCoords(i).Item4))
        Next

        ' LIGNE FINALE : Retour à Y=0 (Sortie de stock)
        sb.AppendLine("(Exit stock to zero projected)")
        ' The exit to 5 mm behind X0/A0 at zero height runs with the heater still on. M5 follows.
        sb.AppendLine("G1 X-5 Y0 A-5 Z0 ")
        sb.AppendLine("M5 (stop heater)")
        sb.AppendLine("M02")

        ' --- ÉTAPE : SAUVEGARDE FINALE ---
        Using saveFile As New SaveFileDialog()
            saveFile.Filter = "G-Code (*.nc)|*.nc"
            saveFile.FileName = "Calibration_kerf(50x10).nc"

            If saveFile.ShowDialog() = DialogResult.OK Then
                File.WriteAllText(saveFile.FileName, sb.ToString())

                'Results
                txtStats.Clear()

                txtStats.AppendText(My.Resources.Resource.CalibrateKerfGcodeGenerated & vbCrLf)
            End If
        End Using
    End Sub

    Private Sub calibrateKerf_Click(sender As Object, e As EventArgs) Handles calibrateKerf.Click

        CalibrateKerfs()

    End Sub
    ''' <summary>
    ''' Angle in degrees from the lowest-x point to the highest-x point, counter-clockwise positive.
    ''' Example: (0, 0) to (200, -7) gives about -2.0°.
    ''' </summary>
    Private Function GetProfileAngle(pts As List(Of Point3D)) As Double
        ' A null list or fewer than two points returns 0.
        If pts Is Nothing OrElse pts.Count < 2 Then Return 0
        Dim aPt = pts(0)
        Dim minX = pts(0).X

        For i = 1 To pts.Count - 1
            ' The strict comparison keeps the first point when several share the lowest x.
            If pts(i).X < minX Then
                minX = pts(i).X
                aPt = pts(i)
            End If
        Next

        Dim maxX = pts(0).X
        For i = 1 To pts.Count - 1
            If pts(i).X > maxX Then maxX = pts(i).X
        Next

        Dim maxLayer = New List(Of Point3D)
        For i = 0 To pts.Count - 1
            ' Points within 0.0001 of the highest x are treated as one blunt end, and their y
            ' values are averaged.
            If Math.Abs(pts(i).X - maxX) < 0.0001 Then
                maxLayer.Add(pts(i))
            End If
        Next

        Dim bPt As Point3D
        If maxLayer.Count > 1 Then
            Dim avgY As Double = 0
            For Each p In maxLayer
                avgY += p.Y
            Next
            bPt = New Point3D(maxX, avgY / maxLayer.Count, 0)
        Else
            ' The list always holds at least the highest-x point itself, so index 0 exists.
            bPt = maxLayer(0)
        End If

        ' Calcul de l'angle de LE à TE
        ' Point3D utilise .X et .Y
        Return Math.Atan2(bPt.Y - aPt.Y, bPt.X - aPt.X) * (180.0 / Math.PI)
    End Function
    ''' <summary>
    ''' Each keystroke in these fields recomputes geometry and paths.
    ''' </summary>
    Private Sub txtWingLength_TextChanged(sender As Object, e As EventArgs) Handles txtWingLength.TextChanged
        ComputeGeometry()
        UpdateFinalPaths()
    End Sub
    Private Sub txtWireLength_TextChanged(sender As Object, e As EventArgs) Handles txtWireLength.TextChanged
        ComputeGeometry() ' Recalcule tout point par point
        UpdateFinalPaths()
    End Sub
    Private Sub txtEntryAngle_TextChanged(sender As Object, e As EventArgs) Handles txtEntryAngle.TextChanged
        ComputeGeometry() ' Recalcule tout point par point
        UpdateFinalPaths()
    End Sub
    Private Sub txtExitAngle_TextChanged(sender As Object, e As EventArgs) Handles txtExitAngle.TextChanged
        ComputeGeometry() ' Recalcule tout point par point
        UpdateFinalPaths()
    End Sub
    Private Sub txtSafety_TextChanged(sender As Object, e As EventArgs) Handles txtSafety.TextChanged
        ComputeGeometry() ' Recalcule tout point par point
        UpdateFinalPaths()
    End Sub
    Private Sub txtEntryLength_TextChanged(sender As Object, e As EventArgs) Handles txtEntryLength.TextChanged
        ComputeGeometry() ' Recalcule tout point par point
        UpdateFinalPaths()
    End Sub
    Private Sub txtFeedRate_TextChanged(sender As Object, e As EventArgs) Handles txtFeedRate.TextChanged
        ComputeGeometry() ' Recalcule tout point par point
        UpdateFinalPaths()
    End Sub
    Private Sub txtExitLength_TextChanged(sender As Object, e As EventArgs) Handles txtExitLength.TextChanged
        ComputeGeometry() ' Recalcule tout point par point
        UpdateFinalPaths()
    End Sub

    ''' <summary>
    ''' Even-odd ray test counting edge crossings to the left of p. The half-open comparisons count
    ''' a vertex lying exactly at p.Y only once. They also guarantee the two y values differ before
    ''' the division. An empty list returns False.
    ''' </summary>
    Public Shared Function IsPointInPolygon(p As Point3D, ByVal polygon As List(Of Point3D)) As Boolean
        Dim inside As Boolean = False
        Dim j As Integer = polygon.Count - 1
        For i As Integer = 0 To polygon.Count - 1
            If (polygon(i).Y < p.Y AndAlso polygon(j).Y >= p.Y) OrElse (polygon(j).Y < p.Y AndAlso polygon(i).Y >= p.Y) Then
                If (polygon(i).X + (p.Y - polygon(i).Y) / (polygon(j).Y - polygon(i).Y) * (polygon(j).X - polygon(i).X) < p.X) Then
                    inside = Not inside
                End If
            End If
            j = i
        Next
        Return inside
    End Function


End Class
