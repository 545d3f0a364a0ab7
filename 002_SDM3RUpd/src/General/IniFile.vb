Namespace IniFileLibrary

''' <summary>
''' Plain ini file reader and writer: "[section]" lines and "key=value" lines, in the encoding given
''' to Init. Section and key names are matched without regard to case.
''' </summary>
Public Class IniFile
    Private m_FilePath As String
    Private m_Encoding As System.Text.Encoding

    ''' <summary>
    ''' The second argument is taken as callers pass it (Nothing) and not used.
    ''' </summary>
    Public Sub Init(ByVal filePath As String, ByVal reserved As Object, ByVal encoding As System.Text.Encoding)
        m_FilePath = filePath
        m_Encoding = encoding
    End Sub

    ''' <summary>
    ''' The key's value, or "" when the file, the section or the key is missing.
    ''' </summary>
    Public Function ReadString(ByVal section As String, ByVal key As String) As String
        Dim lines As System.Collections.Generic.List(Of String) = ReadLines()
        Dim idx As Integer = FindLine(lines, section, key)

        If idx < 0 Then
            Return ""
        End If
        Return lines(idx).Substring(lines(idx).IndexOf("="c) + 1).Trim()
    End Function

    ''' <summary>
    ''' Replaces the key's value, or adds the key (and its section); every other line is kept.
    ''' </summary>
    Public Sub WriteString(ByVal section As String, ByVal key As String, ByVal value As String)
        Dim lines As System.Collections.Generic.List(Of String) = ReadLines()
        Dim idx As Integer = FindLine(lines, section, key)

        If idx >= 0 Then
            lines(idx) = key & "=" & value
        Else
            idx = FindLine(lines, section, Nothing)
            If idx < 0 Then
                lines.Add("[" & section & "]")
                idx = lines.Count - 1
            End If
            lines.Insert(idx + 1, key & "=" & value)
        End If
        System.IO.File.WriteAllLines(m_FilePath, lines, m_Encoding)
    End Sub

    Private Function ReadLines() As System.Collections.Generic.List(Of String)
        Dim lines As New System.Collections.Generic.List(Of String)

        If System.IO.File.Exists(m_FilePath) Then
            lines.AddRange(System.IO.File.ReadAllLines(m_FilePath, m_Encoding))
        End If
        Return lines
    End Function

    ''' <summary>
    ''' Index of the key's line within the section, or -1. With key Nothing, the index of the
    ''' section's header line.
    ''' </summary>
    Private Function FindLine(ByVal lines As System.Collections.Generic.List(Of String), ByVal section As String, ByVal key As String) As Integer
        Dim inSection As Boolean = False
        Dim line As String
        Dim i As Integer

        For i = 0 To lines.Count - 1
            line = lines(i).Trim()
            If line.StartsWith("[") And line.EndsWith("]") Then
                inSection = String.Equals(line.Substring(1, line.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
                If inSection And key Is Nothing Then
                    Return i
                End If
            ElseIf inSection And key IsNot Nothing And line.IndexOf("="c) > 0 Then
                If String.Equals(line.Substring(0, line.IndexOf("="c)).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function

End Class

End Namespace
