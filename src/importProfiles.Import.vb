' Brings wing profiles into the form from DAT, DXF, STL and STEP files, and saves and restores
' cutting settings in config.ini beside the executable. HandleUniversalImport sends each file by
' extension: a DAT file becomes a temporary DXF and then takes the same path as a DXF, which
' ImportDxfProcessFromPath stores on either the root or the tip side, while STL and STEP fill both
' sides at once. Every import writes the same shared form state: working and "Original" point
' lists, cutout lists, sync point lists and the root/tip DXF data objects. After a successful
' load, ComputeGeometry runs before UpdateFinalPaths, then both views are redrawn. ClearAllData
' empties all of that state, and ValidateSyncPoints calls it when the root and tip sync counts
' disagree.
Imports System.Globalization

Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The label picks the target side for DAT and DXF imports. Anything other than "Root" is
    ''' treated as the tip when choosing the chord field. STL and STEP ignore the label and load
    ''' both sides.
    ''' </summary>
    Private Sub HandleUniversalImport(label As String)
        Dim ofd As New OpenFileDialog()
        ofd.Filter = "Profils supportés|*.dat;*.dxf;*.stl;*.step;*.stp|Selig DAT|*.dat|AutoCAD DXF|*.dxf|Stereolithography STL|*.stl|STEP|*.step;*.stp"
        ofd.Title = $"Import profile for {label}"

        Using ofd
            If ofd.ShowDialog() = DialogResult.OK Then
                Dim path As String = ofd.FileName
                ' The extension is lower-cased so ".DAT" matches ".dat". An extension that matches
                ' no Case falls through the Select and nothing is imported.
                Dim ext As String = IO.Path.GetExtension(path).ToLower

                Select Case ext
                    Case ".dat"
                        ' 1. Déterminer la corde maître (celle de l'emplanture)
                        ' C'est elle qui dicte la résolution pour la symétrie
                        Dim masterChord As Double = GetSafeDouble(If(label = "Root", txtRootChord.Text, txtTipChord.Text))

                        ' Si la corde est invalide (ex: première importation Tip avant Root)
                        If masterChord < 10 Then
                            ' A chord under 10 triggers this prompt, including the "0" that
                            ' ClearAllData leaves. Cancelling returns an empty string, so TryParse
                            ' fails and the import stops. The entry is parsed with the current
                            ' culture, unlike GetSafeDouble.
                            Dim inputVal As String = InputBox(String.Format(My.Resources.Resource.EnterChord, label), My.Resources.Resource.ChordRequired, "100")
                            If Not Double.TryParse(inputVal, masterChord) OrElse masterChord < 10 Then Exit Sub

                            ' The accepted chord is written back, so the next import for this side
                            ' does not ask again.
                            If label = "Root" Then txtRootChord.Text = masterChord.ToString() Else txtTipChord.Text = masterChord.ToString()
                        End If

                        ' 2. Gestion du Washout
                        Dim currentWashout As Double = 0
                        ' Only the tip gets a washout; a root DAT is always converted with 0.
                        If label = "Tip" Then
                            currentWashout = GetSafeDouble(txtTipWashout.Text)
                            ' A field holding "0" does not prompt; only a blank or whitespace
                            ' field does. GetSafeDouble has already turned blank into 0.
                            If String.IsNullOrWhiteSpace(txtTipWashout.Text) Then
                                ' If the entry does not parse, TryParse sets currentWashout to 0,
                                ' so cancelling the box stores "0".
                                Double.TryParse(InputBox(My.Resources.Resource.Washout, My.Resources.Resource.WashoutTip, "0"), currentWashout)
                                txtTipWashout.Text = currentWashout.ToString()
                            End If
                            ' The HD DXF below is built with this washout, so it is the tip's own angle.
                            _originalTipAngle = currentWashout
                        End If

                        ' 3. CONVERSION STRICTE (Force le nombre de points = profileSampling)
                        Dim dxfTemp As String = ConvertDatToHDPolylineDxf(path, masterChord, currentWashout, label, profileSampling)

                        ' 4. Traitement
                        If Not String.IsNullOrEmpty(dxfTemp) Then
                            ' A null or empty return from the conversion skips the import without
                            ' any message.
                            ImportDxfProcessFromPath(label, dxfTemp)
                        End If

                    Case ".dxf"
                        ' Appel du wrapper qui gère l'extraction via DxfReader
                        ImportDxfProcessFromPath(label, path)

                    Case ".stl", ".step", ".stp"
                        ' Both sides are wiped before reading. If the reader returns nothing
                        ' usable, the form stays cleared.
                        ClearAllData()
                        Dim rootData As WingDxfData = Nothing
                        Dim tipData As WingDxfData = Nothing

                        If ext = ".stl" Then
                            ' STL yields only root and tip data, so wingSpan keeps its previous
                            ' value. STEP also supplies the span below.
                            Dim result = StlReader.ExtractRootAndTip(path)
                            rootData = result.Item1
                            tipData = result.Item2
                        Else
                            Dim result = StepReader.ExtractRootAndTip(path)
                            rootData = result.Item1
                            tipData = result.Item2
                            wingSpan = result.Item3
                        End If

                        ' Both sides must exist and have profile points. Otherwise nothing is
                        ' published and no message is shown.
                        If rootData IsNot Nothing AndAlso tipData IsNot Nothing AndAlso rootData.MainProfile.Count > 0 AndAlso tipData.MainProfile.Count > 0 Then
                            ' --- DATAS PUBLISHING ---
                            For Each hole In rootData.Cutouts : DxfReader.NormalizeCutout(hole) : Next
                            ' Holes of both cutout lists on both sides go through
                            ' DxfReader.NormalizeCutout before anything is published or backed up.
                            For Each hole In rootData.CutoutsExtrados : DxfReader.NormalizeCutout(hole) : Next
                            For Each hole In tipData.Cutouts : DxfReader.NormalizeCutout(hole) : Next
                            For Each hole In tipData.CutoutsExtrados : DxfReader.NormalizeCutout(hole) : Next

                            rootDxfData = rootData
                            tipDxfData = tipData

                            ' --- BACKUP DES DATAS ORIGINALES ---
                            rootPointsOriginal = New List(Of Point3D)(rootData.MainProfile)
                            ' Each outer list is copied, but the hole lists inside are the same
                            ' objects as in the data objects. An in-place edit of a hole therefore
                            ' shows in both.
                            rootCutoutsOriginal = New List(Of List(Of Point3D))(rootData.Cutouts)
                            rootCutoutsExtradosOriginal = New List(Of List(Of Point3D))(rootData.CutoutsExtrados)
                            tipPointsOriginal = New List(Of Point3D)(tipData.MainProfile)
                            tipCutoutsOriginal = New List(Of List(Of Point3D))(tipData.Cutouts)
                            tipCutoutsExtradosOriginal = New List(Of List(Of Point3D))(tipData.CutoutsExtrados)

                            ' --- INITIALISATION DES CORDES ---
                            txtRootChord.Text = (rootPointsOriginal.Max(Function(p) p.X) - rootPointsOriginal.Min(Function(p) p.X)).ToString("F1", CultureInfo.InvariantCulture)
                            ' Each chord is the X extent of its profile, written with one decimal
                            ' in invariant culture. For example, X running from -2 to 198 gives
                            ' "200.0".
                            txtTipChord.Text = (tipPointsOriginal.Max(Function(p) p.X) - tipPointsOriginal.Min(Function(p) p.X)).ToString("F1", CultureInfo.InvariantCulture)

                            ' --- TRIGGERS COMPUTATION ---
                            _isUpdating = True
                            ' ComputeGeometry must run before UpdateFinalPaths, and _isUpdating
                            ' stays True across both calls.
                            ComputeGeometry()
                            UpdateFinalPaths()
                            _isUpdating = False

                            ' --- DRAWING ---
                            picProfiles.Invalidate()

                            Draw3DView()
                        End If
                End Select
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Loads one DXF file into the root or tip side. It rejects empty files and, for a tip, a
    ''' cutout count that differs from the root's. It then stores the profile, cutouts and sync
    ''' points, logs statistics and recomputes once sync validation passes. Any exception shows its
    ''' message and stack, clears everything and recomputes.
    ''' </summary>
    Private Sub ImportDxfProcessFromPath(label As String, filePath As String)
        Try
            ' --- LOADING DXF ---
            Dim dxfData = DxfReader.ExtractProfiles(filePath)

            ' A missing or empty main profile is rejected before any state changes.
            If dxfData Is Nothing OrElse dxfData.MainProfile Is Nothing OrElse dxfData.MainProfile.Count = 0 Then
                MessageBox.Show(My.Resources.Resource.BadDxf, My.Resources.Resource._Error, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            ' 🔥 DÉTECTION D'INCOMPATIBILITÉ EN TEMPS RÉEL
            If label = "Tip" AndAlso rootDxfData IsNot Nothing AndAlso Not isStockLocked Then
                ' This runs only when a tip follows an existing root and the stock is unlocked.
                ' Only Cutouts are compared, not CutoutsExtrados. For example, a root with 2 holes
                ' and a tip with 3 shows the warning and leaves the tip unstored.
                Dim rootCutoutsCount = If(rootDxfData.Cutouts IsNot Nothing, rootDxfData.Cutouts.Count, 0)
                Dim tipCutoutsCount = If(dxfData.Cutouts IsNot Nothing, dxfData.Cutouts.Count, 0)
                If tipCutoutsCount <> rootCutoutsCount Then
                    MessageBox.Show(My.Resources.Resource.IncompatibilityDetected & vbCrLf & My.Resources.Resource.RootTipCutOuts & vbCrLf & My.Resources.Resource.Operation_Cancelled, My.Resources.Resource._Error, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
            End If

            ' Any label other than "Root" is stored as the tip.
            If label = "Root" Then
                rootDxfData = dxfData
                ' The working and Original point lists are separate list objects, so editing one
                ' does not change the other's membership. The Original cutout lists, by contrast,
                ' are the very lists held by dxfData.
                rootPointsOriginal = New List(Of Point3D)(dxfData.MainProfile)
                rootPoints = New List(Of Point3D)(dxfData.MainProfile)
                rootCutoutsOriginal = If(dxfData.Cutouts, New List(Of List(Of Point3D)))
                rootCutoutsExtradosOriginal = If(dxfData.CutoutsExtrados, New List(Of List(Of Point3D)))

                ' 🔥 GESTION DES SYNCHRONES
                syncRootExt.Clear()
                syncRootInt.Clear()
                If dxfData.SyncPointsExtrados IsNot Nothing Then syncRootExt.AddRange(dxfData.SyncPointsExtrados)
                If dxfData.SyncPointsIntrados IsNot Nothing Then syncRootInt.AddRange(dxfData.SyncPointsIntrados)

                txtStats.AppendText("nbPoints Root: " & rootPoints.Count & vbCrLf)

            Else
                tipDxfData = dxfData
                tipPointsOriginal = New List(Of Point3D)(dxfData.MainProfile)
                tipPoints = New List(Of Point3D)(dxfData.MainProfile)
                tipCutoutsOriginal = If(dxfData.Cutouts, New List(Of List(Of Point3D)))
                tipCutoutsExtradosOriginal = If(dxfData.CutoutsExtrados, New List(Of List(Of Point3D)))

                syncTipExt.Clear()
                syncTipInt.Clear()
                If dxfData.SyncPointsExtrados IsNot Nothing Then syncTipExt.AddRange(dxfData.SyncPointsExtrados)
                If dxfData.SyncPointsIntrados IsNot Nothing Then syncTipInt.AddRange(dxfData.SyncPointsIntrados)

                txtStats.AppendText("nbPoints Tip: " & tipPoints.Count & vbCrLf)
            End If

            ' --- STATISTIQUES DXF ---
            Dim totalSync As Integer = 0
            ' The totals count only the file just loaded, not both sides.
            If dxfData.SyncPointsExtrados IsNot Nothing Then totalSync += dxfData.SyncPointsExtrados.Count
            If dxfData.SyncPointsIntrados IsNot Nothing Then totalSync += dxfData.SyncPointsIntrados.Count
            Dim totalCutouts As Integer = If(dxfData.Cutouts, New List(Of List(Of Point3D))).Count + If(dxfData.CutoutsExtrados, New List(Of List(Of Point3D))).Count

            ' --- INTERFAÇAGE ---
            Dim stringLabel = My.Resources.Resource.ResourceManager.GetString(label)
            If String.IsNullOrEmpty(stringLabel) Then
                stringLabel = label
            End If

            ' If String.Format throws, for example because the resource text is missing or its
            ' placeholders do not match, the fixed English line is written instead.
            Try
                Dim msg As String = String.Format(My.Resources.Resource.ProfileLoaded, stringLabel, totalSync, totalCutouts)
                txtStats.AppendText(msg & vbCrLf)
            Catch
                txtStats.AppendText(String.Format("✓ {0} loaded: {1} sync, {2} cutouts.", stringLabel, totalSync, totalCutouts) & vbCrLf)
            End Try

            ' 4. VÉRIFICATION DE COMPATIBILITÉ
            If ValidateSyncPoints() Then
                ComputeGeometry()
                ' VerifierOrdreProfils receives the extrados and intrados lists only after
                ' ComputeGeometry has run, and before the final paths are built.
                VerifierOrdreProfils(rootExtrados, rootIntrados, tipExtrados, tipIntrados)
                UpdateFinalPaths()

                ' 🔥 FORCAGE DU RAFRAICHISSEMENT VISUEL
                Me.picProfiles.Invalidate()
                Draw3DView()
            End If
        Catch ex As Exception
            ' After a failure, everything is cleared and the geometry is recomputed, so the form
            ' shows the empty state rather than a partial import.
            MessageBox.Show("Erreur critique : " & ex.Message & vbCrLf & "Dans : " & ex.StackTrace)
            ClearAllData()
            ComputeGeometry()
        End Try
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The settings file always sits in the startup folder. IniFile.Read supplies the default
        ' given here when a key is absent.
        Dim configPath As String = Application.StartupPath & "\config.ini"
        Dim pref As New IniFile(configPath)

        ' The language is written on load, not read back.
        pref.Write("Settings", "Language", Lang)
        feedRateMode = pref.Read("Settings", "FeedRateMode", "G94")
        ' GetSafeDouble reads "0.15" and "0,15" alike, so a value saved on closing under any
        ' culture reads back under any other.
        GcodeSampling = GetSafeDouble(pref.Read("Settings", "GcodeSampling", "0.15"))

        txtTemperature.Text = pref.Read("Cutting", "Temperature", "380")
        txtFeedRate.Text = pref.Read("Cutting", "FeedRate", "100")
        txtRightkerf.Text = pref.Read("Cutting", "Right Kerf", "0")
        txtLeftkerf.Text = pref.Read("Cutting", "Left Kerf", "0")
        txtStockRLMargin.Text = pref.Read("Geometry", "Stock Right Left Margins", "10")
        txtBottomMargin.Text = pref.Read("Geometry", "Stock Bottom Margin", "10")
        txtWireLength.Text = pref.Read("Geometry", "Wire Length", "810")
        txtSafety.Text = pref.Read("Geometry", "safety offset from stock", "5")
        txtEntryLength.Text = pref.Read("Entries", "Wire entry Length", "10")
        txtExitLength.Text = pref.Read("Entries", "Wire exit Length", "10")
        txtEntryAngle.Text = pref.Read("Entries", "Wire entry Angle", "0")
        txtExitAngle.Text = pref.Read("Entries", "Wire exit Angle", "0")
        ' Both flip items start checked, so the flip buttons toggle immediately.
        clFlip.SetItemChecked(0, True)
        clFlip.SetItemChecked(1, True)
    End Sub

    ''' <summary>
    ''' Writes the same section and key names that MainForm_Load reads, with text fields saved
    ''' verbatim.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        Dim configPath As String = Application.StartupPath() & "\config.ini"
        Dim pref As New IniFile(configPath)

        ' Sauvegarde des géométries
        pref.Write("Settings", "Language", Lang)
        pref.Write("Settings", "FeedRateMode", feedRateMode)
        pref.Write("Settings", "GcodeSampling", CStr(GcodeSampling))
        pref.Write("Cutting", "Temperature", txtTemperature.Text)
        pref.Write("Cutting", "FeedRate", txtFeedRate.Text)
        pref.Write("Cutting", "Right Kerf", txtRightkerf.Text)
        pref.Write("Cutting", "Left Kerf", txtLeftkerf.Text)
        pref.Write("Geometry", "Stock Right Left Margins", txtStockRLMargin.Text)
        pref.Write("Geometry", "Stock Bottom Margin", txtBottomMargin.Text)
        pref.Write("Geometry", "Wire Length", txtWireLength.Text)
        pref.Write("Geometry", "safety offset from stock", txtSafety.Text)
        pref.Write("Entries", "Wire entry Length", txtEntryLength.Text)
        pref.Write("Entries", "Wire exit Length", txtExitLength.Text)
        pref.Write("Entries", "Wire entry Angle", txtEntryAngle.Text)
        pref.Write("Entries", "Wire exit Angle", txtExitAngle.Text)
    End Sub
    ''' <summary>
    ''' Assumes every list inside a non-null rootDxfData or tipDxfData is itself non-null. Because
    ''' the Original cutout lists may be those same list objects, they may already be empty when
    ''' cleared again here, which is harmless.
    ''' </summary>
    Private Sub ClearAllData()

        rootPoints.Clear()
        tipPoints.Clear()
        rootPointsOriginal.Clear()
        tipPointsOriginal.Clear()

        ' 🔥 SÉCURISATION : on vide l'intérieur de l'object DXF au lieu de l'annuler
        If rootDxfData IsNot Nothing Then
            rootDxfData.MainProfile.Clear()
            rootDxfData.SyncPointsExtrados.Clear()
            rootDxfData.SyncPointsIntrados.Clear()
            rootDxfData.Cutouts.Clear()
            rootDxfData.CutoutsExtrados.Clear()
        End If
        If tipDxfData IsNot Nothing Then
            tipDxfData.MainProfile.Clear()
            tipDxfData.SyncPointsExtrados.Clear()
            tipDxfData.SyncPointsIntrados.Clear()
            tipDxfData.Cutouts.Clear()
            tipDxfData.CutoutsExtrados.Clear()
        End If

        rootCutouts.Clear()
        tipCutouts.Clear()
        rootCutoutsOriginal.Clear()
        tipCutoutsOriginal.Clear()
        rootCutoutsExtrados.Clear()
        tipCutoutsExtrados.Clear()
        rootCutoutsExtradosOriginal.Clear()
        tipCutoutsExtradosOriginal.Clear()

        ' VIDAGE DES POINTS DE SYNCHRONES
        syncRootExt.Clear()
        syncTipExt.Clear()
        syncRootInt.Clear()
        syncTipInt.Clear()

        ' DÉBLOCAGE DES IMPORTS
        txtRootChord.ReadOnly = False
        txtTipChord.ReadOnly = False
        ' Assigning the number 0 stores the text "0". A later DAT import then finds a chord below
        ' 10 and asks for one.
        txtBackSweep.Text = 0
        txtTipWashout.ReadOnly = False

        ' REMISE À ZÉRO DE L'ÉTAT
        txtTipChord.Text = 0
        txtRootChord.Text = 0
        txtDihedral.Text = 0
        txtTipWashout.Text = 0
        txtRootWashout.Text = 0
        _originalTipAngle = 0.0
        _originalRootAngle = 0.0
        isFlippedX = False
        isFlippedY = False
        ' Unlocking the stock also re-enables the root/tip cutout-count check in
        ' ImportDxfProcessFromPath.
        isStockLocked = False
        _accumulatedDihedral = 0.0
        btLockStock.Text = "🔓 Lock Stock"
        btLockStock.BackColor = Color.White


    End Sub
    ''' <summary>
    ''' Returns False only when both sides have sync points and their totals differ. Totals are
    ''' compared, not each side separately: root 6+2 and tip 4+4 pass, while root 4+4 against tip
    ''' 5+4 clears the data and fails. A side with no sync points always passes.
    ''' </summary>
    Private Function ValidateSyncPoints() As Boolean
        ' Vérifie si deux profils sont chargés
        If rootDxfData Is Nothing OrElse tipDxfData Is Nothing Then Return True

        Dim rootSyncCount As Integer = rootDxfData.SyncPointsExtrados.Count + rootDxfData.SyncPointsIntrados.Count
        Dim tipSyncCount As Integer = tipDxfData.SyncPointsExtrados.Count + tipDxfData.SyncPointsIntrados.Count

        ' Si un DXF ne contient AUCUN point de sync (DAT ou DXF sans sync), on laisse passer
        If rootSyncCount = 0 OrElse tipSyncCount = 0 Then Return True

        ' Défense 1 : L'égalité du nombre de points de synchronisation est obligatoire
        If rootSyncCount <> tipSyncCount Then
            MessageBox.Show(My.Resources.Resource.BadDxf & vbCrLf &
                        My.Resources.Resource.RootTipPprofilesSameNumberSyncPoints & rootSyncCount & " / " & tipSyncCount,
                        My.Resources.Resource.SynchronisationPb, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Vidage automatique des données pour bloquer le processus
            ClearAllData()
            Return False
        End If

        Return True
    End Function

    ' CORRECTION DU DECALAGE DES VIDES INTERNES SUITE A LA TRANSLATION
    Private Sub OffsetCutoutsList(ByVal list As List(Of List(Of Point3D)), dx As Double, dy As Double)
        ' A Nothing list is ignored. Each point is replaced in place with the shift applied and Z
        ' set to 0.
        If list IsNot Nothing Then
            For Each hole As List(Of Point3D) In list
                For i As Integer = 0 To hole.Count - 1
                    hole(i) = New Point3D(hole(i).X + dx, hole(i).Y + dy, 0)
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' The flag toggles only when at least one flip item is checked, but the geometry is recomputed
    ''' either way.
    ''' </summary>
    Private Sub btnFlipX_Click(sender As Object, e As EventArgs) Handles btnFlipX.Click
        ' Miroir vertical : on inverse UNIQUEMENT l'état logique
        If clFlip.GetItemChecked(0) OrElse clFlip.GetItemChecked(1) Then
            isFlippedX = Not isFlippedX
        End If
        ComputeGeometry()
        UpdateFinalPaths()
    End Sub

    Private Sub btnFlipY_Click(sender As Object, e As EventArgs) Handles btnFlipY.Click
        ' Miroir horizontal : on inverse UNIQUEMENT l'état logique
        If clFlip.GetItemChecked(0) OrElse clFlip.GetItemChecked(1) Then
            isFlippedY = Not isFlippedY
        End If
        ComputeGeometry()
        UpdateFinalPaths()
    End Sub

    ' --- DECOUPE DU KERF (VERSION INTERNE - LISTE FERMÉE) ---
    Private Function ApplyKerfToCutoutOLD(originalPath As List(Of Point3D), kerf As Double) As List(Of Point3D)
        ' A kerf of zero or less, or fewer than 3 points, returns an unchanged copy. A Nothing
        ' path is not handled.
        If kerf <= 0.0 OrElse originalPath.Count < 3 Then
            Return New List(Of Point3D)(originalPath)
        End If

        ' Force l'ouverture temporaire de la forme pour isoler ses coordonnées
        Dim pathPts As New List(Of Point3D)(originalPath)
        ' A closing point within 0.001 of the first is dropped. For example, a 5-point square
        ' whose last point repeats the first becomes 4 points.
        If Math.Sqrt(Math.Pow(pathPts.First.X - pathPts.Last.X, 2) + Math.Pow(pathPts.First.Y - pathPts.Last.Y, 2)) < 0.001 Then
            pathPts.RemoveAt(pathPts.Count - 1)
        End If

        Dim totalPts As Integer = pathPts.Count
        If totalPts < 3 Then Return New List(Of Point3D)(originalPath)

        ' Calcule le sens de rotation de la géométrie interne (aire signée par le shoelace formula)
        Dim area As Double = 0.0
        ' The shoelace sum is twice the signed area. For the square (0,0),(1,0),(1,1),(0,1) it
        ' gives 0+1+1+0 = 2, which is positive for counter-clockwise order, so dir = +kerf.
        For i As Integer = 0 To totalPts - 1
            Dim nextIdx = (i + 1) Mod totalPts
            area += pathPts(i).X * pathPts(nextIdx).Y
            area -= pathPts(nextIdx).X * pathPts(i).Y
        Next

        ' Clockwise path -> Offset Outwards for a hole. Counter-Clockwise -> Offset Inwards.
        Dim dir As Double = If(area > 0, kerf, -kerf)

        Dim offsetPath As New List(Of Point3D)
        For i As Integer = 0 To totalPts - 1
            ' Sommets contigus circulaires
            Dim pCurr = pathPts(i)
            Dim pNext = pathPts((i + 1) Mod totalPts)
            ' Adding totalPts keeps the index non-negative, so i = 0 wraps to the last point.
            Dim pPrev = pathPts((i + totalPts - 1) Mod totalPts)

            Dim ds0 As New PointF(pCurr.X - pPrev.X, pCurr.Y - pPrev.Y)
            Dim ds1 As New PointF(pNext.X - pCurr.X, pNext.Y - pCurr.Y)

            Dim len0 As Single = Math.Sqrt(ds0.X * ds0.X + ds0.Y * ds0.Y)
            Dim len1 As Single = Math.Sqrt(ds1.X * ds1.X + ds1.Y * ds1.Y)

            ' A zero-length edge has no normal, so its vertex is kept without offset.
            If len0 < 0.00001F OrElse len1 < 0.00001F Then
                offsetPath.Add(pCurr)
                Continue For
            End If

            ' Normales unitaires
            Dim n0 As New PointF(-ds0.Y / len0, ds0.X / len0)
            ' Each normal is the left-hand unit normal (-dy, dx)/len of its edge. With dir
            ' positive, it points into a counter-clockwise loop.
            Dim n1 As New PointF(-ds1.Y / len1, ds1.X / len1)

            Dim bisX = n0.X + n1.X
            Dim bisY = n0.Y + n1.Y
            Dim bisLen As Single = Math.Sqrt(bisX * bisX + bisY * bisY)

            ' A bisector shorter than 0.1 means the two normals nearly cancel, as at a near-180°
            ' reversal. The first edge's normal is then used alone.
            If bisLen < 0.1F Then
                offsetPath.Add(New Point3D(pCurr.X + n0.X * dir, pCurr.Y + n0.Y * dir, 0))
            Else
                bisX /= bisLen
                bisY /= bisLen
                ' angleFactor is the cosine of half the turn, and dividing by it keeps the corner
                ' kerf away from both edges. At a 90° corner it is 0.707, so dist = 1.414 × kerf.
                ' The 0.1 floor caps the spike at 10 × kerf.
                Dim angleFactor = n0.X * bisX + n0.Y * bisY
                Dim dist = dir / Math.Max(0.1, angleFactor)
                offsetPath.Add(New Point3D(pCurr.X + bisX * dist, pCurr.Y + bisY * dist, 0))
            End If
        Next

        ' Verrouille l'intégrité géométrique interne (Fermeture de sûreté)
        offsetPath.Add(offsetPath.First)
        ' The output repeats its first point to close it, so it has one more point than the opened
        ' input.
        Return offsetPath
    End Function

    ''' <summary>
    ''' Moves every point in place and resets Z to 0.
    ''' </summary>
    Private Sub OffsetPoints(pts As List(Of Point3D), dx As Double, dy As Double)
        For i As Integer = 0 To pts.Count - 1
            pts(i) = New Point3D(pts(i).X + dx, pts(i).Y + dy, 0)
        Next
    End Sub

    ' deplacement des profils de façon à ce que le Leading Edge soit sur l'origine
    ' Remplit baX/baY par référence et renvoie la distance à l'origine du point de X maximal
    Private Function NormalizeToBA(ByRef pts As List(Of Point3D), ByRef baX As Double, ByRef baY As Double) As Double
        ' With Nothing or fewer than 2 points, it returns 0 and leaves baX and baY untouched.
        If pts Is Nothing OrElse pts.Count < 2 Then Return 0.0

        ' 1. Repère absolu du profil et du point de référence
        Dim minX As Double = pts(0).X
        Dim baIdx As Integer = 0
        Dim maxX As Double = pts(0).X

        For i As Integer = 0 To pts.Count - 1
            ' Strict less-than means the first of several tied minimum-X points is taken as the
            ' leading edge.
            If pts(i).X < minX Then
                minX = pts(i).X
                baIdx = i
            End If
            If pts(i).X > maxX Then maxX = pts(i).X
        Next

        ' On capture les coordonnées absolues du bord d'attaque
        baX = pts(baIdx).X
        baY = pts(baIdx).Y

        ' 2. DÉPLACEMENT DU PROFIL ENTIER : on recentre les points en (0,0)
        Dim translatedPts As New List(Of Point3D)
        ' The list is rotated so the leading edge becomes index 0, then shifted to the origin. For
        ' example, (100,5),(50,10),(0,2),(50,-3) becomes (0,0),(50,-5),(100,3),(50,8).
        For i As Integer = 0 To pts.Count - 1
            Dim idx = (baIdx + i) Mod pts.Count
            translatedPts.Add(New Point3D(pts(idx).X - baX, pts(idx).Y - baY, 0))
        Next

        ' The caller's own list object is refilled, so other references to it see the normalized
        ' points.
        pts.Clear()
        pts.AddRange(translatedPts)

        ' 3. Normalisation X sur la Chord Line
        Dim TargetX = pts.Max(Function(p) p.X)

        ' 4. Retourner la distance à l'origine du point situé à la corde
        Dim trailingPoint = pts.First(Function(p) p.X = TargetX)

        ' In the example above, the first maximum-X point is (100,3), so the function returns
        ' √10009 ≈ 100.04.
        Return Math.Sqrt(trailingPoint.X ^ 2 + trailingPoint.Y ^ 2)
    End Function

    ' CONVERSION DE LA VIRGULE EN POINT
    Private Function GetSafeDouble(txt As String) As Double
        ' Commas become dots before an invariant parse, so "0,15" and "0.15" both give 0.15. Text
        ' with both separators, such as "1,234.5", becomes "1.234.5", fails to parse and returns
        ' 0, as does any unparsable text. A Nothing argument is not handled.
        Dim cleaned As String = txt.Replace(",", ".")
        Dim res As Double = 0.0
        Double.TryParse(cleaned, NumberStyles.Any, CultureInfo.InvariantCulture, res)
        Return res
    End Function

End Class
