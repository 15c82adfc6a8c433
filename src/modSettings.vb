''' <summary>
''' Loads one INI file into a case-insensitive map keyed "section|key" and answers lookups from it.
''' InitApplicationPrep must run first, because initializeConnectionObject reads the path it sets,
''' and each read replaces everything loaded before.
''' </summary>
Public Module modSettings
    Dim settingsFile As String
    Dim settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    'The product's own settings file, named after it, in the program's folder.
    Public Sub InitApplicationPrep(ByVal prdname As String)
        settingsFile = Path.Combine(AppContext.BaseDirectory, prdname & ".ini")
    End Sub

    'Reads the settings file: [SECTION] lines and KEY=value lines.
    Public Sub initializeConnectionObject(ByVal prdname As String)
        Dim section As String = ""
        settings.Clear()
        For Each line As String In File.ReadAllLines(settingsFile)
            line = line.Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                section = line.Substring(1, line.Length - 2)
            ElseIf line.Contains("=") Then
                ' Splitting only at the first = keeps values that contain = themselves, such as
                ' connection strings, whole.
                Dim pair As String() = line.Split("="c, 2)
                settings(section & "|" & pair(0).Trim()) = pair(1).Trim()
            End If
        Next
    End Sub

    Public Function getLocalData(ByVal key As String, ByVal section As String) As String
        ' A section and key pair that was not read from the file throws KeyNotFoundException.
        Return settings(section & "|" & key)
    End Function
End Module
