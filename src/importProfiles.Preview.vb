Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.IO
Imports System.Reflection.Emit
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the preview program from the form fields and checked items, writes it to a temp file,
    ''' and reparses it for display. Nothing happens until both extrados lists hold points.
    ''' </summary>
    Private Sub UpdateFinalPaths()
        If rootExtrados.Count = 0 OrElse tipExtrados.Count = 0 Then Return ' Wait until data is loaded

        Dim wireLength As Double = GetSafeDouble(txtWireLength.Text)
        Dim wingLength As Double = GetSafeDouble(txtWingLength.Text)
        Dim f_base As Double = GetSafeDouble(txtFeedRate.Text)
        Dim temperature As Double = GetSafeDouble(txtTemperature.Text)

        ' --- 1. STOCK PARAMS ---
        Dim stockW As Double = GetSafeDouble(txtStockWidth.Text)
        Dim stockH As Double = GetSafeDouble(txtStockHeight.Text)
        Dim stockRLMargin As Double = GetSafeDouble(txtStockRLMargin.Text)
        Dim stockBottomMargin As Double = GetSafeDouble(txtBottomMargin.Text)
        safety = GetSafeDouble(txtSafety.Text)

        ' --- PREVIEW LOGIC START ---

        ' 1. Strict Geometric Centering (X-axis)

        Dim RootChord As Double = GetSafeDouble(txtRootChord.Text)
        Dim TipChord As Double = GetSafeDouble(txtTipChord.Text)
        Dim backSweep As Double = GetSafeDouble(txtBackSweep.Text)
        Dim dihedral As Double = GetSafeDouble(txtDihedral.Text)

        If f_base <= 0 Then f_base = 300
        ' A wing length that is not positive counts as the default span, 500, so xRel below stays
        ' finite.
        If wingLength <= 0 Then wingLength = 500
        ' A wire shorter than the wing is replaced by wingLength + 10, so geoMarginX is at least 5
        ' and xRel never goes negative.
        If wireLength < wingLength Then wireLength = wingLength + 10

        'test a stock placement with a centered template.
        If stockW <= 0 Then stockW = Math.Max(RootChord, TipChord)

        ' Calculate Geometric Margin to keep Root centered horizontally
        Dim geoMarginX As Double = (wireLength - wingLength) / 2.0
        ' Fraction of the wing length that lies between the wing end and each motor. Example: wire
        ' 1000, wing 600 gives geoMarginX 200 and xRel 0.333.
        Dim xRel As Double = geoMarginX / wingLength

        ' 3. Proportional Speed Calculation
        Dim rootC As Double = Math.Max(RootChord, TipChord)
        Dim tipC As Double = Math.Min(RootChord, TipChord)
        Dim speedScale As Double = 1.0
        If rootC > 0 Then
            ' Raises the feed in proportion to chord taper and motor offset. Example: chords 200
            ' and 100, xRel 0.333 gives 1 + 0.5 * 0.333 = 1.167, so a base feed of 300 becomes
            ' 350. The rootC > 0 test avoids a division by zero when both chords are empty.
            speedScale = 1.0 + ((rootC - tipC) / rootC * (geoMarginX / wingLength))
        End If

        Dim f_preview As Double = f_base * speedScale

        ' 2. Detection based on specific checkbox names
        Dim hasTop As Boolean = False
        Dim hasBottom As Boolean = False
        Dim hasCuts As Boolean = False

        For Each item In clistGcode.CheckedItems
            Dim t As String = item.ToString().ToLower()

            ' Check by name (Top/Bottom/Cutout)
            If t.Contains("top") OrElse t.Contains("sup.") Then hasTop = True
            ' The names are lower-cased, so English and French item labels match without regard to
            ' case.
            If t.Contains("bottom") OrElse t.Contains("inf.") Then hasBottom = True
            If t.Contains("cutout") OrElse t.Contains("découpes") Then hasCuts = True
        Next

        If hasTop Or hasBottom Or hasCuts Then

            If hasTop And hasBottom And hasCuts Then
                If rootDxfData.SyncPointsExtrados Is Nothing OrElse rootDxfData.SyncPointsExtrados.Count <= 0 Then
                    If rootDxfData.SyncPointsIntrados Is Nothing OrElse rootDxfData.SyncPointsIntrados.Count <= 0 Then
                        If syncRootExt.Count <= 0 Then
                            If syncRootInt.Count <= 0 Then
                            End If
                        End If
                    End If
                End If
            End If

            ' Final centered paths are rootExtrados / tipExtrados.
            ' If Flipped Y is active, we swap them so Extrados is always on Top/Motor Head for preview.

            ' Define Top/Bottom profiles for easier axis spanning
            Dim topP_G As List(Of Point3D) = rootExtrados
            Dim topP_D As List(Of Point3D) = tipExtrados
            Dim botP_G As List(Of Point3D) = rootIntrados
            Dim botP_D As List(Of Point3D) = tipIntrados

            ' With the Y flip, the intrados lists become the top profiles, so entry, exit and
            ' header points follow the flipped geometry.
            If isFlippedY Then
                topP_G = rootIntrados : topP_D = tipIntrados
                botP_G = rootExtrados : botP_D = tipExtrados
            End If

            ' 3. Data Preparation for G-Code Export
            Dim pathC As New List(Of Point3D)
            Dim pathR As New List(Of Point3D)

            ' The initial move to the stock (Safe distance).
            ' The turn and the 2-second heating (G4 P2) actually occur at the next point 
            ' (already positioned at the start of the leading edge of the G-Code).
            Dim Gcode_Stock_X As Double = -safety
            Dim Gcode_Stock_Y As Double = safety

            ' 4. Vertical Centering (Safety) and Cutout Detection
            ' EXTREDOS SIEMPRE ARRIBA (GMotor). INTRADOS SIEMPRE ABAJO (Axis).
            ' Local Y = Top Profile, Local Z = Bottom Profile.
            If hasTop Or hasBottom Then
                'Standard G-Code Construction

                If (hasTop AndAlso hasBottom AndAlso hasCuts) Then
                    ' Sandwich Full Cycle (with cutouts as internal holes)
                    pathC.Add(New Point3D(Gcode_Stock_X, topP_G(0).Y, 0)) : pathR.Add(New Point3D(Gcode_Stock_X, topP_D(0).Y, 0))
                    BuildFullCyclePathWithCutouts(pathC, pathR)


                ElseIf (hasTop AndAlso hasBottom) Then
                    ' Sandwich Full Cycle without cutouts
                    pathC.Add(New Point3D(Gcode_Stock_X, topP_G(0).Y, 0)) : pathR.Add(New Point3D(Gcode_Stock_X, topP_D(0).Y, 0))
                    pathC.AddRange(BuildFullCyclePath(True)) : pathR.AddRange(BuildFullCyclePath(False))


                ElseIf (hasTop) Then
                    ' Top profile only
                    pathC.Add(New Point3D(Gcode_Stock_X, topP_G(0).Y, 0)) : pathR.Add(New Point3D(Gcode_Stock_X, topP_D(0).Y, 0))
                    pathC.AddRange(topP_G) : pathR.AddRange(topP_D)


                ElseIf (hasBottom) Then
                    ' Bottom profile only
                    pathC.Add(New Point3D(Gcode_Stock_X, botP_G(0).Y, 0)) : pathR.Add(New Point3D(Gcode_Stock_X, botP_D(0).Y, 0))
                    pathC.AddRange(botP_G) : pathR.AddRange(botP_D)

                End If
            End If

            ' 5. Build the Final G-Code StringBuilder
            Dim sb As New StringBuilder()
            sb.AppendLine("%")
            sb.AppendLine("(--- Preview Mode ---)")
            sb.AppendLine(String.Format("(Generated: {0:yyyy-MM-dd HH:mm})", DateTime.Now))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Wire Length: {0} mm) (Wing Length: {1} mm)", wireLength, wingLength))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Root Chord: {0:F2} mm) (Tip Chord: {1:F2} mm)", RootChord, TipChord))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Backsweep: {0} mm) (Dihedral: {1} deg)", backSweep, dihedral))
            sb.AppendLine("(--- Stock & Centering ---)")
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Stock Size: {0:F2} x {1:F2} mm)", stockW, stockH))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Stock position from R/L motors: {0} mm)", (wireLength - wingLength) / 2.0))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Margins in stock: right/left={0} mm, bottom={1} mm)", stockRLMargin, stockBottomMargin))

            sb.AppendLine("(-------- hotwire --------)")
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Temperature: {0})", temperature))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Target Feedrate: {0} mm/min)", f_base))
            If feedRateMode = "G93" Then
                sb.AppendLine("(Mode: G93 Inverse Time Feedrate)")
            Else
                sb.AppendLine("(Mode: G94 Constant Feedrate)")
            End If

            sb.AppendLine("(------ SPECIAL MOVES ------)")

            ' --- SPECIAL MOVES DEFINITION (Comments & Start Lines) ---
            Try
                ' Reference points for metadata
                Dim pTG_start, pTD_start, pBG_end, pBD_end As Point3D
                If hasTop Then
                    pTG_start = topP_G.First() : pTD_start = topP_D.First()
                    pBG_end = topP_G.Last() : pBD_end = topP_D.Last()
                ElseIf hasBottom Then
                    pTG_start = botP_G.First() : pTD_start = botP_D.First()
                    pBG_end = botP_G.Last() : pBD_end = botP_D.Last()
                End If

                ' We use the full shift for best centered preview alignment (X, Y, A, Z)
                Dim entryGX As Double = pTG_start.X + (pTG_start.X - pTD_start.X) * xRel
                Dim entryGY As Double = pTG_start.Y + (pTG_start.Y - pTD_start.Y) * xRel
                Dim entryDX As Double = pTD_start.X + (pTD_start.X - pTG_start.X) * xRel
                Dim entryDY As Double = pTD_start.Y + (pTD_start.Y - pTG_start.Y) * xRel

                Dim exitGX As Double = pBG_end.X + (pBG_end.X - pBD_end.X) * xRel
                Dim exitGY As Double = pBG_end.Y + (pBG_end.Y - pBD_end.Y) * xRel
                Dim exitDX As Double = pBD_end.X + (pBD_end.X - pBG_end.X) * xRel
                Dim exitDY As Double = pBD_end.Y + (pBD_end.Y - pBG_end.Y) * xRel

                ' MOVE METADATA ADAPTATION:
                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Stock top + margin: G1  Y{0:F3} Z{1:F3})", stockH + safety, stockH + safety))
                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Stock top: G1  Y{0:F3} Z{1:F3})", stockH, stockH))
                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Stock bottom: G1  Y{0:F3} Z{1:F3} )", 0, 0))
                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Stock left - margin: G1  X{0:F3} A{1:F3} )", -safety, -safety))
                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Stock left: G1  X{0:F3} A{1:F3} )", 0, 0))
                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Stock right: G1  X{0:F3} A{1:F3} )", stockW, stockW))

                ' Entry and exit reference moves
                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Entry XY: G1 X{0:F3} Y{1:F3} A{2:F3} Z{3:F3} )", entryGX, entryGY, entryDX, entryDY))
                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Entry XY - margin: G1 X{0:F3} Y{1:F3} A{2:F3} Z{3:F3} )", entryGX - stockRLMargin, entryGY, entryDX - stockRLMargin, entryDY))
                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Entry X: G1 X{0:F3} A{1:F3})", entryGX, entryDX))
                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Entry X - margin: G1 X{0:F3} A{1:F3})", entryGX - stockRLMargin, entryDX - stockRLMargin))
                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Entry Y: G1 Y{0:F3} Z{1:F3})", entryGY, entryDY))
                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(ExitXY: G1 X{0:F3} Y{1:F3} A{2:F3} Z{3:F3})", exitGX, exitGY, exitDX, exitDY))
                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(ExitXY + margin: G1 X{0:F3} Y{1:F3} A{2:F3} Z{3:F3})", exitGX + stockRLMargin, exitGY, exitDX + stockRLMargin, exitDY))
                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Exit X: G1 X{0:F3} A{1:F3})", exitGX, exitDX))
                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Exit X + margin: G1 X{0:F3} A{1:F3})", exitGX + stockRLMargin, exitDX + stockRLMargin))
                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Exit Y: G1  Y{0:F3} Z{1:F3} )", exitGY, exitDY))
            Catch
                sb.AppendLine("(Go Entry/Exit: Error calculating points)")
            End Try

            sb.AppendLine("(---------------------------)")
            sb.AppendLine("(---------- GCODE ----------)")
            ' Millimetres and absolute coordinates for every move that follows.
            sb.AppendLine("G21 G90")
            sb.AppendLine("G94")
            ' The heater is off during the rapid move to the safe point. M3 comes only after it.
            sb.AppendLine("M5 (Heater OFF)")

            ' For the simulation and standard wire following, we iterate over the paths
            If pathC.Count > 0 Then

                Dim lastTailG_X As Double = 0
                Dim lastTailG_Y As Double = 0
                Dim lastTailD_X As Double = 0
                Dim lastTailD_Y As Double = 0

                ' If the two paths differ in length, points beyond the shorter one are ignored.
                Dim pCount As Integer = Math.Min(pathC.Count, pathR.Count)
                For i As Integer = 0 To pCount - 1
                    ' PARALLAX SHIFT: Junction Globale -> Tête Moteur (Extrados Goes FIRST)
                    Dim vG_Tail_X As Double = pathC(i).X + (pathC(i).X - pathR(i).X) * xRel
                    Dim vG_Tail_Y As Double = pathC(i).Y + (pathC(i).Y - pathR(i).Y) * xRel
                    Dim vD_Tail_X As Double = pathR(i).X + (pathR(i).X - pathC(i).X) * xRel
                    Dim vD_Tail_Y As Double = pathR(i).Y + (pathR(i).Y - pathC(i).Y) * xRel

                    If i = 0 Then
                        ' G0 Safe Move to Entry so plz match on final or preview gcode.
                        sb.AppendLine("(motion to stock entry safe)")
                        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "G0 X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", vG_Tail_X, vG_Tail_Y, vD_Tail_X, vD_Tail_Y))

                        ' --- HEATING & PHYSICAL ENTRY ---
                        ' M3 + G4 is treated as the actual started segment (0s = infinite speed),
                        ' the move to the physical start.
                        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "M3 S{0:F0}", temperature))
                        ' A two-second dwell after M3. The preview parser adds no point for it.
                        sb.AppendLine("G4 P2")
                        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "G1 F{0:F1}", f_preview))
                        sb.AppendLine("(> entry)")

                        ' Point 1 is the first leading edge point of the lead-in
                        ' We must shift it with the xRel offset to locate the actual target
                        Dim vEntIdx As Integer = Math.Min(1, pCount - 1)
                        Dim vEntG_Tail_X As Double = pathC(vEntIdx).X + (pathC(vEntIdx).X - pathR(vEntIdx).X) * xRel
                        Dim vEntG_Tail_Y As Double = pathC(vEntIdx).Y + (pathC(vEntIdx).Y - pathR(vEntIdx).Y) * xRel
                        Dim vEntD_Tail_X As Double = pathR(vEntIdx).X + (pathR(vEntIdx).X - pathC(vEntIdx).X) * xRel
                        Dim vEntD_Tail_Y As Double = pathR(vEntIdx).Y + (pathR(vEntIdx).Y - pathC(vEntIdx).Y) * xRel

                        If hasTop Then
                            ' The lead-in starts entry-length mm before the first profile point at
                            ' the same height. The next line drops it by length * tan(angle).
                            ' Example: 20 mm at 10 degrees drops 3.527 mm.
                            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", vEntG_Tail_X - GetSafeDouble(txtEntryLength.Text), vEntG_Tail_Y,
                                      vEntD_Tail_X - GetSafeDouble(txtEntryLength.Text), vEntD_Tail_Y))


                            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}",
                                          vEntG_Tail_X - GetSafeDouble(txtEntryLength.Text),
                                          vEntG_Tail_Y - GetSafeDouble(txtEntryLength.Text) * Math.Tan(GetSafeDouble(txtEntryAngle.Text) * Math.PI / 180.0),
                                          vEntD_Tail_X - GetSafeDouble(txtEntryLength.Text),
                                          vEntD_Tail_Y - GetSafeDouble(txtEntryLength.Text) * Math.Tan(GetSafeDouble(txtEntryAngle.Text) * Math.PI / 180.0)))

                        ElseIf hasBottom Then

                            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", vEntG_Tail_X - GetSafeDouble(txtEntryLength.Text), vEntG_Tail_Y,
                                      vEntD_Tail_X - GetSafeDouble(txtEntryLength.Text), vEntD_Tail_Y))


                            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}",
                                          vEntG_Tail_X - GetSafeDouble(txtEntryLength.Text),
                                          vEntG_Tail_Y + GetSafeDouble(txtEntryLength.Text) * Math.Tan(GetSafeDouble(txtEntryAngle.Text) * Math.PI / 180.0),
                                          vEntD_Tail_X - GetSafeDouble(txtEntryLength.Text),
                                          vEntD_Tail_Y + GetSafeDouble(txtEntryLength.Text) * Math.Tan(GetSafeDouble(txtEntryAngle.Text) * Math.PI / 180.0)))


                        End If
                        ' The wire now stands at the lead-in end, so the first cut segment's G93
                        ' feed is measured from there.
                        Dim entryDrop As Double = GetSafeDouble(txtEntryLength.Text) * Math.Tan(GetSafeDouble(txtEntryAngle.Text) * Math.PI / 180.0)
                        vG_Tail_X = vEntG_Tail_X - GetSafeDouble(txtEntryLength.Text) : vG_Tail_Y = vEntG_Tail_Y + If(hasTop, -entryDrop, entryDrop)
                        vD_Tail_X = vEntD_Tail_X - GetSafeDouble(txtEntryLength.Text) : vD_Tail_Y = vEntD_Tail_Y + If(hasTop, -entryDrop, entryDrop)
                        ' From this point on, displacements follow the heated path
                        If feedRateMode = "G93" Then
                            sb.AppendLine("G93")
                        Else
                            sb.AppendLine("G94")
                        End If
                    Else

                        ' RESTORE CONTINUOUS FEEDRATE
                        Dim fSuffix As String = ""
                        If feedRateMode = "G93" Then
                            ' Distance from the previous position over all four axes
                            Dim dist As Double = Math.Sqrt((vG_Tail_X - lastTailG_X) ^ 2 + (vG_Tail_Y - lastTailG_Y) ^ 2 + (vD_Tail_X - lastTailD_X) ^ 2 + (vD_Tail_Y - lastTailD_Y) ^ 2)

                            ' Segments shorter than 0.0001 would give a huge or infinite quotient.
                            ' They get a fixed F999999 instead.
                            If dist > 0.0001 Then
                                fSuffix = String.Format(CultureInfo.InvariantCulture, " F{0:F4}", f_preview / dist)
                            Else
                                fSuffix = " F999999"
                            End If
                        End If

                        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}{4}",
                                                    vG_Tail_X, vG_Tail_Y, vD_Tail_X, vD_Tail_Y, fSuffix))
                        If i = pCount - 1 Then
                            sb.AppendLine("(exit <)")
                            ' GESTION PHYSIQUE DE SORTIE (POST-MOUVEMENT)
                            ' RESTORE CONSTANT FEEDRATE FOR EXIT SIM
                            If feedRateMode = "G93" Then sb.AppendLine("G94") : sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "G1 F{0:F1}", f_preview))

                            'TOP
                            If hasTop And Not hasBottom Then


                                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}",
                                                  vG_Tail_X + GetSafeDouble(txtExitLength.Text),
                                                  vG_Tail_Y - GetSafeDouble(txtExitLength.Text) * Math.Tan(GetSafeDouble(txtExitAngle.Text) * Math.PI / 180.0),
                                                  vD_Tail_X + GetSafeDouble(txtExitLength.Text),
                                                  vD_Tail_Y - GetSafeDouble(txtExitLength.Text) * Math.Tan(GetSafeDouble(txtExitAngle.Text) * Math.PI / 180.0)))
                                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}",
                                                  vG_Tail_X + GetSafeDouble(txtExitLength.Text), vG_Tail_Y,
                                                  vD_Tail_X + GetSafeDouble(txtExitLength.Text), vD_Tail_Y))

                                ' stockW - Gcode_Stock_X equals stockW + safety. Example: stock
                                ' 200 and safety 10 put the wire at X 210, past the right side of
                                ' the stock.
                                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", stockW - Gcode_Stock_X, vG_Tail_Y, stockW - Gcode_Stock_X, vD_Tail_Y))
                            End If

                            ' BOTTOM
                            If hasBottom And Not hasTop Then


                                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}",
                                                  vG_Tail_X + GetSafeDouble(txtExitLength.Text),
                                                  vG_Tail_Y + GetSafeDouble(txtExitLength.Text) * Math.Tan(GetSafeDouble(txtExitAngle.Text) * Math.PI / 180.0),
                                                  vD_Tail_X + GetSafeDouble(txtExitLength.Text),
                                                  vD_Tail_Y + GetSafeDouble(txtExitLength.Text) * Math.Tan(GetSafeDouble(txtExitAngle.Text) * Math.PI / 180.0)))
                                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}",
                                                  vG_Tail_X + GetSafeDouble(txtExitLength.Text), vG_Tail_Y,
                                                  vD_Tail_X + GetSafeDouble(txtExitLength.Text), vD_Tail_Y))

                                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", stockW - Gcode_Stock_X, vG_Tail_Y, stockW - Gcode_Stock_X, vD_Tail_Y))
                            End If

                            If Not hasTop OrElse Not hasBottom Then
                                ' Retour au Safety exit edge sauf en cas de sandwich
                                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", stockW - Gcode_Stock_X, vG_Tail_Y, stockW - Gcode_Stock_X, vD_Tail_Y))
                            Else
                                ' BACK TO ENTRY (Return to Start for Sandwich)
                                Dim vEntIdx As Integer = Math.Min(1, pCount - 1)
                                Dim vEntG_Tail_X As Double = pathC(vEntIdx).X + (pathC(vEntIdx).X - pathR(vEntIdx).X) * xRel
                                Dim vEntG_Tail_Y As Double = pathC(vEntIdx).Y + (pathC(vEntIdx).Y - pathR(vEntIdx).Y) * xRel
                                Dim vEntD_Tail_X As Double = pathR(vEntIdx).X + (pathR(vEntIdx).X - pathC(vEntIdx).X) * xRel
                                Dim vEntD_Tail_Y As Double = pathR(vEntIdx).Y + (pathR(vEntIdx).Y - pathC(vEntIdx).Y) * xRel
                                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", vEntG_Tail_X - GetSafeDouble(txtEntryLength.Text), vEntG_Tail_Y + GetSafeDouble(txtEntryLength.Text) * Math.Tan(GetSafeDouble(txtEntryAngle.Text) * Math.PI / 180.0), vEntD_Tail_X - GetSafeDouble(txtEntryLength.Text), (vEntD_Tail_Y) + GetSafeDouble(txtEntryLength.Text) * Math.Tan(GetSafeDouble(txtEntryAngle.Text) * Math.PI / 180.0)))
                                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", vEntG_Tail_X - GetSafeDouble(txtEntryLength.Text), vEntG_Tail_Y, vEntD_Tail_X - GetSafeDouble(txtEntryLength.Text), vEntD_Tail_Y))
                                ' Only X and A are written, so Y and Z keep their last modal
                                ' values.
                                sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3}  A{1:F3} ", -safety, -safety))
                            End If

                            sb.AppendLine("M5 (Heater OFF)")
                        End If
                    End If


                    ' Update last positions (the junction move)
                    lastTailG_X = vG_Tail_X
                    lastTailG_Y = vG_Tail_Y
                    lastTailD_X = vD_Tail_X
                    lastTailD_Y = vD_Tail_Y

                Next
            End If

            ' --- CUTOUTS (Smart Blocks) ---
            If hasCuts Then
                ' If NOT full sandwich, continuous blocks are stand-alone
                If Not (hasTop AndAlso hasBottom) Then
                    ' The Y flip picks the plain cutout lists, otherwise the extrados ones.
                    Dim activeCutsG = If(isFlippedY, rootCutouts, rootCutoutsExtrados)
                    Dim activeCutsD = If(isFlippedY, tipCutouts, tipCutoutsExtrados)

                    If activeCutsG.Count > 0 Then
                        sb.AppendLine("(SECTION:CUTOUTS)")
                        sb.AppendLine(GenerateCutoutsGCode(activeCutsG, activeCutsD, stockH, f_preview, temperature, xRel))
                    End If
                End If
            End If

            sb.AppendLine("M30") ' End of Program
            sb.AppendLine("%")

            ' 6. File Writing and Parsing for Preview
            Try
                ' The same temp file name is overwritten on every update.
                Dim tempFile As String = Path.Combine(Path.GetTempPath(), "wihowi_preview.nc")
                File.WriteAllText(tempFile, sb.ToString())
                ' The preview reparses the text just written, so it shows exactly the moves in the
                ' program rather than the in-memory paths.
                Me.ParseGCodeFile(tempFile)
                Me.picVisu3d.Invalidate()
            Catch ex As Exception
                ' Silent fail for preview update
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Item 0 adds the extrados, item 1 the intrados. The intrados is appended reversed, so it
    ''' starts where the extrados ends.
    ''' </summary>
    Private Sub RefreshPaths()
        pathRoot.Clear()
        pathTip.Clear()

        ' Logique Root
        If clistGcode.GetItemChecked(0) Then ' Extrados (sup.)
            pathRoot.AddRange(rootExtrados)

            pathTip.AddRange(tipExtrados)
        End If

        If clistGcode.GetItemChecked(1) Then ' Intrados (inf.)
            ' On inverse l'intrados pour que le circuit soit continu
            Dim revRoot = New List(Of Point3D)(rootIntrados) : revRoot.Reverse()
            Dim revTip = New List(Of Point3D)(tipIntrados) : revTip.Reverse()

            pathRoot.AddRange(revRoot)
            pathTip.AddRange(revTip)
        End If

        If pathRoot.Count > 0 Then
            ' The slider spans one step per path point. It is disabled when nothing is checked.
            TrackBar1.Maximum = pathRoot.Count - 1
            TrackBar1.Enabled = True
        Else
            TrackBar1.Enabled = False
        End If

        DrawProfiles()
        Draw3DView()
    End Sub
    Private Sub TrackBar1_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles TrackBar1.Scroll
        DrawProfiles()
        Draw3DView()
    End Sub
    ''' <summary>
    ''' Turns each motion line into one point per motor plus the feed in effect. The lists are
    ''' cleared first, so they hold only this file.
    ''' </summary>
    Private Sub ParseGCodeFile(filePath As String)
        If Me.gcodePathG Is Nothing Then Me.gcodePathG = New List(Of Point3D)
        If Me.gcodePathD Is Nothing Then Me.gcodePathD = New List(Of Point3D)
        If Me.gcodeFeedrates Is Nothing Then Me.gcodeFeedrates = New List(Of Double)

        Me.gcodePathG.Clear()
        Me.gcodePathD.Clear()
        Me.gcodeFeedrates.Clear()

        Try
            Dim lines() As String = IO.File.ReadAllLines(filePath)

            ' Position initiale (0, 0)
            Dim curX_G As Double = 0 : Dim curY_G As Double = 0
            Dim curX_D As Double = 0 : Dim curY_D As Double = 0
            Dim currentF As Double = 100.0 ' Vitesse par défaut

            Dim validPointsCount As Integer = 0

            For Each line As String In lines
                Dim cleanLine As String = line.Trim().ToUpper()

                ' Ignorer les commentaires, lignes vides ou le %
                If String.IsNullOrWhiteSpace(cleanLine) OrElse
               cleanLine.StartsWith("(") OrElse
               cleanLine.StartsWith("%") Then Continue For

                ' On ne traite que les mouvements de déplacement
                If cleanLine.Contains("G0") OrElse cleanLine.Contains("G1") OrElse
               cleanLine.StartsWith("X") OrElse cleanLine.StartsWith("A") Then

                    ' Extraction de la Feedrate si présente
                    Dim fMatch As Match = Regex.Match(cleanLine, "F([0-9.]+)")
                    ' A G0 line with no F word is animated at a fixed 1500. G1 lines keep the last
                    ' F seen.
                    If cleanLine.Contains("G0") Then
                        If fMatch.Success Then
                            ' If parsing fails, TryParse sets currentF to 0, which
                            ' PrepareNextSegment turns into a 100 ms segment.
                            Double.TryParse(fMatch.Groups(1).Value, NumberStyles.Any, CultureInfo.InvariantCulture, currentF)
                        Else
                            currentF = 1500.0
                        End If
                    Else
                        If fMatch.Success Then
                            Double.TryParse(fMatch.Groups(1).Value, NumberStyles.Any, CultureInfo.InvariantCulture, currentF)
                        End If
                    End If

                    ' Extraction des nouvelles positions (valeurs modales)
                    Dim valX_G As Double = GetGCodeValue(cleanLine, "X", curX_G)
                    Dim valY_G As Double = GetGCodeValue(cleanLine, "Y", curY_G)
                    Dim valX_D As Double = GetGCodeValue(cleanLine, "A", curX_D)
                    Dim valZ_D As Double = GetGCodeValue(cleanLine, "Z", curY_D)

                    ' Ajout du point et de sa vitesse associée
                    Me.gcodePathG.Add(New Point3D(valX_G, valY_G, 0))
                    Me.gcodePathD.Add(New Point3D(valX_D, valZ_D, 0))
                    Me.gcodeFeedrates.Add(currentF)

                    validPointsCount += 1

                    ' Mise à jour pour la prochaine ligne (Modal)
                    curX_G = valX_G : curY_G = valY_G
                    curX_D = valX_D : curY_D = valZ_D
                End If
            Next

            If validPointsCount > 1 Then
                ' Configuration du TrackBar (la timebar)
                Me.TrackBar1.Minimum = 0
                Me.TrackBar1.Maximum = gcodePathG.Count - 1
                Me.TrackBar1.Value = 0
                Me.TrackBar1.LargeChange = Math.Max(1, gcodePathG.Count \ 10)

                Me.Draw3DView()

            End If

        Catch ex As Exception
        End Try
    End Sub

    ' UTILITAIRE : Récupère une valeur G-Code  (exemple: GetGCodeValue("G1 X10.5 Y-5", "X", 0) retourne 10.5)
    Private Function GetGCodeValue(line As String, axis As String, defaultValue As Double) As Double
        ' 1. Enlever tout ce qui est après un éventuel commentaire
        Dim codePart As String = line.Split(";")(0).Split("(")(0).Trim()

        ' 2. Regex pour capturer le nombre après la lettre exacte
        Dim pattern As String = axis & "([-+]?[0-9]*\.?[0-9]+)"
        Dim m As Match = Regex.Match(codePart, pattern)

        If m.Success Then
            Dim res As Double
            'SPECIFIER LE Point décimal pour Double.TryParse
            If Double.TryParse(m.Groups(1).Value.Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, res) Then
                Return res
            End If
        End If
        Return defaultValue
    End Function

    Private Sub simTimer_Tick(sender As Object, e As EventArgs) Handles simTimer.Tick
        ' On vérifie si on a au moins 2 points pour avoir un segment
        If gcodePathG Is Nothing OrElse gcodePathG.Count < 2 Then
            StopSimulation()
            Return
        End If

        Dim now As DateTime = DateTime.Now
        Dim elapsedMs As Double = (now - stepStartTime).TotalMilliseconds
        ' PrepareNextSegment always sets a positive duration, so this division is never by zero.
        Dim fraction As Double = elapsedMs / segmentDurationMs

        ' Time past the segment end is discarded when fraction resets to 0, so every segment lasts
        ' at least one tick.
        If fraction >= 1.0 Then
            ' --- Fin du segment : Passage au point suivant ---
            currentStepIndex += 1

            ' Vérification de la fin de simulation
            If currentStepIndex >= gcodePathG.Count - 1 Then
                ' Dernier segment : Rendu final à 100% et arrêt
                RenderInterpolatedWire(gcodePathG.Last(), gcodePathD.Last())
                StopSimulation()
                Return
            End If

            ' Préparation du nouveau segment
            PrepareNextSegment()
            fraction = 0 ' On redémarre l'interpolation à 0%
        End If

        ' --- INTERPOLATION LINÉAIRE (Calcul de la position instantanée) ---
        ' Formule : Position = Start + (End - Start) * fraction
        Dim curG As New Point3D(
        pStartG.X + (pEndG.X - pStartG.X) * fraction,
        pStartG.Y + (pEndG.Y - pStartG.Y) * fraction, 0)

        Dim curD As New Point3D(
        pStartD.X + (pEndD.X - pStartD.X) * fraction,
        pStartD.Y + (pEndD.Y - pStartD.Y) * fraction, 0)

        ' Mise à jour du rendu graphique (Fil + Outil + Flammes)
        RenderInterpolatedWire(curG, curD)
    End Sub
    Private Sub PrepareNextSegment()
        pStartG = gcodePathG(currentStepIndex)
        pEndG = gcodePathG(currentStepIndex + 1)
        pStartD = gcodePathD(currentStepIndex)
        pEndD = gcodePathD(currentStepIndex + 1)

        ' Durée du segment (en millisecondes) dérivée de la vitesse F
        Dim feed As Double = gcodeFeedrates(currentStepIndex)
        If feed > 0 Then
            ' The duration is 6000 / F ms and does not depend on segment length. Example: F 300
            ' gives 20 ms, one timer tick.
            segmentDurationMs = 60 / feed * 100
        Else
            segmentDurationMs = 100 ' Vitesse au point mort si F=0
        End If
        ' --------------------------------------------------------------

        stepStartTime = DateTime.Now

        ' The TrackBar rejects a Value above its Maximum, so the index is checked first.
        If currentStepIndex <= TrackBar1.Maximum Then
            TrackBar1.Value = currentStepIndex
        End If
    End Sub

    Private Sub StopSimulation()
        simTimer.Stop()
        If gcodePathG IsNot Nothing AndAlso gcodePathG.Count >= 2 Then
            ' The last point is drawn while the bar sits on the last index. The bar is then left
            ' at 1. With fewer than two points there is nothing to draw or move.
            TrackBar1.Value = gcodePathG.Count - 1
            Draw3DView()
            TrackBar1.Value = 1
        End If
    End Sub

    Private Sub btnPlay_Click(sender As Object, e As EventArgs) Handles btnPlay.Click
        ' Vérification du nombre de points chargés en mémoire
        If gcodePathG IsNot Nothing AndAlso gcodePathG.Count >= 2 Then
            ' Play resumes from the slider position rather than from the start; from the last point
            ' it replays the last segment.
            currentStepIndex = Math.Min(TrackBar1.Value, gcodePathG.Count - 2)    ' Début de la simulation au point sélectionné par l'utilisateur
            PrepareNextSegment()                  ' Préparation du premier segment (calcul du temps et points de passage)
            ' 20 ms is about 50 redraws per second.
            simTimer.Interval = 20                ' Fréquence de rafraîchissement standard pour un mouvement fluide
            simTimer.Start()                      ' Démarrage de l'animation
        End If
    End Sub

End Class
