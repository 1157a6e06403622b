Imports System.Globalization
Imports System.Text

''' <summary>
''' Writes the input files the tests import: a Selig DAT airfoil, DXF profiles, an STL and a STEP
''' wing, all from one symmetric airfoil.
''' </summary>
Public Module TestData

    ''' <summary>
    ''' A symmetric airfoil of the given chord, from the trailing edge over the top to the leading
    ''' edge and back under the bottom, without repeating the trailing edge.
    ''' </summary>
    Public Function Airfoil(chord As Double, Optional thickness As Double = 0.12) As List(Of (X As Double, Y As Double))
        Dim top As New List(Of (X As Double, Y As Double))
        For i = 0 To 30
            Dim x = (1 - Math.Cos(Math.PI * i / 30)) / 2
            Dim y = 5 * thickness * (0.2969 * Math.Sqrt(x) - 0.126 * x - 0.3516 * x ^ 2 + 0.2843 * x ^ 3 - 0.1036 * x ^ 4)
            top.Add((x * chord, y * chord))
        Next
        Dim pts = Enumerable.Reverse(top).ToList()
        pts.AddRange(top.Skip(1).Take(top.Count - 2).Select(Function(p) (p.X, -p.Y)))
        Return pts
    End Function

    Private Function Num(v As Double) As String
        Return v.ToString("0.#####", CultureInfo.InvariantCulture)
    End Function

    Public Sub WriteDat(path As String, thickness As Double)
        File.WriteAllLines(path, {"TEST AIRFOIL"}.Concat(Airfoil(1.0, thickness).Select(Function(p) Num(p.X) & " " & Num(p.Y))))
    End Sub

    Public Function SyncLine(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As String
        Return String.Join(vbLf, "  0", "LINE", "  8", "3", " 10", Num(x1), " 20", Num(y1), " 11", Num(x2), " 21", Num(y2)) & vbLf
    End Function

    ''' <summary>
    ''' The airfoil as a closed LWPOLYLINE on layer 0, each cutout (layer, x, y, radius) as a CIRCLE,
    ''' and for each x of syncX two sync lines on layer 3 that end on the top and the bottom.
    ''' </summary>
    Public Sub WriteDxf(path As String, chord As Double, cutouts As (Integer, Double, Double, Double)(), syncX As Double(), Optional extra As String = "")
        Dim pts = Airfoil(chord)
        Dim sb As New StringBuilder("  0" & vbLf & "SECTION" & vbLf & "  2" & vbLf & "ENTITIES" & vbLf)
        sb.Append("  0" & vbLf & "LWPOLYLINE" & vbLf & "  8" & vbLf & "0" & vbLf & " 70" & vbLf & "1" & vbLf)
        For Each p In pts
            sb.Append(" 10" & vbLf & Num(p.X) & vbLf & " 20" & vbLf & Num(p.Y) & vbLf)
        Next
        For Each c In cutouts
            sb.Append(String.Join(vbLf, "  0", "CIRCLE", "  8", c.Item1, " 10", Num(c.Item2), " 20", Num(c.Item3), " 40", Num(c.Item4)) & vbLf)
        Next
        For Each x In syncX
            Dim top = pts.Take(31).OrderBy(Function(p) Math.Abs(p.X - x)).First()
            sb.Append(SyncLine(top.X, top.Y + 6, top.X, top.Y))
            sb.Append(SyncLine(top.X, -top.Y - 6, top.X, -top.Y))
        Next
        sb.Append(extra & "  0" & vbLf & "ENDSEC" & vbLf & "  0" & vbLf & "EOF" & vbLf)
        File.WriteAllText(path, sb.ToString())
    End Sub

    Private Function Circle(cx As Double, cy As Double, r As Double) As List(Of (X As Double, Y As Double))
        Return Enumerable.Range(0, 24).Select(Function(i) (cx + r * Math.Cos(i * Math.PI / 12), cy + r * Math.Sin(i * Math.PI / 12))).ToList()
    End Function

    ''' <summary>
    ''' A closed prism wing 600 long in Z: root chord 200 at Z = 0, tip chord 150 moved by (40, 10) at
    ''' Z = 600, a tube-shaped hole through it, and, unless caps is False, end caps.
    ''' </summary>
    Public Sub WriteStl(path As String, Optional caps As Boolean = True)
        Dim root = Airfoil(200), tip = Airfoil(150).Select(Function(p) (X:=p.X + 40, Y:=p.Y + 10)).ToList()
        Dim sb As New StringBuilder("solid wing" & vbLf)
        Dim facet = Sub(a As (Double, Double, Double), b As (Double, Double, Double), c As (Double, Double, Double))
                        sb.Append("facet normal 0 0 0" & vbLf & "outer loop" & vbLf)
                        For Each v In {a, b, c}
                            sb.Append("vertex " & Num(v.Item1) & " " & Num(v.Item2) & " " & Num(v.Item3) & vbLf)
                        Next
                        sb.Append("endloop" & vbLf & "endfacet" & vbLf)
                    End Sub
        Dim walls = Sub(a As List(Of (X As Double, Y As Double)), b As List(Of (X As Double, Y As Double)))
                        For i = 0 To a.Count - 1
                            Dim j = (i + 1) Mod a.Count
                            facet((a(i).X, a(i).Y, 0), (a(j).X, a(j).Y, 0), (b(i).X, b(i).Y, 600))
                            facet((a(j).X, a(j).Y, 0), (b(j).X, b(j).Y, 600), (b(i).X, b(i).Y, 600))
                        Next
                    End Sub
        walls(root, tip)
        walls(Circle(60, 0, 5), Circle(85, 10, 4))
        For i = 1 To If(caps, root.Count - 2, 0)
            facet((root(0).X, root(0).Y, 0), (root(i + 1).X, root(i + 1).Y, 0), (root(i).X, root(i).Y, 0))
            facet((tip(0).X, tip(0).Y, 600), (tip(i).X, tip(i).Y, 600), (tip(i + 1).X, tip(i + 1).Y, 600))
        Next
        File.WriteAllText(path, sb.Append("endsolid wing" & vbLf).ToString())
    End Sub

    ''' <summary>
    ''' Adds a STEP entity line numbered by its place in lines, and returns its "#n" reference.
    ''' </summary>
    Private Function StepEntity(lines As List(Of String), text As String) As String
        lines.Add("#" & lines.Count & "=" & text & ";")
        Return "#" & (lines.Count - 1)
    End Function

    ''' <summary>
    ''' The same wing as STEP curves: a closed POLYLINE and a CIRCLE hole at Z = 0 and Z = 500.
    ''' </summary>
    Public Sub WriteStep(path As String)
        Dim lines As New List(Of String) From {"ISO-10303-21;", "DATA;"}
        Dim entity = Function(text As String) StepEntity(lines, text)
        Dim point = Function(x As Double, y As Double, z As Double) entity("CARTESIAN_POINT('',(" & Num(x) & "," & Num(y) & "," & Num(z) & "))")
        For Each side In {(Z:=0.0, Pts:=Airfoil(200), Hole:=(60.0, 0.0, 5.0)), (Z:=500.0, Pts:=Airfoil(150).Select(Function(p) (X:=p.X + 40, Y:=p.Y + 10)).ToList(), Hole:=(85.0, 10.0, 4.0))}
            Dim ids = side.Pts.Select(Function(p) point(p.X, p.Y, side.Z)).ToList()
            entity("POLYLINE('',(" & String.Join(",", ids.Append(ids(0))) & "))")
            Dim axis = entity("AXIS2_PLACEMENT_3D(''," & point(side.Hole.Item1, side.Hole.Item2, side.Z) & "," & entity("DIRECTION('',(0.,0.,1.))") & ")")
            entity("CIRCLE(''," & axis & "," & Num(side.Hole.Item3) & ")")
        Next
        lines.Add("ENDSEC;")
        File.WriteAllLines(path, lines)
    End Sub

    ''' <summary>
    ''' A half-disk wing as STEP edges, as a solid modeller writes it, each side closed by a LINE edge:
    ''' at Z = 0 a radius-100 arc from (200, 0) to (0, 0) as a rational B-spline with a double inner
    ''' knot, at Z = 500 a radius-75 arc from (40, 10) to (190, 10) trimmed from a CIRCLE and run
    ''' against the circle's sense.
    ''' </summary>
    Public Sub WriteStepEdges(path As String)
        Dim lines As New List(Of String) From {"ISO-10303-21;", "DATA;"}
        Dim entity = Function(text As String) StepEntity(lines, text)
        Dim point = Function(x As Double, y As Double, z As Double) entity("CARTESIAN_POINT('',(" & Num(x) & "," & Num(y) & "," & Num(z) & "))")
        Dim vertex = Function(p As String) entity("VERTEX_POINT(''," & p & ")")
        Dim edge = Function(v1 As String, v2 As String, curve As String, sense As String) entity("EDGE_CURVE(''," & v1 & "," & v2 & "," & curve & "," & sense & ")")
        Dim lineFrom = Function(p As String, length As Double) entity("LINE(''," & p & "," & entity("VECTOR(''," & entity("DIRECTION('',(1.,0.,0.))") & "," & Num(length) & ")") & ")")

        Dim a = point(0, 0, 0), b = point(200, 0, 0)
        Dim poles = String.Join(",", {(200, 0), (200, 100), (100, 100), (0, 100), (0, 0)}.Select(Function(p) point(p.Item1, p.Item2, 0)))
        Dim w = Num(Math.Sqrt(0.5))
        Dim spline = entity("(BOUNDED_CURVE()B_SPLINE_CURVE(2,(" & poles & "),.UNSPECIFIED.,.F.,.F.)B_SPLINE_CURVE_WITH_KNOTS((3,2,3),(0.,0.5,1.),.UNSPECIFIED.)" &
                            "CURVE()GEOMETRIC_REPRESENTATION_ITEM()RATIONAL_B_SPLINE_CURVE((1.," & w & ",1.," & w & ",1.))REPRESENTATION_ITEM(''))")
        edge(vertex(b), vertex(a), spline, ".T.")
        edge(vertex(a), vertex(b), lineFrom(a, 200), ".T.")

        Dim ta = point(40, 10, 500), tb = point(190, 10, 500)
        Dim axis = entity("AXIS2_PLACEMENT_3D(''," & point(115, 10, 500) & "," & entity("DIRECTION('',(0.,0.,1.))") & "," & entity("DIRECTION('',(1.,0.,0.))") & ")")
        edge(vertex(ta), vertex(tb), entity("CIRCLE(''," & axis & ",75.)"), ".F.")
        edge(vertex(ta), vertex(tb), lineFrom(ta, 150), ".T.")
        lines.Add("ENDSEC;")
        File.WriteAllLines(path, lines)
    End Sub

End Module
