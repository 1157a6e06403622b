' Stand-in for the netDxf library, which no package registry here serves: the members the
' program calls to write DXF files (ASCII, entities as LWPOLYLINE) and to sample splines.
Imports System.Globalization
Imports System.IO
Imports netDxf.Entities
Imports netDxf.Tables

Namespace netDxf

    Public Structure Vector3
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared Function Distance(u As Vector3, v As Vector3) As Double
            Return Math.Sqrt((u.X - v.X) ^ 2 + (u.Y - v.Y) ^ 2 + (u.Z - v.Z) ^ 2)
        End Function
    End Structure

    Public Class DxfDocument
        ''' <summary>
        ''' Entities holds only Polyline2D here, while netDxf's document keeps many entity kinds,
        ''' each in its own collection.
        ''' </summary>
        Public ReadOnly Property Entities As New List(Of Polyline2D)
        Public ReadOnly Property Layers As New List(Of Layer)

        Public Sub New()
        End Sub

        ' Every version is written as AutoCAD 2000 (AC1015).
        Public Sub New(version As Header.DxfVersion)
        End Sub

        ''' <summary>
        ''' Save writes only the version, a layer table and LWPOLYLINE vertices with X and Y,
        ''' dropping bulges and widths. It returns nothing, while netDxf's Save writes the whole
        ''' drawing and returns a Boolean.
        ''' </summary>
        Public Sub Save(path As String)
            Dim ci = CultureInfo.InvariantCulture
            Dim w As New StringWriter(ci)
            Dim pair = Sub(code As Integer, value As Object) w.Write(code.ToString().PadLeft(3) & vbCrLf & Convert.ToString(value, ci) & vbCrLf)
            Dim layerNames = Layers.Select(Function(l) l.Name).Concat(Entities.Select(Function(e) e.Layer.Name)).Prepend("0").Distinct().ToList()
            Dim handle = &H10

            pair(0, "SECTION") : pair(2, "HEADER")
            pair(9, "$ACADVER") : pair(1, "AC1015")
            pair(9, "$HANDSEED") : pair(5, (&H10 + layerNames.Count + Entities.Count + 2).ToString("X"))
            pair(0, "ENDSEC")

            pair(0, "SECTION") : pair(2, "TABLES")
            pair(0, "TABLE") : pair(2, "LAYER") : pair(5, "2") : pair(100, "AcDbSymbolTable") : pair(70, layerNames.Count)
            For Each name In layerNames
                pair(0, "LAYER") : pair(5, handle.ToString("X")) : pair(100, "AcDbSymbolTableRecord") : pair(100, "AcDbLayerTableRecord")
                pair(2, name) : pair(70, 0) : pair(62, 7) : pair(6, "CONTINUOUS")
                handle += 1
            Next
            pair(0, "ENDTAB")
            pair(0, "ENDSEC")

            pair(0, "SECTION") : pair(2, "ENTITIES")
            For Each poly In Entities
                pair(0, "LWPOLYLINE") : pair(5, handle.ToString("X")) : pair(100, "AcDbEntity") : pair(8, poly.Layer.Name)
                pair(100, "AcDbPolyline") : pair(90, poly.Vertexes.Count) : pair(70, If(poly.IsClosed, 1, 0))
                For Each v In poly.Vertexes
                    pair(10, v.Position.X.ToString("R", ci)) : pair(20, v.Position.Y.ToString("R", ci))
                Next
                handle += 1
            Next
            pair(0, "ENDSEC")
            pair(0, "EOF")
            File.WriteAllText(path, w.ToString())
        End Sub
    End Class

End Namespace

Namespace netDxf.Header
    Public Enum DxfVersion
        AutoCad2000 = 13
    End Enum
End Namespace

Namespace netDxf.Tables
    Public Class Layer
        Public ReadOnly Property Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class
End Namespace

Namespace netDxf.Entities

    Public Class Polyline2DVertex
        Public ReadOnly Property Position As Vector3

        Public Sub New(x As Double, y As Double)
            Position = New Vector3(x, y, 0)
        End Sub
    End Class

    Public Class Polyline2D
        Public ReadOnly Property Vertexes As List(Of Polyline2DVertex)
        Public Property IsClosed As Boolean
        Public Property Layer As New Layer("0")

        Public Sub New(vertices As IEnumerable(Of Polyline2DVertex))
            Vertexes = vertices.ToList()
        End Sub
    End Class

    ''' <summary>
    ''' Clamped uniform B-spline of degree 3 (less with fewer than 4 points) whose control points are
    ''' the given points: it starts on the first point and ends on the last.
    ''' </summary>
    Public Class Spline
        Private ReadOnly controlPoints As List(Of Vector3)

        Public Sub New(points As IEnumerable(Of Vector3))
            controlPoints = points.ToList()
        End Sub

        ''' <summary>
        ''' count points at evenly spaced parameters from the start to the end of the curve.
        ''' </summary>
        Public Function PolygonalVertexes(count As Integer) As List(Of Vector3)
            Dim n = controlPoints.Count
            Dim p = Math.Min(3, n - 1)
            Dim knots(n + p) As Double
            For i = 0 To n + p
                knots(i) = Math.Min(1.0, Math.Max(0.0, (i - p) / CDbl(n - p)))
            Next

            Dim result As New List(Of Vector3)
            For s = 0 To count - 1
                Dim u = If(count > 1, s / CDbl(count - 1), 0.0)
                ' Span k with knots(k) <= u < knots(k + 1); u = 1 takes the last span.
                Dim k = p
                While k < n - 1 AndAlso knots(k + 1) <= u
                    k += 1
                End While
                ' De Boor's algorithm on the p + 1 control points of that span.
                Dim d = Enumerable.Range(k - p, p + 1).Select(Function(j) controlPoints(j)).ToArray()
                For r = 1 To p
                    For j = p To r Step -1
                        Dim den = knots(j + 1 + k - r) - knots(j + k - p)
                        Dim a = If(den > 0, (u - knots(j + k - p)) / den, 0.0)
                        d(j) = New Vector3((1 - a) * d(j - 1).X + a * d(j).X, (1 - a) * d(j - 1).Y + a * d(j).Y, (1 - a) * d(j - 1).Z + a * d(j).Z)
                    Next
                Next
                result.Add(d(p))
            Next
            Return result
        End Function
    End Class

End Namespace
