' Builds hot-wire G-code for a four-axis cutter from paired root and tip profiles, and exports a
' prepared preview file. The older handler reads the form, applies fallbacks and picks the contour
' sections from the checked items. It then builds two point lists paired by index, projects each
' pair out to the motor planes, and writes the header, the lead-in, the cutting moves, the
' lead-out and any cutouts into one StringBuilder. It saves that text and parses it again for the
' preview. The current handler only copies wihowi_preview.nc from the temp folder, and it refuses
' to export when that file does not exist.
Imports netDxf
Imports System.Globalization
Imports System.IO
Imports System.Text

Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the whole program in memory before any dialog opens. Root points drive the X/Y axes
    ''' and tip points drive the A/Z axes. The guard only checks that the extrados lists are not
    ''' empty; the intrados lists are indexed later without a check.
    ''' </summary>
    Private Sub OLDbtnExportGcode_ClickOLD(sender As Object, e As EventArgs)
        If rootExtrados.Count = 0 OrElse tipExtrados.Count = 0 Then
            MessageBox.Show("Please load profiles before exporting.")
            Exit Sub
        End If

        ' These fields are read once here. Entry and exit lengths and angles are read again inline
        ' each time the lead-in and lead-out lines are formatted.
        Dim wire = GetSafeDouble(txtWireLength.Text)
        Dim wing = GetSafeDouble(txtWingLength.Text)
        Dim targetFeed = GetSafeDouble(txtFeedRate.Text)
        Dim temp = GetSafeDouble(txtTemperature.Text)

        Dim stockW = GetSafeDouble(txtStockWidth.Text)
        Dim stockH = GetSafeDouble(txtStockHeight.Text)
        Dim marginRL = GetSafeDouble(txtStockRLMargin.Text)
        Dim marginB = GetSafeDouble(txtBottomMargin.Text)
        ' safety is a class member, not a local, so the value set here is still there after this
        ' method ends.
        safety = GetSafeDouble(txtSafety.Text)

        Dim rootChord = GetSafeDouble(txtRootChord.Text)
        Dim tipChord = GetSafeDouble(txtTipChord.Text)
        Dim backSweep = GetSafeDouble(txtBackSweep.Text)
        Dim dihedral = GetSafeDouble(txtDihedral.Text)

        ' Fallbacks: feed 300 mm/min when not positive, the default span of 500 for a wing length
        ' that is not positive, wire at least 10 mm longer than the wing so the span stays
        ' positive, and stock width no smaller than the larger chord.
        If targetFeed <= 0 Then targetFeed = 300
        If wing <= 0 Then wing = 500
        If wire < wing Then wire = wing + 10
        If stockW <= 0 Then stockW = Math.Max(rootChord, tipChord)

        ' Span is the gap on each side between the wing end and the motor plane, and the ratio
        ' scales the root/tip difference out to the motors. Example: wire 1000, wing 600 gives
        ' span 200 and ratio 0.333.
        Dim span = (wire - wing) / 2
        Dim spanToChordRatio = span / wing

        ' Raises the feed in proportion to the chord difference pushed out to the motors. Example:
        ' root 200, tip 100 and ratio 0.333 give 1 + 0.5 × 0.333 = 1.167, so a feed of 300 becomes
        ' 350. When both chords are zero or negative, the factor stays at 1, which avoids a
        ' division by zero.
        Dim maxChord As Double = Math.Max(rootChord, tipChord)
        Dim minChord As Double = Math.Min(rootChord, tipChord)
        Dim feedCorrection = 1.0
        If maxChord > 0 Then
            feedCorrection = 1 + ((maxChord - minChord) / maxChord * spanToChordRatio)
        End If

        ' This one value serves as the G94 F word and as the numerator of every G93 inverse-time F
        ' word.
        Dim fPassCutting = targetFeed * feedCorrection

        Dim bSelectionTop As Boolean = False
        Dim bSelectionBottom As Boolean = False
        Dim bSelectionCutouts As Boolean = False

        ' Matching uses lowercase substrings in English and in French, so one item whose text
        ' holds several keywords can set more than one flag.
        For Each itm In clistGcode.CheckedItems
            Dim itmString As String = itm.ToString.ToLower

            If itmString.Contains("top") OrElse itmString.Contains("sup.") Then
                bSelectionTop = True
            End If

            If itmString.Contains("bottom") OrElse itmString.Contains("inf.") Then
                bSelectionBottom = True
            End If

            If itmString.Contains("cutout") OrElse itmString.Contains("découpes") Then
                bSelectionCutouts = True
            End If
        Next

        If bSelectionTop = False AndAlso
            bSelectionBottom = False AndAlso
            bSelectionCutouts = False Then
            MessageBox.Show(My.Resources.Resource.PleaseSelectExportMode_)
            Exit Sub
        End If

        ' If there is a synchronisation between top and bottom/root and tip, export not possible
        ' as the part would not be cuttable. Such synchronisations are supposed to be used when top and
        ' bottom are to be done on separated Gcode files.
        If bSelectionTop = True Then
            ' The synchronisation check runs only when all three sections are selected. The DXF
            ' sync lists are checked for Nothing first, but syncRootExt and syncRootInt must
            ' already be non-null.
            If bSelectionBottom = True Then
                If bSelectionCutouts = True Then
                    ' Let's detect if we have any synchro at all
                    Dim bSyncExists As Boolean = False
                    If (rootDxfData.SyncPointsExtrados IsNot Nothing AndAlso rootDxfData.SyncPointsExtrados.Count > 0) OrElse
                        (rootDxfData.SyncPointsIntrados IsNot Nothing AndAlso rootDxfData.SyncPointsIntrados.Count > 0) OrElse
                        syncRootExt.Count > 0 OrElse
                        syncRootInt.Count > 0 Then
                        bSyncExists = True
                    End If

                    If bSyncExists Then
                        MessageBox.Show(My.Resources.Resource.export_Top___Bottom___Cutouts_notCompatible, My.Resources.Resource.SynchronisationPb, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                End If
            End If
        End If

        Dim activeRootTop = rootExtrados
        Dim activeTipTop = tipExtrados
        Dim activeRootBot = rootIntrados
        Dim activeTipBot = tipIntrados

        ' When the profile is flipped, the intrados lists act as the top and the extrados lists
        ' act as the bottom, for the path and for the special-move points alike.
        If isFlippedY = True Then
            activeRootTop = rootIntrados
            activeTipTop = tipIntrados
            activeRootBot = rootExtrados
            activeTipBot = tipExtrados
        End If

        Dim startPathRoot As New List(Of Point3D)
        Dim startPathTip As New List(Of Point3D)
        Dim extraLength As Double

        ' The lead-in starts safety mm left of the stock edge at X = 0. Later, stockW -
        ' extraLength puts the exit safety mm past the right edge. Example: safety 5 and stock
        ' width 300 give a start at X -5 and an exit at X 305.
        extraLength = -safety

        ' When only cutouts are selected, both lists stay empty and the contour loop below is
        ' skipped.
        If bSelectionTop = True Or bSelectionBottom = True Then
            If bSelectionTop = True AndAlso bSelectionBottom = True AndAlso bSelectionCutouts = True Then
                ' The root and tip paths are paired by index, and both start at X = -safety, level
                ' with their first profile point.
                startPathRoot.Add(New Point3D(extraLength, activeRootTop(0).Y, 0))
                startPathTip.Add(New Point3D(extraLength, activeTipTop(0).Y, 0))

                ' This receives the lists with their start points already in place, so the start
                ' point keeps index 0.
                BuildFullCyclePathWithCutouts(startPathRoot, startPathTip)

            ElseIf bSelectionTop = True AndAlso bSelectionBottom = True Then
                startPathRoot.Add(New Point3D(extraLength, activeRootTop(0).Y, 0))
                startPathTip.Add(New Point3D(extraLength, activeTipTop(0).Y, 0))

                ' BuildFullCyclePath is called once per side, True for root and False for tip. The
                ' two results are appended after the shared start point.
                startPathRoot.AddRange(BuildFullCyclePath(True))
                startPathTip.AddRange(BuildFullCyclePath(False))

            ElseIf bSelectionTop = True Then
                startPathRoot.Add(New Point3D(extraLength, activeRootTop(0).Y, 0))
                startPathTip.Add(New Point3D(extraLength, activeTipTop(0).Y, 0))

                ' With a single section, the profile points are appended as they are, so index 1
                ' is the first real profile point.
                startPathRoot.AddRange(activeRootTop)
                startPathTip.AddRange(activeTipTop)

            ElseIf bSelectionBottom = True Then
                startPathRoot.Add(New Point3D(extraLength, activeRootBot(0).Y, 0))
                startPathTip.Add(New Point3D(extraLength, activeTipBot(0).Y, 0))

                startPathRoot.AddRange(activeRootBot)
                startPathTip.AddRange(activeTipBot)

            End If
        End If

        Dim sb As New StringBuilder()

        ' Every header line is a parenthesised G-code comment. InvariantCulture keeps '.' as the
        ' decimal separator whatever the system locale is.
        sb.AppendLine("%")
        sb.AppendLine("(--- Wing Cutting Project ---)")
        sb.AppendLine($"(Generated: {DateTime.Now:yyyy-MM-dd HH:mm})")
        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Wire Length: {0} mm) (Wing Length: {1} mm)", wire, wing))
        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Root Chord: {0:F2} mm) (Tip Chord: {1:F2} mm)", rootChord, tipChord))
        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Backsweep: {0} mm) (Dihedral: {1} deg)", backSweep, dihedral))

        sb.AppendLine("(--- Stock & Centering ---)")
        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Stock Size: {0:F2} x {1:F2} mm)", stockW, stockH))
        ' This gives the same quantity as span computed above.
        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Stock position from R/L motors: {0} mm)", (wire - wing) / 2))
        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Margins in stock: right/left={0} mm, bottom={1} mm)", marginRL, marginB))

        sb.AppendLine("(-------- hotwire --------)")
        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Temperature: {0})", temp))
        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Target Feedrate: {0} mm/min)", targetFeed))
        If feedRateMode = "G93" Then
            sb.AppendLine("(Mode: G93 Inverse Time Feedrate)")
        Else
            sb.AppendLine("(Mode: G94 Constant Feedrate)")
        End If

        sb.AppendLine("(------ SPECIAL MOVES ------)")

        ' The special moves are written only as comments for the operator to copy; none of them
        ' runs. When only cutouts are selected, the four points stay unassigned. Any exception
        ' here is replaced by one error comment, so the export still goes on.
        Try
            Dim rEntryP1 As Point3D
            Dim tEntryP1 As Point3D
            Dim rExitPLast As Point3D
            Dim tExitPLast As Point3D

            If bSelectionTop = True Then
                rEntryP1 = activeRootTop.First()
                tEntryP1 = activeTipTop.First()
                rExitPLast = activeRootTop.Last()
                tExitPLast = activeTipTop.Last()
            ElseIf bSelectionBottom = True Then
                rEntryP1 = activeRootBot.First()
                tEntryP1 = activeTipBot.First()
                rExitPLast = activeRootBot.Last()
                tExitPLast = activeTipBot.Last()

            End If

            ' Projects a root/tip pair along the straight wire to each motor plane: motor = own
            ' point + (own - other) × ratio. Example: root X 100, tip X 80 and ratio 0.333 give a
            ' root-motor X of 106.67 and a tip-motor X of 73.33.
            Dim vREXY_X = rEntryP1.X + (rEntryP1.X - tEntryP1.X) * spanToChordRatio
            Dim vREXY_Y = rEntryP1.Y + (rEntryP1.Y - tEntryP1.Y) * spanToChordRatio

            Dim vREX_X = tEntryP1.X + (tEntryP1.X - rEntryP1.X) * spanToChordRatio
            Dim vREY_Y = tEntryP1.Y + (tEntryP1.Y - rEntryP1.Y) * spanToChordRatio

            Dim vRSXY_X = rExitPLast.X + (rExitPLast.X - tExitPLast.X) * spanToChordRatio
            Dim vRSXY_Y = rExitPLast.Y + (rExitPLast.Y - tExitPLast.Y) * spanToChordRatio

            Dim vRSX_X = tExitPLast.X + (tExitPLast.X - rExitPLast.X) * spanToChordRatio
            Dim vRSY_Y = tExitPLast.Y + (tExitPLast.Y - rExitPLast.Y) * spanToChordRatio

            ' Y and Z are listed as pairs of heights and X and A as pairs of horizontal positions,
            ' so both wire ends move together.
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Stock top + margin: G1  Y{0:F3} Z{1:F3})", stockH + safety, stockH + safety))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Stock top: G1  Y{0:F3} Z{1:F3})", stockH, stockH))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Stock bottom: G1  Y{0:F3} Z{1:F3} )", 0, 0))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Stock left - margin: G1  X{0:F3} A{1:F3} )", -safety, -safety))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Stock left: G1  X{0:F3} A{1:F3} )", 0, 0))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Stock right: G1  X{0:F3} A{1:F3} )", stockW, stockW))

            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Entry XY: G1 X{0:F3} Y{1:F3} A{2:F3} Z{3:F3} )", vREXY_X, vREXY_Y, vREX_X, vREY_Y))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Entry XY - margin: G1 X{0:F3} Y{1:F3} A{2:F3} Z{3:F3} )", vREXY_X - marginRL, vREXY_Y, vREX_X - marginRL, vREY_Y))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Entry X: G1 X{0:F3} A{1:F3})", vREXY_X, vREX_X))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Entry X - margin: G1 X{0:F3} A{1:F3})", vREXY_X - marginRL, vREX_X - marginRL))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Entry Y: G1 Y{0:F3} Z{1:F3})", vREXY_Y, vREY_Y))

            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(ExitXY: G1 X{0:F3} Y{1:F3} A{2:F3} Z{3:F3})", vRSXY_X, vRSXY_Y, vRSX_X, vRSY_Y))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(ExitXY + margin: G1 X{0:F3} Y{1:F3} A{2:F3} Z{3:F3})", vRSXY_X + marginRL, vRSXY_Y, vRSX_X + marginRL, vRSY_Y))

            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Exit X: G1 X{0:F3} A{1:F3})", vRSXY_X, vRSX_X))
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Exit X + margin: G1 X{0:F3} A{1:F3})", vRSXY_X + marginRL, vRSX_X + marginRL))

            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "(Exit Y: G1  Y{0:F3} Z{1:F3} )", vRSXY_Y, vRSY_Y))

        Catch
            sb.AppendLine("(Go Entry/Exit: Error calculating points)")
        End Try

        sb.AppendLine("(---------------------------)")

        sb.AppendLine("(---------- GCODE ----------)")
        ' G21 sets millimetres and G90 sets absolute coordinates. G94 and M5 make sure the rapid
        ' move below runs in per-minute feed mode with the heater off.
        sb.AppendLine("G21 G90")
        sb.AppendLine("G94")
        sb.AppendLine("M5 (Heater OFF)")

        If startPathRoot.Count > 0 Then
            ' Root and tip are paired by index, so only the shorter length is used, and the extra
            ' points of the longer list are ignored.
            Dim steps As Integer = Math.Min(startPathRoot.Count, startPathTip.Count)

            For i As Integer = 0 To steps - 1
                ' This is the same motor-plane projection as the special moves, applied to every
                ' path point.
                Dim vPXY_X = startPathRoot(i).X + (startPathRoot(i).X - startPathTip(i).X) * spanToChordRatio
                Dim vPXY_Y = startPathRoot(i).Y + (startPathRoot(i).Y - startPathTip(i).Y) * spanToChordRatio

                Dim vPX_X = startPathTip(i).X + (startPathTip(i).X - startPathRoot(i).X) * spanToChordRatio
                Dim vPY_Y = startPathTip(i).Y + (startPathTip(i).Y - startPathRoot(i).Y) * spanToChordRatio

                ' First point: a rapid move to the start with the heater off, then M3 sets the
                ' heater to temp, G4 P2 pauses, and G1 sets the cutting feed. All lead-in lines
                ' after that are modal G1 moves at that feed.
                If i = 0 Then
                    sb.AppendLine("(motion to stock entry safe)")
                    sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "G0 X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", vPXY_X, vPXY_Y, vPX_X, vPY_Y))

                    sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "M3 S{0:F0}", temp))
                    sb.AppendLine("G4 P2")
                    sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "G1 F{0:F1}", fPassCutting))
                    sb.AppendLine("(> entry)")
                    ' iNext is 1 unless the path has a single point. Index 0 is the synthetic
                    ' start, so the lead-in is built around the first profile point.
                    Dim iNext As Integer = Math.Min(1, steps - 1)
                    Dim vPNextXY_X = startPathRoot(iNext).X + (startPathRoot(iNext).X - startPathTip(iNext).X) * spanToChordRatio
                    Dim vPNextXY_Y = startPathRoot(iNext).Y + (startPathRoot(iNext).Y - startPathTip(iNext).Y) * spanToChordRatio

                    Dim vPNextX_X = startPathTip(iNext).X + (startPathTip(iNext).X - startPathRoot(iNext).X) * spanToChordRatio
                    Dim vPNextY_Y = startPathTip(iNext).Y + (startPathTip(iNext).Y - startPathRoot(iNext).Y) * spanToChordRatio

                    If bSelectionTop = True Then
                        ' The top lead-in stops entryLength before the profile point at its
                        ' height, then lowers Y/Z by entryLength × tan(angle). Example: length 10
                        ' and angle 45° lower it by 10 mm. The next step then cuts into the
                        ' profile point.
                        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", vPNextXY_X - GetSafeDouble(txtEntryLength.Text), vPNextXY_Y, vPNextX_X - GetSafeDouble(txtEntryLength.Text), vPNextY_Y))
                        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", vPNextXY_X - GetSafeDouble(txtEntryLength.Text), vPNextXY_Y - GetSafeDouble(txtEntryLength.Text) * Math.Tan(GetSafeDouble(txtEntryAngle.Text) * Math.PI / 180), vPNextX_X - GetSafeDouble(txtEntryLength.Text), vPNextY_Y - GetSafeDouble(txtEntryLength.Text) * Math.Tan(GetSafeDouble(txtEntryAngle.Text) * Math.PI / 180)))
                    ElseIf bSelectionBottom = True Then
                        ' The bottom lead-in is the same, except that Y/Z rise by entryLength ×
                        ' tan(angle) instead of falling.
                        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", vPNextXY_X - GetSafeDouble(txtEntryLength.Text), vPNextXY_Y, vPNextX_X - GetSafeDouble(txtEntryLength.Text), vPNextY_Y))
                        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", vPNextXY_X - GetSafeDouble(txtEntryLength.Text), vPNextXY_Y + GetSafeDouble(txtEntryLength.Text) * Math.Tan(GetSafeDouble(txtEntryAngle.Text) * Math.PI / 180), vPNextX_X - GetSafeDouble(txtEntryLength.Text), vPNextY_Y + GetSafeDouble(txtEntryLength.Text) * Math.Tan(GetSafeDouble(txtEntryAngle.Text) * Math.PI / 180)))

                    End If

                    ' The feed mode switches only after the lead-in, so the entry always runs at
                    ' constant feed. In G93, every following move needs its own F word.
                    If feedRateMode = "G93" Then
                        sb.AppendLine("G93")
                    Else
                        sb.AppendLine("G94")
                    End If
                Else
                    Dim fString As String = ""

                    ' In inverse time, F is 1/minutes for the move, taken from the four-axis
                    ' distance between this projected point and the previous one. Example: feed
                    ' 350 and distance 7 give F 50, a move of 1.2 s. A distance near zero gets
                    ' F999999 instead of a huge quotient. In G94, fString stays empty and the
                    ' modal F applies.
                    If feedRateMode = "G93" Then
                        Dim dist = Math.Sqrt((vPXY_X - (startPathRoot(i - 1).X + (startPathRoot(i - 1).X - startPathTip(i - 1).X) * spanToChordRatio)) ^ 2 +
                                        (vPXY_Y - (startPathRoot(i - 1).Y + (startPathRoot(i - 1).Y - startPathTip(i - 1).Y) * spanToChordRatio)) ^ 2 +
                                        (vPX_X - (startPathTip(i - 1).X + (startPathTip(i - 1).X - startPathRoot(i - 1).X) * spanToChordRatio)) ^ 2 +
                                        (vPY_Y - (startPathTip(i - 1).Y + (startPathTip(i - 1).Y - startPathRoot(i - 1).Y) * spanToChordRatio)) ^ 2)

                        If dist > 0.0001 Then
                            fString = String.Format(CultureInfo.InvariantCulture, " F{0:F4}", fPassCutting / dist)
                        Else
                            fString = " F999999"
                        End If
                    End If

                    sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}{4}", vPXY_X, vPXY_Y, vPX_X, vPY_Y, fString))

                    ' The last path point triggers the lead-out and turns the heater off.
                    If i = steps - 1 Then
                        sb.AppendLine("(exit <)")
                        ' After inverse-time moves, G94 needs a real feed again, so F is stated
                        ' once more before the lead-out.
                        If feedRateMode = "G93" Then
                            sb.AppendLine("G94")
                            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "G1 F{0:F1}", fPassCutting))
                        End If
                        ' The single-top exit moves exitLength past the last point and lowers Y/Z
                        ' by exitLength × tan(angle). It then returns to the point's height and
                        ' travels to stockW + safety.
                        If bSelectionTop = True And Not (bSelectionBottom = True) Then
                            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", vPXY_X + GetSafeDouble(txtExitLength.Text), vPXY_Y - GetSafeDouble(txtExitLength.Text) * Math.Tan(GetSafeDouble(txtExitAngle.Text) * Math.PI / 180), vPX_X + GetSafeDouble(txtExitLength.Text), vPY_Y - GetSafeDouble(txtExitLength.Text) * Math.Tan(GetSafeDouble(txtExitAngle.Text) * Math.PI / 180)))
                            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", vPXY_X + GetSafeDouble(txtExitLength.Text), vPXY_Y, vPX_X + GetSafeDouble(txtExitLength.Text), vPY_Y))
                            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", stockW - extraLength, vPXY_Y, stockW - extraLength, vPY_Y))
                        End If
                        ' The single-bottom exit mirrors the top exit: it raises Y/Z on the way
                        ' out, then levels off and travels to stockW + safety.
                        If bSelectionBottom = True And Not (bSelectionTop = True) Then
                            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", vPXY_X + GetSafeDouble(txtExitLength.Text), vPXY_Y + GetSafeDouble(txtExitLength.Text) * Math.Tan(GetSafeDouble(txtExitAngle.Text) * Math.PI / 180), vPX_X + GetSafeDouble(txtExitLength.Text), vPY_Y + GetSafeDouble(txtExitLength.Text) * Math.Tan(GetSafeDouble(txtExitAngle.Text) * Math.PI / 180)))
                            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", vPXY_X + GetSafeDouble(txtExitLength.Text), vPXY_Y, vPX_X + GetSafeDouble(txtExitLength.Text), vPY_Y))
                            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", stockW - extraLength, vPXY_Y, stockW - extraLength, vPY_Y))
                        End If

                        If Not (bSelectionTop = True AndAlso bSelectionBottom = True) Then
                            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", stockW - extraLength, vPXY_Y, stockW - extraLength, vPY_Y))
                        Else
                            ' With top and bottom both cut, the wire comes back near the first
                            ' profile point. It rises by the entry angle, goes back to the entry
                            ' height, then moves X/A to -safety, which is the starting column.
                            Dim iNext As Integer = Math.Min(1, steps - 1)
                            Dim vPNextXY_X = startPathRoot(iNext).X + (startPathRoot(iNext).X - startPathTip(iNext).X) * spanToChordRatio
                            Dim vPNextXY_Y = startPathRoot(iNext).Y + (startPathRoot(iNext).Y - startPathTip(iNext).Y) * spanToChordRatio

                            Dim vPNextX_X = startPathTip(iNext).X + (startPathTip(iNext).X - startPathRoot(iNext).X) * spanToChordRatio
                            Dim vPNextY_Y = startPathTip(iNext).Y + (startPathTip(iNext).Y - startPathRoot(iNext).Y) * spanToChordRatio
                            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", vPNextXY_X - GetSafeDouble(txtEntryLength.Text), vPNextXY_Y + GetSafeDouble(txtEntryLength.Text) * Math.Tan(GetSafeDouble(txtEntryAngle.Text) * Math.PI / 180), vPNextX_X - GetSafeDouble(txtEntryLength.Text), vPNextY_Y + GetSafeDouble(txtEntryLength.Text) * Math.Tan(GetSafeDouble(txtEntryAngle.Text) * Math.PI / 180)))
                            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", vPNextXY_X - GetSafeDouble(txtEntryLength.Text), vPNextXY_Y, vPNextX_X - GetSafeDouble(txtEntryLength.Text), vPNextY_Y))
                            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3}  A{1:F3} ", -safety, -safety))
                        End If

                        sb.AppendLine("M5 (Heater OFF)")
                    End If
                End If
            Next
        End If
        ' Cutouts are appended here only when top and bottom are not both selected, because the
        ' all-three case is built into the path above.
        If bSelectionCutouts = True Then
            If bSelectionTop = False OrElse bSelectionBottom = False Then
                Dim activeCutoutsRoot As List(Of List(Of Point3D))
                Dim activeCutoutsTip As List(Of List(Of Point3D))

                ' When the profile is flipped, the plain cutout lists are used; otherwise the
                ' extrados cutout lists are used. No section is written when the root list has no
                ' cutouts.
                If isFlippedY Then
                    activeCutoutsRoot = rootCutouts
                    activeCutoutsTip = tipCutouts
                Else
                    activeCutoutsRoot = rootCutoutsExtrados
                    activeCutoutsTip = tipCutoutsExtrados
                End If
                If activeCutoutsRoot.Count > 0 Then
                    sb.AppendLine("(SECTION:CUTOUTS)")
                    sb.AppendLine(GenerateCutoutsGCode(activeCutoutsRoot, activeCutoutsTip, stockH, fPassCutting, temp, spanToChordRatio))
                End If
            End If
        End If
        ' M30 ends the program, and the trailing % closes the block opened by the leading %.
        sb.AppendLine("M30")
        sb.AppendLine("%")

        Using sfd As New SaveFileDialog()
            sfd.Filter = "G-Code (*.nc)|*.nc"
            sfd.FileName = "WiHoWi_Gcode.nc"
            If sfd.ShowDialog() = DialogResult.OK Then
                ' A failure in writing or in parsing again lands in the catch, so the success
                ' message appears only when both steps succeed.
                Try
                    File.WriteAllText(sfd.FileName, sb.ToString())

                    ' Ensure the simulation reflects the saved file content.
                    ParseGCodeFile(sfd.FileName)

                    ' Force a repaint so the new path appears immediately.
                    picVisu3d.Invalidate()

                    MessageBox.Show(My.Resources.Resource.GcodeExported)
                Catch ex As Exception
                    MessageBox.Show(My.Resources.Resource._Error & ex.Message)
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Nothing is regenerated here. The exported file is a byte copy of the preview file in the
    ''' temp folder, so it matches what was last previewed.
    ''' </summary>
    Private Sub btnExportGcode_Click(sender As Object, e As EventArgs) Handles btnExportGcode.Click
        Dim tempPath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "wihowi_preview.nc")

        ' A missing preview file is reported with the "select export mode" message and stops the
        ' export.
        If Not File.Exists(tempPath) Then
            MessageBox.Show(My.Resources.Resource.PleaseSelectExportMode_,
                            My.Resources.Resource._Error,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
            Exit Sub
        End If

        Using sfd As New SaveFileDialog()
            sfd.Filter = "G-Code (*.nc)|*.nc"
            sfd.FileName = "WiHoWi_Gcode.nc"
            sfd.Title = "Export Gcode"

            If sfd.ShowDialog() = DialogResult.OK Then
                Try
                    ' The overwrite flag is True, so an existing file at the chosen path is
                    ' replaced without another prompt.
                    File.Copy(tempPath, sfd.FileName, True)
                    MessageBox.Show(My.Resources.Resource.GcodeExported, "Export Ok", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("Export failed: " & ex.Message, My.Resources.Resource._Error, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End Using

    End Sub

End Class
