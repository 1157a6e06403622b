' Turns the form's root and tip airfoil point lists into projected delta-wing sections, then
' writes them out as normalized .dat files, DXF outlines and a text summary.
' ExporterDatProjeteDelta first shifts every point by the stock margin. It then passes the four
' branches through AppliquerRotation and VerifierOrdreProfils, and projects the extrados and
' intrados pairs with ProjeterProfilsConique before anything is saved. All outputs go into the
' folder of the file picked in the save dialog, and nothing is written if the dialog is cancelled.
' FocusPreview only moves keyboard focus to the 3D preview.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports IxMilia.Dxf
Imports IxMilia.Dxf.Entities
Imports Netdxf
Imports Netdxf.Header

Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' fleche is the sweep angle passed to every rotation and echoed in the readme; the root
    ''' branches rotate with a span position of 0 and the tip branches with wingSpan.
    ''' </summary>
    Public Sub ExporterDatProjeteDelta(ByVal fleche As Double)
        ' Val reads the leading number of the text and yields 0 for empty or non-numeric input, so
        ' a blank field means no shift; the margin is added to X only, before rotation.
        Dim stockRLMargin = Val(txtStockRLMargin.Text)
        ' 1. Application des rotations
        Dim rootExtParR As List(Of Point3D) = AppliquerRotation(rootExtrados.Select(Function(p) New Point3D(p.X + stockRLMargin, p.Y, 0)).ToList(), fleche, 0)
        Dim rootIntParR As List(Of Point3D) = AppliquerRotation(rootIntrados.Select(Function(p) New Point3D(p.X + stockRLMargin, p.Y, 0)).ToList(), fleche, 0)
        Dim tipExtParR As List(Of Point3D) = AppliquerRotation(tipExtrados.Select(Function(p) New Point3D(p.X + stockRLMargin, p.Y, 0)).ToList(), fleche, wingSpan)
        Dim tipIntParR As List(Of Point3D) = AppliquerRotation(tipIntrados.Select(Function(p) New Point3D(p.X + stockRLMargin, p.Y, 0)).ToList(), fleche, wingSpan)

        ' 2. Vérification de l'ordre
        VerifierOrdreProfils(rootExtParR, rootIntParR, tipExtParR, tipIntParR)

        ' 3. Calcul des paramètres de projection
        ' This relies on point order after rotation. The order is checked above before it is used
        ' here.
        Dim LAileProjetee As Double = tipExtParR.Last().Z - rootExtParR.First().Z

        ' On utilise la fonction "ProjeterProfilsConique" pour obtenir 4 listes
        ' Root1 (Ext), Tip1 (Ext), Root2 (Int), Tip2 (Int)
        Dim resExtProjete = ProjeterProfilsConique(rootExtParR, tipExtParR, LAileProjetee)
        ' Item1 holds the projected root branch and Item2 the projected tip branch; the intrados
        ' pair below uses the same projected length.
        Dim extRoot = resExtProjete.Item1
        Dim extTip = resExtProjete.Item2

        Dim resIntProjete = ProjeterProfilsConique(rootIntParR, tipIntParR, LAileProjetee)
        Dim intRoot = resIntProjete.Item1
        Dim intTip = resIntProjete.Item2

        ' 4. Export des fichiers .dat
        Using saveDialog As New SaveFileDialog()
            saveDialog.Filter = "Fichiers DAT (*.dat)|*.dat"
            saveDialog.FileName = "Delta.dat"

            ' Cancelling skips every file write, although the rotation and projection above have
            ' already run.
            If saveDialog.ShowDialog() = DialogResult.OK Then
                Dim fileName As String = saveDialog.FileName
                ' Créer deux fichiers, un pour les profils racine, un pour les profils extrémités.
                Dim datFileNameRoot As String = Path.Combine(Path.GetDirectoryName(fileName), Path.GetFileNameWithoutExtension(fileName) & "_Root.dat")
                ' With a chosen name of Wing.dat the outputs are Wing_Root.dat and Wing_Tip.dat;
                ' whatever extension the user typed is dropped.
                Dim datFileNameTip As String = Path.Combine(Path.GetDirectoryName(fileName), Path.GetFileNameWithoutExtension(fileName) & "_Tip.dat")

                ' Lambda qui écrit une branche de profil
                Dim writeProfile As Action(Of List(Of Point3D), Double, Double, Double, StreamWriter, Boolean) =
                Sub(points, minX, rangeX, yBA, sw, isExtrados)

                    ' X and Y are both divided by the same chord range, which keeps the section's
                    ' proportions, and Y is measured from the height yBA. Example: with minX 10,
                    ' rangeX 200 and yBA 3, the point (110, 8) is written as 0.500000 0.025000.
                    ' The invariant culture always gives a dot as the separator.
                    If isExtrados Then
                        ' Extrados : du bord de fuite (minX) vers le bord d'attaque (maxX)
                        Dim pointsInverses As List(Of Point3D) = points.ToList()
                        ' Reversing a copy leaves the caller's list untouched, so extRoot and
                        ' extTip keep their order for the DXF step below.
                        pointsInverses.Reverse()

                        For Each p In pointsInverses
                            sw.WriteLine(((p.X - minX) / rangeX).ToString("F6", CultureInfo.InvariantCulture) & " " & ((p.Y - yBA) / rangeX).ToString("F6", CultureInfo.InvariantCulture))
                        Next
                    Else
                        ' Intrados : du bord d'attaque (maxX) vers le bord de fuite (minX)
                        For Each p In points.Skip(1)
                            ' The first intrados point is dropped, so each file has one line fewer
                            ' than the two branches together; a zero rangeX would turn every
                            ' written value into NaN or infinity.
                            sw.WriteLine(((p.X - minX) / rangeX).ToString("F6", CultureInfo.InvariantCulture) & " " & ((p.Y - yBA) / rangeX).ToString("F6", CultureInfo.InvariantCulture))
                        Next
                    End If
                End Sub

                ' Déterminer X et Y pour root et tip
                Dim extRootMinX = extRoot.Min(Function(p) p.X)
                Dim extRootMaxX = extRoot.Max(Function(p) p.X)
                Dim extRootRangeX = extRootMaxX - extRootMinX
                ' yBA is the Y of the point with the largest X; on ties OrderByDescending keeps
                ' the earliest such point.
                Dim extRootYBA = extRoot.OrderByDescending(Function(p) p.X).First().Y

                Dim extTipMinX = extTip.Min(Function(p) p.X)
                Dim extTipMaxX = extTip.Max(Function(p) p.X)
                Dim extTipRangeX = extTipMaxX - extTipMinX
                Dim extTipYBA = extTip.OrderByDescending(Function(p) p.X).First().Y

                ' Écriture des fichiers .dat : extrados puis intrados
                Using sw As New StreamWriter(datFileNameRoot, False, System.Text.Encoding.UTF8)
                    writeProfile(extRoot, extRootMinX, extRootRangeX, extRootYBA, sw, True)
                    ' The intrados is written with the extrados' minX, range and yBA, so both
                    ' branches share one coordinate frame in the file.
                    writeProfile(intRoot, extRootMinX, extRootRangeX, extRootYBA, sw, False)
                End Using

                Using sw As New StreamWriter(datFileNameTip, False, System.Text.Encoding.UTF8)
                    writeProfile(extTip, extTipMinX, extTipRangeX, extTipYBA, sw, True)
                    writeProfile(intTip, extTipMinX, extTipRangeX, extTipYBA, sw, False)
                End Using

                ' --- Création du fichier Readme ---
                Dim readmeFilePath As String = Path.Combine(Path.GetDirectoryName(fileName), "Delta_Readme.txt")
                ' The readme always goes to Delta_Readme.txt in the chosen folder, whatever name
                ' was typed, so an earlier one is overwritten; an error here is only shown in a
                ' message and the DXF export below still runs.
                Try
                    Dim readmeContent As New StringBuilder()
                    readmeContent.AppendLine("Profiles for delta wings (WiHoWi menu tools)")
                    readmeContent.AppendLine("============================================")
                    ' Unlike the .dat values, these F2 numbers use the current culture, so the
                    ' decimal separator follows the system settings.
                    readmeContent.AppendLine("panel length                 : " & LAileProjetee.ToString("F2") & " mm")
                    readmeContent.AppendLine("wing length                  : " & wingSpan.ToString("F2") & " mm")
                    readmeContent.AppendLine("back sweep angle             : " & fleche.ToString("F2") & " °")
                    readmeContent.AppendLine("back sweep on wing           : " & txtBackSweep.Text & " mm")
                    ' This distance is the projected panel length minus the wing length.
                    readmeContent.AppendLine("dist to root trailing edge   : " & (LAileProjetee - wingSpan).ToString("F2") & " mm")
                    readmeContent.AppendLine("root chord                   : " & txtRootChord.Text & " mm")
                    readmeContent.AppendLine("tip chord                    : " & txtTipChord.Text & " mm")
                    ' Only the root extrados range is printed under this label, for both root and
                    ' tip.
                    readmeContent.AppendLine("root/tip chords projected    : " & extRootRangeX.ToString("F2") & " mm")
                    File.WriteAllText(readmeFilePath, readmeContent.ToString())
                Catch ex As Exception
                    MessageBox.Show("Erreur lors de la création du fichier Readme : " & ex.Message)
                End Try

                Dim dxfProjExtParR As New DxfDocument()
                Dim dxfProjIntParR As New DxfDocument()
                ' A single layer object is added to both documents.
                Dim dxfLayer As New netDxf.Tables.Layer("0")
                For Each doc In {dxfProjExtParR, dxfProjIntParR}
                    doc.Layers.Add(dxfLayer)
                Next
                Dim projRootExt = extRoot.OrderBy(Function(p) p.X).ToList()
                Dim projRootInt = intRoot.OrderByDescending(Function(p) p.X).ToList()
                ' Extrados points in rising X followed by intrados points in falling X walk the
                ' section once around: out along one side to the largest X, then back along the
                ' other.
                Dim projCombinedRoot As List(Of Point3D) = projRootExt.Concat(projRootInt).ToList()
                dxfProjExtParR.Entities.Add(CreerPolyline2D(projCombinedRoot.Select(Function(p) New netDxf.Vector3(p.X, p.Y, p.Z)).ToList(), True, dxfLayer))

                Dim projTipExt = extTip.OrderBy(Function(p) p.X).ToList()
                Dim projTipInt = intTip.OrderByDescending(Function(p) p.X).ToList()
                Dim projCombinedTip As List(Of Point3D) = projTipExt.Concat(projTipInt).ToList()
                ' Despite its name, dxfProjIntParR receives the tip outline, and it is saved as
                ' _Tip.dxf.
                dxfProjIntParR.Entities.Add(CreerPolyline2D(projCombinedTip.Select(Function(p) New netDxf.Vector3(p.X, p.Y, p.Z)).ToList(), True, dxfLayer))

                Dim dxfFileNameProjExtParR As String = Path.Combine(Path.GetDirectoryName(fileName), Path.GetFileNameWithoutExtension(fileName) & "_Root.dxf")
                Dim dxfFileNameProjIntParR As String = Path.Combine(Path.GetDirectoryName(fileName), Path.GetFileNameWithoutExtension(fileName) & "_Tip.dxf")

                dxfProjExtParR.Save(dxfFileNameProjExtParR)
                dxfProjIntParR.Save(dxfFileNameProjIntParR)

                ' The summary shows file names only, not the folder they were written to.
                MessageBox.Show("Export dxf :" & vbCrLf & "Root : " & Path.GetFileName(dxfFileNameProjExtParR) & vbCrLf & "Tip : " & Path.GetFileName(dxfFileNameProjIntParR) & vbCrLf & vbCrLf &
                        "Export dat :" & vbCrLf & "Root : " & Path.GetFileName(datFileNameRoot) & vbCrLf & "Tip : " & Path.GetFileName(datFileNameTip) & vbCrLf & vbCrLf &
                        "ReadMe : Delta_Readme.txt")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Gives the 3D preview control keyboard focus.
    ''' </summary>
    Private Sub FocusPreview()
        picVisu3d.Focus()
    End Sub

End Class
