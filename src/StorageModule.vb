Imports System.IO

Public Module StorageModule

    ''' <summary>
    ''' Reads and writes an INI file: [section] lines, then key=value lines. Names are compared
    ''' without regard to case.
    ''' </summary>
    Public Class IniFile
        Private ReadOnly path As String

        Public Sub New(path As String)
            Me.path = path
        End Sub

        ''' <summary>
        ''' The value of key in section, or defaultValue when the file, the section or the key is
        ''' missing.
        ''' </summary>
        Public Function Read(section As String, key As String, defaultValue As String) As String
            If Not File.Exists(path) Then Return defaultValue
            Dim current As String = ""
            For Each line In File.ReadAllLines(path)
                Dim t = line.Trim()
                If t.StartsWith("[") AndAlso t.EndsWith("]") Then
                    current = t.Substring(1, t.Length - 2)
                ElseIf String.Equals(current, section, StringComparison.OrdinalIgnoreCase) AndAlso t.Contains("=") Then
                    If String.Equals(t.Substring(0, t.IndexOf("="c)).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                        Return t.Substring(t.IndexOf("="c) + 1).Trim()
                    End If
                End If
            Next
            Return defaultValue
        End Function

        ''' <summary>
        ''' Sets key in section, adding the section or the key when missing; every other line of the
        ''' file is kept.
        ''' </summary>
        Public Sub Write(section As String, key As String, value As String)
            Dim lines = If(File.Exists(path), File.ReadAllLines(path).ToList(), New List(Of String))
            Dim current As String = ""
            Dim sectionEnd As Integer = -1
            For i = 0 To lines.Count - 1
                Dim t = lines(i).Trim()
                If t.StartsWith("[") AndAlso t.EndsWith("]") Then
                    current = t.Substring(1, t.Length - 2)
                ElseIf String.Equals(current, section, StringComparison.OrdinalIgnoreCase) AndAlso t.Contains("=") AndAlso
                       String.Equals(t.Substring(0, t.IndexOf("="c)).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    lines(i) = key & "=" & value
                    File.WriteAllLines(path, lines)
                    Return
                End If
                ' The key goes after the last non-blank line of its section.
                If String.Equals(current, section, StringComparison.OrdinalIgnoreCase) AndAlso t <> "" Then sectionEnd = i
            Next
            If sectionEnd = -1 Then
                lines.Add("[" & section & "]")
                sectionEnd = lines.Count - 1
            End If
            lines.Insert(sectionEnd + 1, key & "=" & value)
            File.WriteAllLines(path, lines)
        End Sub
    End Class

End Module
