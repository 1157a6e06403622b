Partial Public Class importProfiles
    Inherits Form

    ''' <summary>
    ''' Rotates a closed outline so it starts and ends at its largest-X point. With fewer than 2
    ''' points the same list is returned, not a copy.
    ''' </summary>
    Private Function ReorderToXMax(ByVal points As List(Of Point3D)) As List(Of Point3D)
        If points.Count < 2 Then
            Return points
        End If

        Dim pts = points.ToList()
        ' Drops a repeated closing point first, so it is not counted twice when the list is
        ' rotated. Example: A,B,C,A with B at max X becomes B,C,A,B.
        If pts.First().Equals(pts.Last()) Then
            pts.RemoveAt(pts.Count - 1)
        End If

        Dim maxXIndex As Integer = 0
        Dim maxX As Double = pts(0).X

        For i As Integer = 1 To pts.Count - 1
            If pts(i).X > maxX Then
                maxX = pts(i).X
                maxXIndex = i
            End If
        Next

        Dim newPoints As New List(Of Point3D)()

        For i As Integer = maxXIndex To pts.Count - 1
            newPoints.Add(pts(i))
        Next
        For i As Integer = 0 To maxXIndex - 1
            newPoints.Add(pts(i))
        Next

        ' Chiusura del profilo ripostizione su p1 e aggiunto un punto finale, cosi appare evidente quale è stato il punto di rotazione del profilo
        newPoints.Add(New Point3D(newPoints(0).X, newPoints(0).Y, newPoints(0).Z))

        Return newPoints
    End Function

    Private Sub clistGcode_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles clistGcode.ItemCheck
        ' ItemCheck is raised before the checked state changes, so the update is deferred until
        ' the new state can be read.
        BeginInvoke(New Action(Sub() UpdateFinalPaths()))
    End Sub

    ''' <summary>
    ''' Mirrors points inside a sheet of size sw by sh. Example: sw = 100 turns X = 30 into 70.
    ''' </summary>
    Private Sub ApplyGlobalFlip(pts As List(Of Point3D), flipX As Boolean, flipY As Boolean, sw As Double, sh As Double)
        If pts Is Nothing OrElse pts.Count = 0 Then Return
        For i As Integer = 0 To pts.Count - 1
            Dim p = pts(i)
            If flipX Then p.X = sw - p.X
            If flipY Then p.Y = sh - p.Y
            ' Writes the point back so the change is stored even if Point3D is a value type.
            pts(i) = p
        Next
        ' A mirror in X flips the direction of travel, so the order is reversed to keep the
        ' original travel direction.
        If flipX Then pts.Reverse()
    End Sub


    ''' <summary>
    ''' Sums the lengths in the XY plane only; Z is ignored.
    ''' </summary>
    Private Function GetPerimeter(pts As List(Of Point3D)) As Double
        Dim total As Double = 0
        For i As Integer = 0 To pts.Count - 2
            total += Math.Sqrt(Math.Pow(pts(i + 1).X - pts(i).X, 2) + Math.Pow(pts(i + 1).Y - pts(i).Y, 2))
        Next
        Return total
    End Function

    ' Ricampiona il profilo con un numero fisso di punti (targetCount)
    Private Function ResampleToFixedCount(pts As List(Of Point3D), targetCount As Integer) As List(Of Point3D)
        Dim resampled As New List(Of Point3D)
        If pts Is Nothing OrElse pts.Count < 2 Then Return pts

        Dim totalLen As Double = 0
        Dim cumulative As New List(Of Double) From {0}
        For i As Integer = 0 To pts.Count - 2
            Dim d = Math.Sqrt(Math.Pow(pts(i + 1).X - pts(i).X, 2) + Math.Pow(pts(i + 1).Y - pts(i).Y, 2))
            totalLen += d
            cumulative.Add(totalLen)
        Next

        ' Example: total length 10 with targetCount 5 gives a step of 2.5, so samples fall at 0,
        ' 2.5, 5, 7.5 and 10.
        Dim step_dist As Double = If(targetCount > 1, totalLen / (targetCount - 1), 0)

        For t As Integer = 0 To targetCount - 1
            Dim targetDist = t * step_dist
            Dim i As Integer = 0
            ' The bound keeps i + 1 a valid index, so targets past the end are extrapolated on the
            ' last segment.
            While i < cumulative.Count - 2 AndAlso cumulative(i + 1) < targetDist : i += 1 : End While

            Dim dSegment = cumulative(i + 1) - cumulative(i)
            Dim localT As Double = If(dSegment > 0, (targetDist - cumulative(i)) / dSegment, 0)

            Dim x As Double = pts(i).X + (pts(i + 1).X - pts(i).X) * localT
            Dim y As Double = pts(i).Y + (pts(i + 1).Y - pts(i).Y) * localT
            resampled.Add(New Point3D(x, y, 0))
        Next
        Return resampled
    End Function

    Private Sub ResampleSynchronized(ByRef source As List(Of Point3D), ByRef partner As List(Of Point3D),
                                 sourceSync As List(Of Point3D), partnerSync As List(Of Point3D),
                                 res As Double)
        ' Resamples two outlines in step, so points between matching sync pairs line up one to
        ' one. Both lists are changed in place.
        If source Is Nothing OrElse partner Is Nothing OrElse source.Count < 2 OrElse partner.Count < 2 Then Return

        ' 1. Allinea i punti di sincronizzazione per sicurezza
        Dim sSync = New List(Of Point3D)(sourceSync)
        Dim pSync = New List(Of Point3D)(partnerSync)

        ' Without sync points, the profile ends are the only pair, so each profile is resampled as
        ' one part.
        If sSync.Count = 0 AndAlso pSync.Count = 0 Then
            sSync.Add(source.Last())
            pSync.Add(partner.Last())
        ElseIf sSync.Count > 0 Then
            Dim lastS = source.Last()
            Dim lastSSync = sSync.Last()
            ' Se l'ultimo punto sync è diverso dall'ultimo punto del profilo, aggiungilo
            If Math.Sqrt(Math.Pow(lastS.X - lastSSync.X, 2) + Math.Pow(lastS.Y - lastSSync.Y, 2)) > 0.01 Then
                sSync.Add(source.Last())
                pSync.Add(partner.Last())
            End If
        End If

        ' Unpaired sync lists leave both profiles unchanged.
        If sSync.Count <> pSync.Count Then Return

        Dim newSourcePath As New List(Of Point3D)
        Dim newPartnerPath As New List(Of Point3D)

        Dim lastIndexS As Integer = 0
        Dim lastIndexP As Integer = 0

        For i As Integer = 0 To sSync.Count - 1
            ' 2. Trova l'indice attuale dei punti sync nei profili
            Dim indexS = FindClosestIndex(source, sSync(i), lastIndexS)
            Dim indexP = FindClosestIndex(partner, pSync(i), lastIndexP)

            Dim lenS = indexS - lastIndexS + 1
            Dim lenP = indexP - lastIndexP + 1

            If lenS >= 1 AndAlso lenP >= 1 Then
                Dim subS = source.GetRange(lastIndexS, lenS)
                Dim subP = partner.GetRange(lastIndexP, lenP)

                Dim dSource = GetPathLength(subS)
                Dim dPartner = GetPathLength(subP)

                ' Both parts get the same count, set by the longer one. Example: lengths 12 and 8
                ' with res 0.5 give 24 points.
                Dim numPoints = CInt(Math.Max(2, Math.Max(dSource, dPartner) / res))

                Dim pointsS = ResamplePath(subS, numPoints)
                Dim pointsP = ResamplePath(subP, numPoints)

                For pt As Integer = 0 To Math.Min(pointsS.Count, pointsP.Count) - 1
                    If newSourcePath.Count = 0 Then
                        newSourcePath.Add(pointsS(pt))
                        newPartnerPath.Add(pointsP(pt))
                    Else
                        Dim prevS = newSourcePath.Last()
                        Dim dist = Math.Sqrt(Math.Pow(pointsS(pt).X - prevS.X, 2) + Math.Pow(pointsS(pt).Y - prevS.Y, 2))
                        ' Drops a point that repeats the previous one, such as a shared sync
                        ' point. The partner point is dropped with it so the pairs stay aligned.
                        If dist > 0.001 Then
                            newSourcePath.Add(pointsS(pt))
                            newPartnerPath.Add(pointsP(pt))
                        End If
                    End If
                Next

                lastIndexS = indexS
                lastIndexP = indexP
            End If
        Next

        ' 5. Sovrascrivi i profili originali con la versione ricampionata
        source.Clear() : source.AddRange(newSourcePath)
        partner.Clear() : partner.AddRange(newPartnerPath)

    End Sub

    Private Function GetPathLength(pts As List(Of Point3D)) As Double
        Dim total As Double = 0
        For i As Integer = 0 To pts.Count - 2
            total += Math.Sqrt(Math.Pow(pts(i + 1).X - pts(i).X, 2) + Math.Pow(pts(i + 1).Y - pts(i).Y, 2))
        Next
        Return total
    End Function

    ''' <summary>
    ''' Returns start if no point lies at or after start. When distances tie, the first index wins.
    ''' </summary>
    Private Function FindClosestIndex(points As List(Of Point3D), target As Point3D, start As Integer) As Integer
        Dim bestIdx = start
        Dim minDist = Double.MaxValue
        For i As Integer = start To points.Count - 1
            Dim d = Math.Sqrt(Math.Pow(points(i).X - target.X, 2) + Math.Pow(points(i).Y - target.Y, 2))
            If d < minDist Then
                minDist = d
                bestIdx = i
            End If
        Next
        Return bestIdx
    End Function

    ' Aggiunto minY e offY come parametri per la modalità Cascade
    Private Sub DrawOneList(g As Graphics, pts As List(Of Point3D), c As Color, sc As Double, minX As Double, minY As Double, offX As Double, offY As Double)
        ' DrawLines needs at least two points.
        If pts.Count < 2 Then Return
        Dim pArr = pts.Select(Function(p) New PointF(CSng((p.X - minX) * sc + offX),
                                                      CSng(picProfiles.Height - ((p.Y - minY) * sc + offY)))).ToArray()
        Using p As New Pen(c, 1.5F)
            g.DrawLines(p, pArr)
        End Using
    End Sub

    ''' <summary>
    ''' Splits a closed outline at its min-X and max-X points into two arcs. Both arcs include both
    ''' split points. Fewer than 3 points gives two empty lists.
    ''' </summary>
    Private Sub ProcessAndSplit(allPts As List(Of Point3D), ByRef extrados As List(Of Point3D), ByRef intrados As List(Of Point3D))
        ' 1. Inizializzazione: deve apparire come le vecchie liste, ma vuote
        extrados = New List(Of Point3D)()
        intrados = New List(Of Point3D)()

        If allPts Is Nothing OrElse allPts.Count < 3 Then
            Return
        End If
        ' 2. Identificazione punti gomito
        ' OTTIMIZZAZIONE: Cerchiamo gli estremi (Min e Max X)
        Dim startIdx As Integer = 0
        Dim endIdx As Integer = 0
        Dim minX As Double = allPts(0).X
        Dim maxX As Double = allPts(0).X

        For i As Integer = 1 To allPts.Count - 1
            If allPts(i).X < minX Then
                minX = allPts(i).X : startIdx = i
            End If
            If allPts(i).X > maxX Then
                maxX = allPts(i).X : endIdx = i
            End If
        Next

        ' TRACCIAMENTO IN DUE VERSI PARALLELI
        Dim s1_path As New List(Of Point3D)
        Dim s2_path As New List(Of Point3D)

        ' Percorso A: da Start a End (avanti)
        Dim curr As Integer = startIdx
        While curr <> endIdx
            s1_path.Add(allPts(curr))
            curr = (curr + 1) Mod allPts.Count
        End While
        s1_path.Add(allPts(endIdx))

        ' Percorso B: da Start a End (indietro)
        curr = startIdx
        While curr <> endIdx
            s2_path.Add(allPts(curr))
            curr = (curr - 1 + allPts.Count) Mod allPts.Count
        End While
        s2_path.Add(allPts(endIdx))
        ' CONFRONTO ALTEZZE: Verifichiamo quale profilo è effettivamente "sopra"
        ' Prendiamo un punto a metà strada di ogni profilo per capire se siamo invertiti
        Dim midA = s1_path(s1_path.Count \ 2)
        Dim midB = s2_path(s2_path.Count \ 2)

        ' Se nel profilo A il punto centrale è più in alto (Y > YB), allora A è Extrados
        If midA.Y > midB.Y Then
            extrados = s1_path
            intrados = s2_path
        Else
            extrados = s2_path
            intrados = s1_path
        End If
    End Sub

    ' Aggiornamento della funzione per creare un percorso continuo di Extrados e Intrados
    Private Function BuildFullCyclePath(ByVal isRoot As Boolean) As List(Of Point3D)
        Dim path = New List(Of Point3D)

        ' Identificazione delle sorgenti
        Dim src1, src2 As List(Of Point3D)
        ' With Y flipped, the lower surface lies on top, so the two sources swap roles.
        If isFlippedY Then
            ' Copies are taken so that reversing them below does not change the stored surfaces.
            src1 = If(isRoot, New List(Of Point3D)(rootIntrados), New List(Of Point3D)(tipIntrados))
            src2 = If(isRoot, New List(Of Point3D)(rootExtrados), New List(Of Point3D)(tipExtrados))
        Else
            src1 = If(isRoot, New List(Of Point3D)(rootExtrados), New List(Of Point3D)(tipExtrados))
            src2 = If(isRoot, New List(Of Point3D)(rootIntrados), New List(Of Point3D)(tipIntrados))
        End If

        ' Standardizzazione della direzione (X crescente)
        If src1.Count > 1 AndAlso src1.First().X > src1.Last().X Then src1.Reverse()
        If src2.Count > 1 AndAlso src2.First().X > src2.Last().X Then src2.Reverse()

        ' CASO 1: Solo Extrados
        If clistGcode.GetItemChecked(0) Then
            path.AddRange(src1)
        End If

        ' CASO 2: Esiste anche Intradoxs (Controllato sempre sull'indice 1)
        If clistGcode.GetItemChecked(1) Then
            Dim lowerPath = New List(Of Point3D)(src2)
            ' Both surfaces now end at max X, so the reversed lower surface starts where the upper
            ' one ends.
            lowerPath.Reverse() ' Risaliamo da TE verso BE

            If path.Count > 0 Then
                ' Saltiamo il primo punto di lowerPath (TE) perché coincide con l'ultimo dell'extrados
                path.AddRange(lowerPath.Skip(1))
            Else
                path.AddRange(lowerPath)
            End If
        End If

        Return path
    End Function


End Class
