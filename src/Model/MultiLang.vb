' Extracts one language's text from a multi-language string made of "ll_CC@text" segments joined
' by semicolons. Pick rejects strings without a leading language header, then SplitSegments cuts
' the rest apart, honouring ";;" escapes. Pick indexes the segments by code and applies a
' preference order. Besides real codes, "??_??" acts as a catch-all segment and "##_##" suppresses
' the first-segment fallback.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Model

    Public Module MultiLang

        ''' <summary>
        ''' Picks a language segment from a string like "de_DE@LongText1;en_US@LongText5"
        ''' </summary>
        ''' <param name="s">the complete string: ll_CC@Text;ll_CC@Text;...</param>
        ''' <param name="lang">Language to look for</param>
        ''' <param name="fallback">accept other languages if the desired one is not present</param>
        ''' <returns>A single segment only</returns>
        Public Function Pick(s As String, lang As String, Optional fallback As Boolean = True) As String
            If String.IsNullOrEmpty(s) Then Return s
            Dim p = s.IndexOf("@"c)
            ' The regex below requires the first "@" at index 5, so this cheap check discards
            ' plain text before the regex runs.
            If p < 2 OrElse p > 6 Then Return s
            If Not Regex.IsMatch(s, "^[A-Za-z\?\#]{2}_[A-Za-z\?\#]{2}@") Then Return s

            Dim elements = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim first As String = Nothing
            For Each seg In SplitSegments(s)
                Dim idx = seg.IndexOf("@"c)
                If idx <= 0 Then Continue For
                Dim m = seg.Substring(0, idx)
                ' "@@" stands for a literal "@", and any "{{" or "}}" markers are stripped from
                ' the text.
                Dim v = seg.Substring(idx + 1).Replace("@@", "@")
                If v.Contains("{{") Then v = v.Replace("{{", "").Replace("}}", "")
                ' If a language occurs twice, its first segment wins; first keeps the very first
                ' segment's text for the last-resort fallback.
                If Not elements.ContainsKey(m) Then elements(m) = v
                If first Is Nothing Then first = v
            Next
            If elements.Count = 0 Then Return s

            If Not fallback Then
                Dim r As String = Nothing
                ' Without fallback only the exact language or the catch-all segment counts;
                ' anything else yields an empty string, never the input.
                If elements.TryGetValue(lang, r) OrElse elements.TryGetValue("??_??", r) Then Return r
                Return ""
            End If

            ' Preference order: the requested language, then en_US, de_DE and the catch-all. For
            ' example, Pick("de_DE@Motor;en_US@Engine", "fr_FR") returns "Engine".
            For Each key In {lang, "en_US", "de_DE", "??_??"}
                Dim r As String = Nothing
                If elements.TryGetValue(key, r) Then Return r
            Next
            ' A "##_##" segment means no foreign text should be shown, so an empty string is
            ' returned instead of the first segment.
            If elements.ContainsKey("##_##") Then Return ""
            Return first
        End Function

        Private Iterator Function SplitSegments(s As String) As IEnumerable(Of String)
            Dim cur As New StringBuilder()
            Dim i = 0
            Do While i < s.Length
                Dim ch = s(i)
                If ch = ";"c Then
                    ' A doubled semicolon is an escaped literal ";" inside the text and never
                    ' splits.
                    If i + 1 < s.Length AndAlso s(i + 1) = ";"c Then
                        cur.Append(";"c) : i += 2 : Continue Do
                    End If
                    ' A single ";" splits only at the end of the string or when the next six
                    ' characters look like a header ("xx_yy@"). Otherwise it stays in the text, so
                    ' "de_DE@a;b" keeps "a;b" together.
                    If i = s.Length - 1 OrElse (i + 6 < s.Length AndAlso s(i + 6) = "@"c AndAlso s(i + 3) = "_"c) Then
                        Yield cur.ToString() : cur.Clear() : i += 1 : Continue Do
                    End If
                End If
                cur.Append(ch) : i += 1
            Loop
            ' The final segment is yielded here because no semicolon follows it; a trailing ";"
            ' has already flushed it.
            If cur.Length > 0 Then Yield cur.ToString()
        End Function

    End Module
End Namespace
