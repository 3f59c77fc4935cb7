''' <summary>
''' An INI file held in memory: [SECTION] lines and key=value lines.
''' Section and key names match whatever their case, as INI files do on Windows.
''' </summary>
Public Class IniFile

    ''' <summary>
    ''' Section names map to key dictionaries, and both levels compare names with OrdinalIgnoreCase.
    ''' So "System" and "SYSTEM" share one entry, which keeps the case of the name that was added
    ''' first.
    ''' </summary>
    Private ReadOnly m_sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Unless bMerge is set, everything loaded or set before is dropped. Any key that comes before
    ''' the first [section] line goes into the section named "". A line with no "=" is skipped, and
    ''' so is a comment starting with ";".
    ''' </summary>
    Public Sub Load(ByVal sFileName As String, ByVal bMerge As Boolean)
        If Not bMerge Then m_sections.Clear()
        Dim sSection As String = ""
        For Each sLine As String In System.IO.File.ReadAllLines(sFileName)
            sLine = sLine.Trim()
            If sLine.StartsWith("[") AndAlso sLine.EndsWith("]") Then
                sSection = sLine.Substring(1, sLine.Length - 2).Trim()
            ElseIf sLine.Contains("=") AndAlso Not sLine.StartsWith(";") Then
                Dim iEquals As Integer = sLine.IndexOf("="c)
                ' The line splits at the first "=", so "a=b=c" gives key "a" and value "b=c". A
                ' key that repeats overwrites the earlier value through SetKeyValue.
                SetKeyValue(sSection, sLine.Substring(0, iEquals).Trim(), sLine.Substring(iEquals + 1).Trim())
            End If
        Next
    End Sub

    ''' <summary>
    ''' A missing section, a missing key and a value that is truly empty all give String.Empty.
    ''' </summary>
    Public Function GetKeyValue(ByVal sSection As String, ByVal sKey As String) As String
        Dim keys As Dictionary(Of String, String) = Nothing
        Dim sValue As String = Nothing
        If m_sections.TryGetValue(sSection, keys) AndAlso keys.TryGetValue(sKey, sValue) Then Return sValue
        Return String.Empty
    End Function

    Public Sub SetKeyValue(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        If Not m_sections.ContainsKey(sSection) Then
            m_sections.Add(sSection, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
        End If
        ' Assigning through the indexer adds the key or replaces its value. A key that is already
        ' there keeps its first spelling, so "Version" set over a loaded "version" is still saved
        ' as "version".
        m_sections(sSection)(sKey) = sValue
    End Sub

    Public Sub Save(ByVal sFileName As String)
        ' Passing False for append replaces the whole file. Sections and keys are written in
        ' dictionary order, each section followed by a blank line, and the "" section becomes
        ' "[]", which Load reads back as "".
        Using writer As New System.IO.StreamWriter(sFileName, False)
            For Each section As KeyValuePair(Of String, Dictionary(Of String, String)) In m_sections
                writer.WriteLine("[" & section.Key & "]")
                For Each pair As KeyValuePair(Of String, String) In section.Value
                    writer.WriteLine(pair.Key & "=" & pair.Value)
                Next
                writer.WriteLine()
            Next
        End Using
    End Sub

End Class
