' Reads a STEP text file and turns its two outermost planar sections into flattened 2D wing
' geometry for the root and the tip, plus the span between them. ExtractRootAndTip indexes every
' '#id=...;' entity and resolves CARTESIAN_POINT coordinates. It then converts circles, spline and
' polyline curves and edge curves into point lists, grouped by plane Z through EnregistrerPlanZ.
' AssembleLoops chains the lowest and highest planes into closed loops, where the loop of largest
' area becomes the main profile and the others become cutouts. The tip is translated and rotated
' by the measured washout so its chord lies along the root's, and SyncAndResampleCutouts then
' pairs and resamples the cutouts in place. Several measured values are also written into text
' boxes on importProfiles.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Public Class StepReader

    ''' <summary>
    ''' Returns (root, tip, span). On any exception it shows the message and returns two new
    ''' WingDxfData with span 0. With fewer than two Z planes it returns the still-empty geometries
    ''' and 0. The two geometries are assigned by chord length further down, not by Z.
    ''' </summary>
    Public Shared Function ExtractRootAndTip(filePath As String) As (WingDxfData, WingDxfData, Double)
        Dim rootGeom As New WingDxfData()
        Dim tipGeom As New WingDxfData()
        Dim envergurePhysique As Double = 0.0

        ' Sampling step is read from importProfiles; a failed read or a value of zero or below
        ' falls back to 0.1. It is handed to AssembleLoops for both planes.
        Dim Echantillonnage As Double = 0.1
        Try
            Echantillonnage = importProfiles.profileSampling
        Catch
            Echantillonnage = 0.1
        End Try
        If Echantillonnage <= 0 Then Echantillonnage = 0.1

        Try

            ' 1. CHARGEMENT ET NETTOYAGE
            Dim dictPoints As New Dictionary(Of String, Point3D)
            ' With every space and line break removed, an entity split across lines becomes one
            ' string, and the later regexes can assume no blanks, for example between a quoted
            ' name and the following comma. Spaces inside quoted names disappear too.
            Dim contenuComplet As String = System.IO.File.ReadAllText(filePath).Replace(" ", "").Replace(vbCr, "").Replace(vbLf, "")
            ' Lazy match up to the first semicolon after '#id='. Lines without a '#number='
            ' prefix, such as header entries, produce no match.
            Dim matchesStandard As MatchCollection = Regex.Matches(contenuComplet, "(#[0-9]+)=(.*?);")
            Dim dictSimple As New Dictionary(Of String, String)

            ' REMPLIR LE DICT (UNE SEULE FOIS)
            For Each match As Match In matchesStandard
                ' A repeated id keeps its last definition. Upper-casing makes every keyword test
                ' below case-independent and turns exponent markers into 'E', which the numeric
                ' regexes expect.
                dictSimple(match.Groups(1).Value) = match.Groups(2).Value.ToUpper()
            Next

            ' EXTRACTION DES VRAIS POINTS 3D
            For Each idPoint As String In dictSimple.Keys
                Dim ctnPoint As String = dictSimple(idPoint)
                If ctnPoint.Contains("CARTESIAN_POINT") Then
                    ' In CARTESIAN_POINT('name',(x,y,z)) the last opening parenthesis starts the
                    ' coordinate list. Points with fewer than three coordinates are not recorded,
                    ' so nothing that refers to them can resolve.
                    Dim pStart As Integer = ctnPoint.LastIndexOf("("c)
                    Dim pEnd As Integer = ctnPoint.IndexOf(")", pStart)
                    If pStart <> -1 AndAlso pEnd > pStart Then
                        Dim coords As String() = ctnPoint.Substring(pStart + 1, pEnd - pStart - 1).Split(","c)
                        If coords.Length >= 3 Then
                            Dim px As Double = Double.Parse(coords(0), CultureInfo.InvariantCulture)
                            Dim py As Double = Double.Parse(coords(1), CultureInfo.InvariantCulture)
                            Dim pz As Double = Double.Parse(coords(2), CultureInfo.InvariantCulture)
                            dictPoints(idPoint) = New Point3D(px, py, pz)
                        End If
                    End If
                End If
            Next

            ' ====================================================================
            ' ÉTAPE 3 : ALGORITHME DE CONSTRUCTION DES CONTOURS
            ' ====================================================================
            Dim tempCurves As New Dictionary(Of Double, List(Of List(Of Point3D)))
            ' Both dictionaries are keyed by the canonical plane Z from EnregistrerPlanZ, which
            ' creates both entries together. tempCurves holds open pieces already flattened to Z =
            ' 0, and tempCircles holds whole circles.
            Dim tempCircles As New Dictionary(Of Double, List(Of List(Of Point3D)))

            ' Circles that an edge trims between two different vertices are arcs of an outline,
            ' drawn with that edge below, and not holes.
            Dim cerclesCoupes As New HashSet(Of String)
            For Each valeur As String In dictSimple.Values
                ' Groups are the start vertex, the end vertex and the underlying curve. An edge
                ' whose start and end are the same vertex does not add its circle to the set, so
                ' that circle is still drawn whole below.
                Dim mArete = Regex.Match(valeur, "^EDGE_CURVE\('[^']*',(#[0-9]+),(#[0-9]+),(#[0-9]+)")
                If mArete.Success AndAlso mArete.Groups(1).Value <> mArete.Groups(2).Value Then cerclesCoupes.Add(mArete.Groups(3).Value)
            Next

            ' A. TRAITEMENT DES CERCLES (Trous de flèche)
            For Each key As String In dictSimple.Keys
                Dim value As String = dictSimple(key)
                Dim listePointCourbe As New List(Of Point3D)
                ' This test comes before the line-like keywords, so any entity text containing
                ' CIRCLE is handled only in this branch.
                If value.Contains("CIRCLE") Then
                    ' Use regex to extract axis and radius
                    Dim mCirc = Regex.Match(value, "CIRCLE\(.*?,(#[0-9]+),([0-9\.]+)\)")
                    ' The regex captures the placement reference and the radius, and the radius
                    ' must be plain digits and dots for the match to succeed. A trimmed circle, or
                    ' one that fails to match, leaves listePointCourbe empty, so nothing is stored
                    ' for it here.
                    If mCirc.Success AndAlso Not cerclesCoupes.Contains(key) Then
                        Dim axisPlacementId = mCirc.Groups(1).Value
                        Dim radius = Double.Parse(mCirc.Groups(2).Value, CultureInfo.InvariantCulture)
                        Dim center As Point3D
                        Dim axisId = ""
                        ' Find center from AXIS2_PLACEMENT_3D
                        If dictSimple.ContainsKey(axisPlacementId) AndAlso dictSimple(axisPlacementId).Contains("AXIS2_PLACEMENT_3D") Then
                            ' The first reference after the placement's name is its location, used
                            ' as the centre.
                            Dim mAxis = Regex.Match(dictSimple(axisPlacementId), "AXIS2_PLACEMENT_3D\(.*?,(#[0-9]+)")
                            If mAxis.Success Then
                                axisId = mAxis.Groups(1).Value
                            End If
                        End If
                        If dictPoints.ContainsKey(axisId) Then
                            center = dictPoints(axisId)
                            ' Generate circle points
                            For angle = 0 To 360 Step 6
                                Dim rad = angle * Math.PI / 180.0
                                Dim px = center.X + radius * Math.Cos(rad)
                                Dim py = center.Y + radius * Math.Sin(rad)
                                listePointCourbe.Add(New Point3D(px, py, center.Z))
                            Next
                        End If
                    End If
                    If listePointCourbe.Count >= 2 Then
                        Dim z = EnregistrerPlanZ(listePointCourbe, tempCurves, tempCircles)

                        ' 2. LA CONVERSION (Vient de Claude)
                        ' On transforme la liste de Point3D en List(Of Point3D)
                        Dim listeForme As List(Of Point3D) = listePointCourbe.Select(
                Function(p) New Point3D(p.X, p.Y, 0)
            ).ToList()
                        ' Stored among circles rather than curves, so the circle skips
                        ' AssembleLoops and joins its plane's loop list whole. It later becomes a
                        ' cutout unless it is the largest loop.
                        tempCircles(z).Add(listeForme)
                    End If
                ElseIf value.Contains("B_SPLINE") OrElse value.Contains("POLYLINE") OrElse value.Contains("EDGE_CURVE") OrElse value.Contains("LINE") Then
                    ' SPLINE contains LINE, so B_SPLINE entities enter the first branch below
                    ' together with POLYLINE. EDGE_CURVE contains none of those words and takes
                    ' the second branch. The regex collects every reference in the entity, in
                    ' written order.
                    Dim idsPointsCurves As MatchCollection = Regex.Matches(value, "#[0-9]+")
                    Dim vraiIdsPoint As New List(Of String)
                    ' Keeps referenced ids that are known 3D points, in order; for a spline or
                    ' polyline these are its control points or vertices. A LINE entity refers to a
                    ' single point and a direction, so it yields one point and is dropped by the
                    ' two-point minimum below.
                    If value.Contains("POLYLINE") OrElse value.Contains("LINE") Then
                        For Each idPointCurve As Match In idsPointsCurves
                            Dim idp = idPointCurve.Value
                            If dictPoints.ContainsKey(idp) Then
                                vraiIdsPoint.Add(idp)
                            End If
                        Next
                    Else
                        ' 3B. Pour les autres lignes (EdgeCurve) ON CHERCHE LES VERTEX
                        For Each idPointCurve As Match In idsPointsCurves
                            Dim idp = idPointCurve.Value
                            If dictPoints.ContainsKey(idp) Then
                                vraiIdsPoint.Add(idp)
                            ElseIf dictSimple.ContainsKey(idp) Then
                                Dim valeurCible = dictSimple(idp)

                                ' Si on tombe sur un Vertex, ses vraies coordonnées sont dans le CARTESIAN_POINT
                                ' -> On va chercher l'ID dans le Vertex et on l'ajoute à notre trajet
                                If valeurCible.Contains("VERTEX_POINT") OrElse valeurCible.Contains("EDGE_VERTEX") Then
                                    Dim idPointVertex = Regex.Matches(valeurCible, "#[0-9]+")
                                    For Each idVrai As Match In idPointVertex
                                        If dictPoints.ContainsKey(idVrai.Value) AndAlso Not vraiIdsPoint.Contains(idVrai.Value) Then
                                            vraiIdsPoint.Add(idVrai.Value)
                                        End If
                                    Next
                                End If
                            End If
                        Next

                        ' An edge on a spline or a polyline is drawn by that curve's own entity,
                        ' and one on a trimmed circle by its arc, so neither keeps the straight
                        ' chord between its vertices.
                        Dim mArete = Regex.Match(value, "^EDGE_CURVE\('[^']*',#[0-9]+,#[0-9]+,(#[0-9]+),\.([TF])\.")
                        ' Group 1 is the edge's curve and group 2 its sense flag, T or F.
                        If mArete.Success AndAlso dictSimple.ContainsKey(mArete.Groups(1).Value) Then
                            Dim courbe As String = dictSimple(mArete.Groups(1).Value)
                            If courbe.Contains("B_SPLINE") OrElse courbe.Contains("POLYLINE") Then
                                vraiIdsPoint.Clear()
                            ElseIf courbe.StartsWith("CIRCLE") AndAlso vraiIdsPoint.Count = 2 Then
                                listePointCourbe = ArcDeCercle(courbe, dictSimple, dictPoints, dictPoints(vraiIdsPoint(0)), dictPoints(vraiIdsPoint(1)), mArete.Groups(2).Value = "T")
                                vraiIdsPoint.Clear()
                            End If
                        End If
                    End If

                    ' Une fois que "vraiIdsPoint" contient les passages matriciels, on remplit !
                    For Each idPointCurve As String In vraiIdsPoint
                        ' Resolves ids to points. When the edge branch cleared the list this adds
                        ' nothing, and the arc, if any, stands alone.
                        listePointCourbe.Add(dictPoints(idPointCurve))
                    Next

                    ' C'EST ICI QUE ÇA CHANGE 
                    If listePointCourbe.Count >= 2 Then
                        ' 1. On utilise VOTRE méthode pour rassembler et valider les plans Z !
                        Dim z = EnregistrerPlanZ(listePointCourbe, tempCurves, tempCircles)

                        ' 2. LA CONVERSION (Indispensable ! Vient de Claude)
                        Dim listeForme As List(Of Point3D) = listePointCourbe.Select(
                Function(p) New Point3D(p.X, p.Y, 0)
            ).ToList()

                        ' MODIFICATION ICI : Vérification B-Spline
                        If value.Contains("B_SPLINE") AndAlso listeForme.Count > 2 Then
                            ' Extraction du degré depuis la ligne value
                            Dim degree As Integer = 3
                            ' Adapter la regex si besoin
                            ' A rational curve is a complex entity, whose B_SPLINE_CURVE part has no
                            ' name before the degree.
                            Dim mDeg = Regex.Match(value, "(?:(?:B_SPLINE_CURVE_WITH_KNOTS|RATIONAL_B_SPLINE_CURVE)\s*\(\s*'[^']*'\s*,|B_SPLINE_CURVE\()\s*([0-9]+)")
                            ' Degree defaults to 3 when neither form matches. In
                            ' B_SPLINE_CURVE_WITH_KNOTS('name',3,...) the degree follows the name,
                            ' while in a rational complex entity it directly follows
                            ' B_SPLINE_CURVE(.
                            If mDeg.Success Then degree = Integer.Parse(mDeg.Groups(1).Value)

                            ' A degree-1 spline is its own control polygon, so its points are kept
                            ' as they are.
                            If degree > 1 Then
                                ' The file's knots, each repeated by its multiplicity, and the weights
                                ' of a rational curve.
                                Dim noeuds As List(Of Double) = Nothing
                                ' Matches the knot multiplicities, the knot values and the
                                ' knot-type enumeration that closes the WITH_KNOTS part, as in
                                ' ...,(4,4),(0.,1.),.UNSPECIFIED.).
                                Dim mNoeuds = Regex.Match(value, "\(([0-9,]+)\),\(([-+0-9.,E]+)\),\.[A-Z_]+\.\)")
                                If mNoeuds.Success Then
                                    noeuds = New List(Of Double)
                                    Dim multiplicites = mNoeuds.Groups(1).Value.Split(","c), valeurs = mNoeuds.Groups(2).Value.Split(","c)
                                    For k As Integer = 0 To Math.Min(multiplicites.Length, valeurs.Length) - 1
                                        ' Each value is repeated by its multiplicity, so
                                        ' multiplicities (4,4) with values (0.,1.) give
                                        ' [0,0,0,0,1,1,1,1]. Extra entries in the longer list are
                                        ' ignored.
                                        noeuds.AddRange(Enumerable.Repeat(Double.Parse(valeurs(k), CultureInfo.InvariantCulture), Integer.Parse(multiplicites(k))))
                                    Next
                                End If
                                Dim mPoids = Regex.Match(value, "RATIONAL_B_SPLINE_CURVE\(\(([-+0-9.,E]+)\)\)")
                                ' Weights come from RATIONAL_B_SPLINE_CURVE((w1,...)) and are
                                ' Nothing when absent. The evaluator uses each list only when its
                                ' length fits the control points, and with 100 subdivisions it
                                ' returns 101 points.
                                Dim poids = If(mPoids.Success, mPoids.Groups(1).Value.Split(","c).Select(Function(w) Double.Parse(w, CultureInfo.InvariantCulture)).ToList(), Nothing)
                                ' Échantillonnage strict et figé (100 points)
                                listeForme = EvaluateBSplineDeBoorExact(listeForme, degree, 100, noeuds, poids)
                            End If
                        End If

                        ' 3. ON RANGE 
                        tempCurves(z).Add(listeForme)
                    End If
                End If

            Next

            ' ====================================================================
            ' ÉTAPE 4 : EXTRACTION MATHÉMATIQUE PRÉCISE DE LA GÉOMÉTRIE
            ' ====================================================================
            Dim profilsTries As List(Of Double) = tempCurves.Keys.OrderBy(Function(z) z).ToList()

            ' Fewer than two distinct planes cannot define a span, so the still-empty geometries
            ' are returned.
            If profilsTries.Count < 2 Then Return (rootGeom, tipGeom, 0.0)

            ' The lowest and highest Z are the two sections; any planes in between are ignored.
            Dim ZRoot As Double = profilsTries.First()
            Dim ZTip As Double = profilsTries.Last()
            envergurePhysique = Math.Abs(ZTip - ZRoot)

            ' Each UI field is written only when its text box exists, with two decimals.
            If importProfiles.txtWingLength IsNot Nothing Then importProfiles.txtWingLength.Text = envergurePhysique.ToString("F2")

            ' Edge and spline pieces are chained into closed loops, and the plane's circles are
            ' then appended as loops that are already closed.
            Dim rootCurves As List(Of List(Of Point3D)) = AssembleLoops(tempCurves(ZRoot), Echantillonnage)
            If tempCircles.ContainsKey(ZRoot) Then
                rootCurves.AddRange(tempCircles(ZRoot))
            End If

            Dim tipCurves As List(Of List(Of Point3D)) = AssembleLoops(tempCurves(ZTip), Echantillonnage)
            If tempCircles.ContainsKey(ZTip) Then
                tipCurves.AddRange(tempCircles(ZTip))
            End If

            If rootCurves.Count > 0 AndAlso tipCurves.Count > 0 Then

                Dim gWashout As Double

                ' LE GRAND TRI : Quel profil est le plus grand ?
                Dim rootCurvesGrand As List(Of Point3D)
                Dim tipCurvesGrand As List(Of Point3D)
                Dim cutoutsRootGrand As List(Of List(Of Point3D))
                Dim cutoutsTipGrand As List(Of List(Of Point3D))

                ' In each plane the loop with the largest shoelace area is taken as the outer
                ' profile.
                Dim plusGrandRoot As List(Of Point3D) = rootCurves.OrderByDescending(Function(l) GetArea(l)).First()
                Dim plusGrandTip As List(Of Point3D) = tipCurves.OrderByDescending(Function(l) GetArea(l)).First()

                ' The plane whose outer profile has the larger X extent becomes the root, whatever
                ' its Z. On equal chords the else branch makes the highest-Z plane the root. Each
                ' cutout list follows its profile.
                If GetChord(plusGrandRoot) > GetChord(plusGrandTip) Then
                    rootCurvesGrand = plusGrandRoot
                    tipCurvesGrand = plusGrandTip
                    cutoutsRootGrand = rootCurves
                    cutoutsTipGrand = tipCurves
                Else
                    rootCurvesGrand = plusGrandTip
                    tipCurvesGrand = plusGrandRoot
                    cutoutsRootGrand = tipCurves
                    cutoutsTipGrand = rootCurves
                End If
                ' ====================================================================
                ' On recrée un axe de navigation mathématique pur
                Dim BordAttaqueRoot As Point3D = rootCurvesGrand.OrderBy(Function(p) p.X).First()
                ' The leading edge is the profile point of smallest X and the trailing edge the
                ' point of largest X. OrderBy is stable, so among equal X the earliest point in
                ' the list wins.
                Dim BordFuiteRoot As Point3D = rootCurvesGrand.OrderByDescending(Function(p) p.X).First()

                Dim BordAttaqueTip As Point3D = tipCurvesGrand.OrderBy(Function(p) p.X).First()
                Dim BordFuiteTip As Point3D = tipCurvesGrand.OrderByDescending(Function(p) p.X).First()

                ' Sweep is the X offset between the two leading edges, and the dihedral field gets
                ' their Y offset, both in drawing units.
                If importProfiles.txtBackSweep IsNot Nothing Then importProfiles.txtBackSweep.Text = (BordAttaqueTip.X - BordAttaqueRoot.X).ToString("F2")
                If importProfiles.txtDihedral IsNot Nothing Then importProfiles.txtDihedral.Text = (BordAttaqueTip.Y - BordAttaqueRoot.Y).ToString("F2")

                'ici on calcul le vrillage, on calcul l'angle entre la ligne BordAttaque-BordFuite en tip et root, ça donne le washout !
                gWashout = Math.Atan2(BordFuiteTip.Y - BordAttaqueTip.Y, BordFuiteTip.X - BordAttaqueTip.X) -
                           Math.Atan2(BordFuiteRoot.Y - BordAttaqueRoot.Y, BordFuiteRoot.X - BordAttaqueRoot.X)

                ' Washout is the tip chord-line angle minus the root one, shown in degrees.
                ' Example: root LE (0,0) and TE (200,0) give 0; tip LE (10,0) and TE (110,-5) give
                ' atan2(-5,100) ≈ -0.04996 rad, so -2.86 is displayed.
                If importProfiles.txtTipWashout IsNot Nothing Then importProfiles.txtTipWashout.Text = (gWashout * (180 / Math.PI)).ToString("F2")

                ' ====================================================================

                Dim cerclesVides As New List(Of List(Of Point3D))

                ' The root outline is shifted so its leading edge sits at the origin. It is then
                ' handed to DxfReader.ChainSegments as a single-segment list with an empty circle
                ' list.
                rootGeom.MainProfile = DxfReader.ChainSegments(
                    New List(Of List(Of Point3D)) From {rootCurvesGrand.Select(Function(p) New Point3D(p.X - BordAttaqueRoot.X, p.Y - BordAttaqueRoot.Y, 0)).ToList()},
                    cerclesVides)

                ' Every other loop of the root plane becomes a cutout with the same shift. Loops
                ' are compared by reference, so only the outline instance itself is excluded.
                rootGeom.Cutouts = cutoutsRootGrand.Where(Function(l) l IsNot rootCurvesGrand).Select(Function(l) l.Select(Function(p) New Point3D(p.X - BordAttaqueRoot.X, p.Y - BordAttaqueRoot.Y, 0)).ToList()).ToList()

                ' Moves a tip point so the tip leading edge is at the origin, then rotates it by
                ' -gWashout, which brings the tip chord onto the root chord direction. With the
                ' example above, tip TE (110,-5) becomes (100,-5) and then about (100.12, 0).
                Dim tipVrillageFunc = Function(p As Point3D)
                                          Dim x1 = p.X - BordAttaqueTip.X
                                          Dim y1 = p.Y - BordAttaqueTip.Y
                                          Dim xR = (x1 * Math.Cos(-gWashout)) - (y1 * Math.Sin(-gWashout))
                                          Dim yR = (x1 * Math.Sin(-gWashout)) + (y1 * Math.Cos(-gWashout))
                                          Return New Point3D(xR, yR, 0)
                                      End Function

                tipGeom.MainProfile = DxfReader.ChainSegments(
                    New List(Of List(Of Point3D)) From {tipCurvesGrand.Select(tipVrillageFunc).ToList()},
                    cerclesVides)

                ' Tip cutouts receive the same translation and rotation as the tip outline.
                tipGeom.Cutouts = cutoutsTipGrand.Where(Function(l) l IsNot tipCurvesGrand).Select(Function(l) l.Select(tipVrillageFunc).ToList()).ToList()

                ' Works on the two Cutouts lists in place, so it has to run after both are
                ' assigned.
                SyncAndResampleCutouts(rootGeom.Cutouts, tipGeom.Cutouts)
            End If
        Catch ex As Exception
            ' A failure is reported, and the caller gets empty geometry rather than half-built
            ' geometry.
            MessageBox.Show(ex.Message, My.Resources.Resource._Error, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return (New WingDxfData(), New WingDxfData(), 0.0)
        End Try

        ' Reached when both planes were found. If either plane produced no loop, the geometries
        ' stay empty but the span is still returned.
        Return (rootGeom, tipGeom, envergurePhysique)

    End Function

    ''' <summary>
    ''' Maps a point list to a plane key. The mean Z, rounded to two decimals, snaps to the first
    ''' existing key within 0.5 in dictionary order: with key 10.0 present, a mean of 10.3 returns
    ''' 10.0, while 10.6 creates key 10.6. A new key gets empty lists in both dictionaries, so
    ''' callers can index either one right away.
    ''' </summary>
    Private Shared Function EnregistrerPlanZ(ByVal pts As List(Of Point3D), ByVal curves As Dictionary(Of Double, List(Of List(Of Point3D))), ByVal circles As Dictionary(Of Double, List(Of List(Of Point3D)))) As Double

        Dim zMoyen As Double = Math.Round(pts.Average(Function(p) p.Z), 2)

        ' 2. On vérifie si on a déjà trouvé ce Z, en tolérant une MARGE D'ERREUR de 0.5 mm
        Dim zCanonique As Double = zMoyen
        Dim existeDeja As Boolean = False

        For Each ancienZ As Double In curves.Keys
            ' Si ce plan est à moins de 0.5 mm d'un plan déjà créé, c'est le même !
            If Math.Abs(ancienZ - zMoyen) < 0.5 Then
                zCanonique = ancienZ
                existeDeja = True
                Exit For
            End If
        Next

        ' 3. Si le plan est vraiment nouveau, on lui crée son dossier
        If Not existeDeja Then
            curves(zCanonique) = New List(Of List(Of Point3D))
            circles(zCanonique) = New List(Of List(Of Point3D))
        End If
        ' On retourne le Z certifié pour le stocker dans la bonne armoire
        Return zCanonique

    End Function
    ' Synchronise le nombre et la forme des cutouts (deux polygones strictement identiques)
    Private Shared Sub SyncAndResampleCutouts(ByVal rootCuts As List(Of List(Of Point3D)), ByVal tipCuts As List(Of List(Of Point3D)))
        ' Removes near-duplicate cutouts from one side. For every pair whose vertex-average
        ' centres are less than 1 unit apart (squared distance below 1), the one with fewer points
        ' is marked, and on equal counts the later one is marked.
        Dim supprimerDoublonsCutouts = Sub(cuts As List(Of List(Of Point3D)))
                                           '------------------------------------------------------------------------------
                                           ' 1. EXTRACTION : Trouver les doublons (Plaques parfaites emboîtées)
                                           '------------------------------------------------------------------------------
                                           Dim curvesADelete As New List(Of List(Of Point3D))
                                           For i As Integer = 0 To cuts.Count - 1
                                               For j As Integer = i + 1 To cuts.Count - 1
                                                   ' Centre
                                                   Dim centreA = New Point3D(cuts(i).Average(Function(p) p.X), cuts(i).Average(Function(p) p.Y), 0)
                                                   Dim centreB = New Point3D(cuts(j).Average(Function(p) p.X), cuts(j).Average(Function(p) p.Y), 0)

                                                   If GetDistSq(centreA, centreB) < 1.0 Then
                                                       If cuts(i).Count >= cuts(j).Count Then
                                                           If Not curvesADelete.Contains(cuts(j)) Then curvesADelete.Add(cuts(j))
                                                       Else
                                                           If Not curvesADelete.Contains(cuts(i)) Then curvesADelete.Add(cuts(i))
                                                       End If
                                                   End If
                                               Next
                                           Next
                                           ' Marking happens before removal, so indices stay valid
                                           ' during the pair scan. List.Remove compares these
                                           ' lists by reference, so exactly the marked instances
                                           ' are dropped.
                                           For Each curve In curvesADelete
                                               cuts.Remove(curve) ' On supprime l'exemplaire inutile
                                           Next
                                       End Sub

        ' On applique cette cure asséchante sur les deux côtés de l'aile
        supprimerDoublonsCutouts(rootCuts)
        supprimerDoublonsCutouts(tipCuts)

        ' 2. APPARIEMENT : chaque cutout du root avec le cutout du tip le plus proche
        For Each cutRoot As List(Of Point3D) In rootCuts
            Dim centreRoot As New Point3D(cutRoot.Average(Function(p) p.X), cutRoot.Average(Function(p) p.Y), 0)
            ' Each root cutout is matched with the tip cutout whose centre is nearest, and several
            ' root cutouts can share one tip cutout. An empty tip list gives Nothing, and that
            ' root cutout is then left as it is.
            Dim cutTip As List(Of Point3D) = tipCuts.OrderBy(Function(c) GetDistSq(centreRoot, New Point3D(c.Average(Function(p) p.X), c.Average(Function(p) p.Y), 0))).FirstOrDefault()

            ' Both lists are reversed in place when needed, so both run counterclockwise as judged
            ' by IsClockwise.
            If cutTip IsNot Nothing Then
                ' Même sens de parcours des deux côtés
                If IsClockwise(cutRoot) Then cutRoot.Reverse()
                If IsClockwise(cutTip) Then cutTip.Reverse()

                Dim newRoot As List(Of Point3D)
                ' Cutouts under 20 points or with 60 or more are copied unchanged, and those with
                ' 20 to 59 are resampled to 101 points. A 61-point generated circle therefore
                ' keeps its points.
                If cutRoot.Count < 20 Then
                    newRoot = New List(Of Point3D)(cutRoot)
                ElseIf cutRoot.Count >= 60 Then
                    newRoot = New List(Of Point3D)(cutRoot)
                Else
                    newRoot = ResamplePolygon(cutRoot, 100)
                End If

                Dim newTip As List(Of Point3D)
                If cutTip.Count < 20 Then
                    newTip = New List(Of Point3D)(cutTip)
                ElseIf cutTip.Count >= 60 Then
                    newTip = New List(Of Point3D)(cutTip)
                Else
                    newTip = ResamplePolygon(cutTip, 100)
                End If

                ' Contents are replaced inside the existing lists, so rootGeom.Cutouts and
                ' tipGeom.Cutouts see the change.
                cutRoot.Clear()
                cutRoot.AddRange(newRoot)
                cutTip.Clear()
                cutTip.AddRange(newTip)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Spreads points evenly per side, not by length. With 25 input points there are 24 sides, and
    ''' floor(100/24) = 4 points go on each of the first 23 sides (92). The last side takes the
    ''' remaining 8, and a closing copy of the last input point makes 101. Paths under three points
    ''' go to ResamplePath instead.
    ''' </summary>
    Private Shared Function ResamplePolygon(ByVal path As List(Of Point3D), ByVal totalPoints As Integer) As List(Of Point3D)
        If path.Count < 3 Then Return ResamplePath(path, totalPoints)
        Dim newPts As New List(Of Point3D)

        ' On isole la longueur de chaque 2D couche
        Dim numSides As Integer = path.Count - 1
        Dim ptsPerSide As Integer = CInt(Math.Floor(totalPoints / numSides))
        For i As Integer = 0 To numSides - 1
            Dim pStart = path(i)
            Dim pEnd = path(i + 1)

            ' Nombre de points pour ce segment
            Dim currentSidePts As Integer
            ' le dernier segment complète pour arriver pile à totalPoints
            If i = numSides - 1 Then
                currentSidePts = totalPoints - newPts.Count
            Else
                currentSidePts = ptsPerSide
            End If

            ' interpolation linéaire 
            For j As Integer = 0 To currentSidePts - 1
                ' t runs from 0 up to, but not including, 1, so each side's end point comes from
                ' the next side's start.
                Dim t As Double = j / currentSidePts
                Dim px = pStart.X + t * (pEnd.X - pStart.X)
                Dim py = pStart.Y + t * (pEnd.Y - pStart.Y)

                newPts.Add(New Point3D(px, py, 0))
            Next
        Next
        ' On referme le polygone
        If newPts.Count > 0 Then
            ' The closing point copies the last input point, which for a closed input equals its
            ' first.
            newPts.Add(New Point3D(path.Last().X, path.Last().Y, 0))
        End If
        Return newPts
    End Function

    ' ====================================================================
    ' UTILITAIRES (Vient de Claude)
    ' ====================================================================
    Private Shared Function ResamplePath(ByVal path As List(Of Point3D), ByVal numPoints As Integer) As List(Of Point3D)
        ' Places numPoints points at equal arc-length spacing: the first input point, then one
        ' every totalLength / (numPoints - 1), interpolated inside the segment where each target
        ' distance falls.
        Dim newPts As New List(Of Point3D)
        Dim totalLength As Double = 0

        For i As Integer = 0 To path.Count - 2
            totalLength += Math.Sqrt(GetDistSq(path(i), path(i + 1)))
        Next

        Dim interval As Double = totalLength / (numPoints - 1)
        newPts.Add(path(0))

        Dim cumulativeDist As Double = 0
        Dim targetDist As Double = interval

        For i As Integer = 0 To path.Count - 2
            Dim d As Double = Math.Sqrt(GetDistSq(path(i), path(i + 1)))

            ' Several targets can fall on one long segment, hence the loop. It stops as soon as
            ' numPoints points exist.
            While cumulativeDist + d >= targetDist
                Dim remainder As Double = targetDist - cumulativeDist
                Dim t As Double = remainder / d
                newPts.Add(New Point3D(path(i).X + t * (path(i + 1).X - path(i).X), path(i).Y + t * (path(i + 1).Y - path(i).Y), 0))
                targetDist += interval

                If newPts.Count >= numPoints Then Return newPts
            End While
            cumulativeDist += d
        Next

        ' Rounding can leave the list short, and it is padded with the last input point.
        While newPts.Count < numPoints
            newPts.Add(path.Last())
        End While
        Return newPts
    End Function

    ''' <summary>
    ''' Chains curves greedily. A chain starts from the first curve left in the pool and grows only
    ''' at its tail, taking the first pool curve whose start, or whose end after reversal, lies
    ''' within 0.05 in both X and Y of the chain's last point. Chains that flatten to two points or
    ''' fewer, such as a lone straight segment, are dropped.
    ''' </summary>
    Private Shared Function AssembleLoops(ByVal rawCurves As List(Of List(Of Point3D)), ByVal samplingStep As Double) As List(Of List(Of Point3D))
        Dim loops As New List(Of List(Of Point3D))
        Dim pool As New List(Of List(Of Point3D))(rawCurves)
        Dim toleranceConnexion As Double = 0.05

        While pool.Count > 0
            Dim currentChain As New List(Of List(Of Point3D))
            currentChain.Add(pool(0))
            pool.RemoveAt(0)
            Dim chainSuccess As Boolean = True

            While chainSuccess
                chainSuccess = False
                ' The search uses the last point of the last curve in the chain. It restarts from
                ' index 0 after each addition, since removal shifts the pool indices.
                Dim lastPoint As Point3D = currentChain(currentChain.Count - 1)(currentChain(currentChain.Count - 1).Count - 1)

                For i As Integer = 0 To pool.Count - 1
                    Dim pCourbe As List(Of Point3D) = pool(i)

                    If Math.Abs(pCourbe(0).X - lastPoint.X) < toleranceConnexion AndAlso Math.Abs(pCourbe(0).Y - lastPoint.Y) < toleranceConnexion Then
                        currentChain.Add(pCourbe)
                        pool.RemoveAt(i)
                        chainSuccess = True
                        Exit For
                    ElseIf Math.Abs(pCourbe(pCourbe.Count - 1).X - lastPoint.X) < toleranceConnexion AndAlso Math.Abs(pCourbe(pCourbe.Count - 1).Y - lastPoint.Y) < toleranceConnexion Then
                        ' A copy is reversed so the source list keeps its own order.
                        Dim pReverse As New List(Of Point3D)(pCourbe)
                        pReverse.Reverse()
                        currentChain.Add(pReverse)
                        pool.RemoveAt(i)
                        chainSuccess = True
                        Exit For
                    End If
                Next
            End While

            If currentChain.Count > 0 Then
                Dim flatList As New List(Of Point3D)
                For Each arc As List(Of Point3D) In currentChain
                    ' The first point of each joined curve duplicates the previous end and is
                    ' skipped.
                    If flatList.Count > 0 Then flatList.AddRange(arc.Skip(1)) Else flatList.AddRange(arc)
                Next
                If flatList.Count > 2 Then
                    Dim first As Point3D = flatList(0)
                    Dim last As Point3D = flatList(flatList.Count - 1)
                    ' A chain that does not come back to its start is closed with a copy of its
                    ' first point; chains that already close stay as they are.
                    If Math.Abs(first.X - last.X) > toleranceConnexion OrElse Math.Abs(first.Y - last.Y) > toleranceConnexion Then
                        flatList.Add(New Point3D(first.X, first.Y, 0))
                    End If
                    loops.Add(flatList)
                End If
            End If
        End While

        Return loops
    End Function

    ''' <summary>
    ''' Sums (x2 - x1)(y2 + y1) over every edge, including the wrap from the last point to the
    ''' first. A positive sum means clockwise with Y pointing up: (0,0),(0,1),(1,1),(1,0) gives 0 +
    ''' 2 + 0 + 0 = 2, so it is clockwise.
    ''' </summary>
    Private Shared Function IsClockwise(ByVal pts As List(Of Point3D)) As Boolean
        Dim area As Double = 0.0
        For i As Integer = 0 To pts.Count - 1
            Dim p1 As Point3D = pts(i)
            Dim p2 As Point3D = pts((i + 1) Mod pts.Count)
            area += (p2.X - p1.X) * (p2.Y + p1.Y)
        Next
        Return area > 0
    End Function

    ''' <summary>
    ''' Chord taken as the X extent of the points.
    ''' </summary>
    Private Shared Function GetChord(ByVal pts As List(Of Point3D)) As Double
        Return pts.Max(Function(p) p.X) - pts.Min(Function(p) p.X)
    End Function

    ''' <summary>
    ''' Shoelace sum without the wrap edge. It is twice the enclosed area only when the list ends on
    ''' its first point, as the closed loops from AssembleLoops and the generated circles do. It is
    ''' used only to rank loops.
    ''' </summary>
    Private Shared Function GetArea(ByVal pts As List(Of Point3D)) As Double
        Dim area As Double = 0.0
        For i As Integer = 0 To pts.Count - 2
            area += (pts(i).X * pts(i + 1).Y) - (pts(i + 1).X * pts(i).Y)
        Next
        Return Math.Abs(area)
    End Function

    ''' <summary>
    ''' Squared distance in XY; Z is ignored, and skipping the square root still keeps comparisons
    ''' valid.
    ''' </summary>
    Private Shared Function GetDistSq(ByVal p1 As Point3D, ByVal p2 As Point3D) As Double
        Return Math.Pow(p1.X - p2.X, 2) + Math.Pow(p1.Y - p2.Y, 2)
    End Function

    ''' <summary>
    ''' The arc of a STEP CIRCLE from a to b, in 61 points like a whole circle. It runs counterclockwise
    ''' seen from above when the circle's axis points up, clockwise when it points down, and the
    ''' other way round when the edge runs against the circle's sense.
    ''' </summary>
    Private Shared Function ArcDeCercle(ByVal cercle As String, ByVal dictSimple As Dictionary(Of String, String), ByVal dictPoints As Dictionary(Of String, Point3D),
                                        ByVal a As Point3D, ByVal b As Point3D, ByVal memeSens As Boolean) As List(Of Point3D)
        ' Returns an empty list when the circle, its placement or its centre cannot be resolved.
        ' The edge then has no points and is not stored.
        Dim arc As New List(Of Point3D)
        Dim mCirc = Regex.Match(cercle, "CIRCLE\(.*?,(#[0-9]+),([0-9\.]+)\)")
        If Not mCirc.Success OrElse Not dictSimple.ContainsKey(mCirc.Groups(1).Value) Then Return arc
        ' Captures the placement's location and, optionally, its next reference, which is read as
        ' the axis direction.
        Dim mAxis = Regex.Match(dictSimple(mCirc.Groups(1).Value), "AXIS2_PLACEMENT_3D\(.*?,(#[0-9]+),?(#[0-9]+)?")
        If Not mAxis.Success OrElse Not dictPoints.ContainsKey(mAxis.Groups(1).Value) Then Return arc

        Dim centre = dictPoints(mAxis.Groups(1).Value)
        Dim rayon = Double.Parse(mCirc.Groups(2).Value, CultureInfo.InvariantCulture)
        Dim axeZ As String = "1"
        ' The axis Z component is the last number in the direction entity, so
        ' DIRECTION('',(0.,0.,-1.)) gives -1. With no axis reference it stays 1, which counts as
        ' axis up.
        If dictSimple.ContainsKey(mAxis.Groups(2).Value) Then axeZ = Regex.Match(dictSimple(mAxis.Groups(2).Value), ",([-+0-9.E]+)\)\)$").Groups(1).Value

        Dim debut = Math.Atan2(a.Y - centre.Y, a.X - centre.X)
        Dim balayage = Math.Atan2(b.Y - centre.Y, b.X - centre.X) - debut
        ' Normalizes the counterclockwise sweep from a to b into (0, 2π], so coinciding angles
        ' give a full turn.
        If balayage <= 0 Then balayage += 2 * Math.PI
        ' When the axis points up and the edge follows the circle, or the axis points down and the
        ' edge runs against it, the sweep stays counterclockwise; otherwise 2π is taken off and
        ' the arc runs clockwise. Example: a at 0°, b at 90°, axis up, flag F gives 90° - 360° =
        ' -270°.
        If (Double.Parse(axeZ, CultureInfo.InvariantCulture) >= 0) <> memeSens Then balayage -= 2 * Math.PI
        ' Builds 61 points from a to b inclusive at the centre's Z, so EnregistrerPlanZ places the
        ' arc on the circle's plane.
        For pas = 0 To 60
            Dim rad = debut + balayage * pas / 60
            arc.Add(New Point3D(centre.X + rayon * Math.Cos(rad), centre.Y + rayon * Math.Sin(rad), centre.Z))
        Next
        Return arc
    End Function

    ' B-SPLINE 
    ' courbe 100% mathématique reprovenant même la fonction interne de Solidworks B_SPLINE (100 pts)
    ' B-SPLINE EXACTE (Cox-de Boor)
    ''' Évaluation exacte d'une courbe B-Spline via la formule de Cox-de Boor.
    ''' Zéro line-fitting. Zéro arc de cercle forcé. 100% Mathématique pur.
    Private Shared Function EvaluateBSplineDeBoorExact(ByVal controlPoints As List(Of Point3D), ByVal degree As Integer, ByVal subdivisions As Integer,
                                                       Optional ByVal fileKnots As List(Of Double) = Nothing, Optional ByVal weights As List(Of Double) = Nothing) As List(Of Point3D)
        ' n is the number of control points, and the result has subdivisions + 1 points with Z =
        ' 0.
        Dim result As New List(Of Point3D)
        Dim n As Integer = controlPoints.Count

        ' 1. Vérification : il faut au moins (degré + 1) points de contrôle
        Dim p As Integer = degree
        ' The degree is lowered to n - 1 when there are too few control points. Two points give a
        ' degree-1 evaluation, and a single point is returned unchanged.
        If n <= p Then p = n - 1
        If p < 1 Then Return controlPoints

        ' 2. Construction du vecteur de noeuds (Uniform Clamped)
        ' [0, 0, ..., 1, 1, ..., 1] avec répétition du degré p aux extrémités. The file's knots
        ' take its place when their count fits, rescaled so the curve runs from 0 to 1.
        Dim numKnots As Integer = n + p + 1
        Dim knots(numKnots - 1) As Double
        ' File knots are used only when there are exactly n + p + 1 of them and the domain
        ' knots(p)..knots(n) is not empty. That domain is rescaled to 0..1, so knots 2,2,2,6,6,6
        ' with n = 3, p = 2 become 0,0,0,1,1,1.
        Dim useFileKnots As Boolean = fileKnots IsNot Nothing AndAlso fileKnots.Count = numKnots AndAlso fileKnots(n) > fileKnots(p)
        For i As Integer = 0 To numKnots - 1
            If useFileKnots Then
                knots(i) = (fileKnots(i) - fileKnots(p)) / (fileKnots(n) - fileKnots(p))
            ElseIf i <= p Then
                knots(i) = 0.0
            ElseIf i >= numKnots - 1 - p Then
                knots(i) = 1.0
            Else
                ' Uniform interior knots between the clamped ends: n = 5, p = 3 gives 9 knots,
                ' [0,0,0,0,0.5,1,1,1,1].
                knots(i) = (i - p) / (n - p)
            End If
        Next

        ' 3. Échantillonnage (t de 0 à 1)
        For i As Integer = 0 To subdivisions

            ' u runs 0, 0.01, ..., 1 for 100 subdivisions. The value 1 is pulled back to 0.999999
            ' so the span search stays in the last non-empty span, and the final point is
            ' therefore evaluated just short of the curve's end.
            Dim u As Double = i / subdivisions

            ' Pincement de sécurité pour l'intervalle de noeud
            If u >= 1.0 Then u = 0.999999

            ' A. Trouver l'index de l'intervalle (k) tel que knots(k) <= u < knots(k+1)
            Dim k As Integer = p
            ' Finds the span k with knots(k) <= u < knots(k+1), starting at p and never going past
            ' n.
            While k < n AndAlso knots(k + 1) <= u
                k += 1
            End While

            ' B. Initialiser les points de travail de De Boor, in homogeneous form: X and Y times the
            ' weight, and the weight in Z (1 when the file gives none).
            Dim dSlots As New List(Of Point3D)
            For j As Integer = 0 To p
                ' Weights apply only when their count equals n. Otherwise every control point
                ' weighs 1 and the curve is polynomial.
                Dim w As Double = If(weights IsNot Nothing AndAlso weights.Count = n, weights(k - p + j), 1.0)
                dSlots.Add(New Point3D(controlPoints(k - p + j).X * w, controlPoints(k - p + j).Y * w, w))
            Next

            ' C. Appliquer la formule récursive (Algorithme de De Boor)
            For r As Integer = 1 To p
                For iter As Integer = p To r Step -1
                    Dim alpha As Double = 0.0
                    ' De Boor blend: alpha = (u - knots(k-p+iter)) / (knots(k+1+iter-r) -
                    ' knots(k-p+iter)). A zero-length knot span gives alpha 0, which keeps the
                    ' left point instead of dividing by zero.
                    Dim den As Double = knots(k - p + iter + p - r + 1) - knots(k - p + iter)
                    If den > 0 Then
                        alpha = (u - knots(k - p + iter)) / den
                    End If

                    Dim x = (1.0 - alpha) * dSlots(iter - 1).X + alpha * dSlots(iter).X
                    Dim y = (1.0 - alpha) * dSlots(iter - 1).Y + alpha * dSlots(iter).Y
                    Dim z = (1.0 - alpha) * dSlots(iter - 1).Z + alpha * dSlots(iter).Z
                    dSlots(iter) = New Point3D(x, y, z)
                Next
            Next

            ' Ajout de l'échantillon final calculé, divided back by its weight
            result.Add(New Point3D(dSlots(p).X / dSlots(p).Z, dSlots(p).Y / dSlots(p).Z, 0))
        Next

        ' Each returned point was divided by the homogeneous weight held in dSlots(p).Z, turning
        ' the rational result back into plain X and Y.
        Return result
    End Function
End Class
