' Stand-in for the IxMilia.Dxf library, which no package registry here serves: reads the
' ENTITIES section of an ASCII DXF file into the entity types the program asks for.
Imports System.Globalization
Imports System.IO
Imports IxMilia.Dxf.Entities

Namespace IxMilia.Dxf

    Public Structure DxfPoint
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
    End Structure

    Public Class DxfFile
        Public ReadOnly Property Entities As New List(Of DxfEntity)

        ''' <summary>
        ''' Reads the group code / value pairs. Each "0" of the ENTITIES section starts an entity;
        ''' the VERTEX entities after a POLYLINE belong to it until SEQEND.
        ''' </summary>
        Public Shared Function Load(stream As Stream) As DxfFile
            ' Load reads the stream only as ASCII text and keeps nothing outside the ENTITIES
            ' section, unlike IxMilia.Dxf, which also reads binary DXF files and fills in the
            ' header, tables and blocks.
            Dim file As New DxfFile()
            Dim lines = New StreamReader(stream).ReadToEnd().Split({vbCrLf, vbLf}, StringSplitOptions.None)
            Dim inEntities = False
            Dim current As DxfEntity = Nothing
            Dim polyline As DxfPolyline = Nothing

            For i = 0 To lines.Length - 2 Step 2
                Dim code As Integer
                If Not Integer.TryParse(lines(i).Trim(), code) Then Continue For
                Dim value = lines(i + 1).Trim()

                If code = 0 Then
                    If value = "SECTION" OrElse value = "ENDSEC" Then inEntities = False
                    current = Nothing
                    If Not inEntities Then Continue For
                    Select Case value
                        Case "VERTEX"
                            If polyline IsNot Nothing Then
                                Dim v As New DxfVertex()
                                polyline.Vertices.Add(v)
                                current = v
                            End If
                        Case "SEQEND"
                            polyline = Nothing
                        Case Else
                            current = CreateEntity(value)
                            file.Entities.Add(current)
                            polyline = TryCast(current, DxfPolyline)
                    End Select
                ElseIf code = 2 AndAlso value = "ENTITIES" AndAlso current Is Nothing Then
                    inEntities = True
                ElseIf current IsNot Nothing Then
                    current.ReadPair(code, value)
                End If
            Next
            Return file
        End Function

        Private Shared Function CreateEntity(name As String) As DxfEntity
            Select Case name
                Case "LINE" : Return New DxfLine()
                Case "ARC" : Return New DxfArc()
                Case "CIRCLE" : Return New DxfCircle()
                Case "ELLIPSE" : Return New DxfEllipse()
                Case "POINT" : Return New DxfModelPoint()
                Case "LWPOLYLINE" : Return New DxfLwPolyline()
                Case "POLYLINE" : Return New DxfPolyline()
                Case "SPLINE" : Return New DxfSpline()
                Case "TEXT" : Return New DxfText()
                Case "MTEXT" : Return New DxfMText()
                Case "INSERT" : Return New DxfInsert()
                Case "HATCH" : Return New DxfHatch()
                Case "DIMENSION" : Return New DxfDimension()
                ' An entity name not listed above gives a plain DxfEntity in this stub, whereas
                ' IxMilia.Dxf has its own classes for many more entity kinds, such as SOLID,
                ' 3DFACE and LEADER.
                Case Else : Return New DxfEntity()
            End Select
        End Function
    End Class

End Namespace

Namespace IxMilia.Dxf.Entities

    ''' <summary>
    ''' An entity of a type the program does not read keeps this base type, or one of the empty
    ''' named types below, so that its kind can still be reported.
    ''' </summary>
    Public Class DxfEntity
        Public Property Layer As String = "0"

        Friend Overridable Sub ReadPair(code As Integer, value As String)
            If code = 8 Then Layer = value
        End Sub

        Protected Shared Function Num(value As String) As Double
            Return Double.Parse(value, NumberStyles.Float, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' p with X, Y or Z set when code is base, base + 10 or base + 20.
        ''' </summary>
        Protected Shared Function ReadCoordinate(p As DxfPoint, base As Integer, code As Integer, value As String) As DxfPoint
            If code = base Then p.X = Num(value)
            If code = base + 10 Then p.Y = Num(value)
            If code = base + 20 Then p.Z = Num(value)
            Return p
        End Function
    End Class

    ''' <summary>
    ''' These classes read only the layer in this stub, while IxMilia.Dxf's classes of the same
    ''' names also read their text, insertion points and other properties.
    ''' </summary>
    Public Class DxfText : Inherits DxfEntity : End Class
    Public Class DxfMText : Inherits DxfEntity : End Class
    Public Class DxfInsert : Inherits DxfEntity : End Class
    Public Class DxfHatch : Inherits DxfEntity : End Class
    Public Class DxfDimension : Inherits DxfEntity : End Class

    Public Class DxfLine
        Inherits DxfEntity
        Public Property P1 As DxfPoint
        Public Property P2 As DxfPoint

        Friend Overrides Sub ReadPair(code As Integer, value As String)
            MyBase.ReadPair(code, value)
            P1 = ReadCoordinate(P1, 10, code, value)
            P2 = ReadCoordinate(P2, 11, code, value)
        End Sub
    End Class

    Public Class DxfCircle
        Inherits DxfEntity
        Public Property Center As DxfPoint
        Public Property Radius As Double

        Friend Overrides Sub ReadPair(code As Integer, value As String)
            MyBase.ReadPair(code, value)
            Center = ReadCoordinate(Center, 10, code, value)
            If code = 40 Then Radius = Num(value)
        End Sub
    End Class

    ''' <summary>
    ''' Angles in degrees, counterclockwise from StartAngle to EndAngle.
    ''' </summary>
    Public Class DxfArc
        Inherits DxfCircle
        Public Property StartAngle As Double
        Public Property EndAngle As Double

        Friend Overrides Sub ReadPair(code As Integer, value As String)
            MyBase.ReadPair(code, value)
            If code = 50 Then StartAngle = Num(value)
            If code = 51 Then EndAngle = Num(value)
        End Sub
    End Class

    ''' <summary>
    ''' MajorAxis is the end of the major axis relative to the centre.
    ''' </summary>
    Public Class DxfEllipse
        Inherits DxfEntity
        Public Property Center As DxfPoint
        Public Property MajorAxis As DxfPoint
        Public Property MinorAxisRatio As Double = 1.0
        Public Property StartParameter As Double = 0.0
        Public Property EndParameter As Double = 2 * Math.PI

        Friend Overrides Sub ReadPair(code As Integer, value As String)
            MyBase.ReadPair(code, value)
            Center = ReadCoordinate(Center, 10, code, value)
            MajorAxis = ReadCoordinate(MajorAxis, 11, code, value)
            If code = 40 Then MinorAxisRatio = Num(value)
            If code = 41 Then StartParameter = Num(value)
            If code = 42 Then EndParameter = Num(value)
        End Sub
    End Class

    Public Class DxfModelPoint
        Inherits DxfEntity
        Public Property Location As DxfPoint

        Friend Overrides Sub ReadPair(code As Integer, value As String)
            MyBase.ReadPair(code, value)
            Location = ReadCoordinate(Location, 10, code, value)
        End Sub
    End Class

    Public Class DxfLwPolylineVertex
        Public Property X As Double
        Public Property Y As Double
        Public Property Bulge As Double
    End Class

    Public Class DxfLwPolyline
        Inherits DxfEntity
        ''' <summary>
        ''' Only codes 10, 20, 42 and 70 are read here, so widths and elevation are lost, unlike
        ''' IxMilia.Dxf's DxfLwPolyline, which keeps them.
        ''' </summary>
        Public ReadOnly Property Vertices As New List(Of DxfLwPolylineVertex)
        Public Property IsClosed As Boolean

        ' Each code 10 starts a new vertex; 20 and 42 belong to the last one.
        Friend Overrides Sub ReadPair(code As Integer, value As String)
            MyBase.ReadPair(code, value)
            Select Case code
                Case 70 : IsClosed = (CInt(value) And 1) = 1
                Case 10 : Vertices.Add(New DxfLwPolylineVertex With {.X = Num(value)})
                Case 20 : If Vertices.Count > 0 Then Vertices.Last().Y = Num(value)
                Case 42 : If Vertices.Count > 0 Then Vertices.Last().Bulge = Num(value)
            End Select
        End Sub
    End Class

    Public Class DxfVertex
        Inherits DxfEntity
        Public Property Location As DxfPoint
        Public Property Bulge As Double

        Friend Overrides Sub ReadPair(code As Integer, value As String)
            MyBase.ReadPair(code, value)
            Location = ReadCoordinate(Location, 10, code, value)
            If code = 42 Then Bulge = Num(value)
        End Sub
    End Class

    Public Class DxfPolyline
        Inherits DxfEntity
        Public ReadOnly Property Vertices As New List(Of DxfVertex)
        Public Property IsClosed As Boolean

        Friend Overrides Sub ReadPair(code As Integer, value As String)
            MyBase.ReadPair(code, value)
            If code = 70 Then IsClosed = (CInt(value) And 1) = 1
        End Sub
    End Class

    Public Class DxfSpline
        Inherits DxfEntity
        ''' <summary>
        ''' Only fit points are read in this stub, while IxMilia.Dxf's DxfSpline also reads control
        ''' points, knots, weights and degree.
        ''' </summary>
        Public ReadOnly Property FitPoints As New List(Of DxfPoint)

        ' Each code 11 starts a new fit point.
        Friend Overrides Sub ReadPair(code As Integer, value As String)
            MyBase.ReadPair(code, value)
            Select Case code
                Case 11 : FitPoints.Add(New DxfPoint With {.X = Num(value)})
                Case 21, 31
                    If FitPoints.Count > 0 Then
                        FitPoints(FitPoints.Count - 1) = ReadCoordinate(FitPoints.Last(), 11, code, value)
                    End If
            End Select
        End Sub
    End Class

End Namespace
