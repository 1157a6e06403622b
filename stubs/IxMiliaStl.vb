' Stand-in for the IxMilia.Stl library, which no package registry here serves: reads the
' triangles of an ASCII or binary STL file.
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace IxMilia.Stl

    Public Structure StlVertex
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
    End Structure

    Public Class StlTriangle
        Public Property Vertex1 As StlVertex
        Public Property Vertex2 As StlVertex
        Public Property Vertex3 As StlVertex
    End Class

    Public Class StlFile
        Public ReadOnly Property Triangles As New List(Of StlTriangle)

        ''' <summary>
        ''' A file whose length is 84 bytes plus 50 per triangle counted at byte 80 is binary;
        ''' anything else is read as ASCII "vertex x y z" lines, three per facet.
        ''' </summary>
        Public Shared Function Load(stream As Stream) As StlFile
            Dim file As New StlFile()
            Dim data As Byte()
            Using ms As New MemoryStream()
                stream.CopyTo(ms)
                data = ms.ToArray()
            End Using

            If data.Length >= 84 AndAlso data.Length = 84 + 50L * BitConverter.ToUInt32(data, 80) Then
                For facet = 84 To data.Length - 50 Step 50
                    ' 12 bytes of normal, then three vertices of three Singles each.
                    Dim offset = facet
                    Dim v = Function(k As Integer) New StlVertex With {
                        .X = BitConverter.ToSingle(data, offset + 12 + 12 * k),
                        .Y = BitConverter.ToSingle(data, offset + 16 + 12 * k),
                        .Z = BitConverter.ToSingle(data, offset + 20 + 12 * k)}
                    file.Triangles.Add(New StlTriangle With {.Vertex1 = v(0), .Vertex2 = v(1), .Vertex3 = v(2)})
                Next
            Else
                Dim vertices As New List(Of StlVertex)
                For Each line In Encoding.ASCII.GetString(data).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    Dim parts = line.Trim().Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
                    If parts.Length = 4 AndAlso parts(0).ToLowerInvariant() = "vertex" Then
                        Dim n = parts.Skip(1).Select(Function(s) Double.Parse(s, NumberStyles.Float, CultureInfo.InvariantCulture)).ToArray()
                        vertices.Add(New StlVertex With {.X = n(0), .Y = n(1), .Z = n(2)})
                    End If
                Next
                For i = 0 To vertices.Count - 3 Step 3
                    file.Triangles.Add(New StlTriangle With {.Vertex1 = vertices(i), .Vertex2 = vertices(i + 1), .Vertex3 = vertices(i + 2)})
                Next
            End If
            Return file
        End Function
    End Class

End Namespace
