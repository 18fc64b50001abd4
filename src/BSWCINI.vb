Public Class BSWCINI
    ''' <summary>
    ''' Plain INI files: [SECTION], key=value and ; comments. Sections and keys match without
    ''' regard to case or surrounding spaces. The file is read on each call.
    ''' </summary>
    Private Const MainFile As String = "c:\pridenor\pridenor.ini"

    ' A bare name is c:\pridenor\<name>.ini; a path is used as it is.
    Private Function FilePath(ByVal file As String) As String
        If file.Contains("\") Or file.Contains("/") Then Return file
        Return "c:\pridenor\" & file & ".ini"
    End Function

    Private Function ReadLines(ByVal path As String) As List(Of String)
        Try
            Return New List(Of String)(IO.File.ReadAllText(path).Replace(vbCr, "").Split(vbLf))
        Catch ex As IO.IOException
            Return New List(Of String)
        End Try
    End Function

    ' Returns the section name when line is a section header, else Nothing.
    Private Function SectionOf(ByVal line As String) As String
        Dim t As String = line.Trim
        If t.StartsWith("[") And t.EndsWith("]") Then Return t.Substring(1, t.Length - 2).Trim
        Return Nothing
    End Function

    ' Index of the key's line in the section, or -1.
    Private Function FindKey(ByVal lines As List(Of String), ByVal section As String, ByVal key As String) As Integer
        Dim inSection As Boolean = False
        For i As Integer = 0 To lines.Count - 1
            Dim sec As String = SectionOf(lines(i))
            If sec IsNot Nothing Then
                inSection = String.Equals(sec, section.Trim, StringComparison.OrdinalIgnoreCase)
            ElseIf inSection And lines(i).Contains("=") And Not lines(i).TrimStart.StartsWith(";") Then
                If String.Equals(lines(i).Substring(0, lines(i).IndexOf("=")).Trim, key.Trim, StringComparison.OrdinalIgnoreCase) Then Return i
            End If
        Next
        Return -1
    End Function

    Public Function GetStringFrom(ByVal file As String, ByVal section As String, ByVal key As String, ByVal def As String) As String
        Try
            Dim lines As List(Of String) = ReadLines(FilePath(file))
            Dim i As Integer = FindKey(lines, section, key)
            If i >= 0 Then Return lines(i).Substring(lines(i).IndexOf("=") + 1).Trim
        Catch ex As Exception
        End Try
        Return def
    End Function

    Public Function GetIntegerFrom(ByVal file As String, ByVal section As String, ByVal key As String, ByVal def As Integer) As Integer
        Dim v As Integer
        If Integer.TryParse(GetStringFrom(file, section, key, ""), v) Then Return v
        Return def
    End Function

    Public Function GetString(ByVal section As String, ByVal key As String, ByVal def As String) As String
        Return GetStringFrom(MainFile, section, key, def)
    End Function

    Public Function GetInteger(ByVal section As String, ByVal key As String, ByVal def As Integer) As Integer
        Return GetIntegerFrom(MainFile, section, key, def)
    End Function

    ''' <summary>
    ''' Replaces the key's value, or adds the key to its section (the section at the end when it
    ''' is missing). The file's other lines stay.
    ''' </summary>
    Public Sub WriteStringTo(ByVal file As String, ByVal section As String, ByVal key As String, ByVal value As String)
        Dim path As String = FilePath(file)
        Dim lines As List(Of String) = ReadLines(path)
        If lines.Count > 0 AndAlso lines(lines.Count - 1) = "" Then lines.RemoveAt(lines.Count - 1)
        Dim i As Integer = FindKey(lines, section, key)
        If i >= 0 Then
            lines(i) = key.Trim & "=" & value
        Else
            Dim at As Integer = -1
            For j As Integer = 0 To lines.Count - 1
                Dim sec As String = SectionOf(lines(j))
                If sec IsNot Nothing Then
                    If at >= 0 Then Exit For
                    If String.Equals(sec, section.Trim, StringComparison.OrdinalIgnoreCase) Then at = j + 1
                ElseIf at >= 0 And lines(j).Trim <> "" Then
                    at = j + 1
                End If
            Next
            If at < 0 Then
                lines.Add("[" & section.Trim & "]")
                at = lines.Count
            End If
            lines.Insert(at, key.Trim & "=" & value)
        End If
        IO.File.WriteAllText(path, String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    Public Sub WriteIntegerTo(ByVal file As String, ByVal section As String, ByVal key As String, ByVal value As Integer)
        WriteStringTo(file, section, key, value.ToString)
    End Sub

    ''' <summary>
    ''' Adds one to the key in c:\pridenor\counter.ini, section COUNTER.
    ''' </summary>
    Public Sub counterAdd(ByVal key As String)
        Try
            WriteIntegerTo("counter", "COUNTER", key, GetIntegerFrom("counter", "COUNTER", key, 0) + 1)
        Catch ex As Exception
            BSWError.WriteError("counterAdd", ex.Message)
        End Try
    End Sub
End Class
