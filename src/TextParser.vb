Imports System.Text.RegularExpressions

Friend NotInheritable Class TextParser

    ''' <summary>
    ''' Returns Nothing, not an empty list, when the pattern finds nothing in str. For each match,
    ''' group 1 becomes the name, group 2 the description and the whole match the key. An exception
    ''' while building one entry drops just that entry.
    ''' </summary>
    Friend Shared Function ParseEntries(str As String) As List(Of LayerInfo)
        Dim info As LayerInfo
        Dim entries As List(Of LayerInfo) = Nothing
        Dim tags As List(Of TextPair)
        Dim pattern As String = RegexPatterns.LayerEntry
        If Regex.IsMatch(str, pattern, RegexOptions.IgnoreCase) Then
            entries = New List(Of LayerInfo)
            For Each item As Match In Regex.Matches(str, pattern, RegexOptions.IgnoreCase)
                info = Nothing
                Try
                    info = New LayerInfo With {
                        .Name = item.Groups(1).Value,
                        .Description = item.Groups(2).Value,
                        .Key = item.Value,
                        .Parent = ILayerGroup.None
                    }
                    ' The first tag found in the description becomes the owner and marks the entry
                    ' as Owned; with no tag the parent stays None.
                    tags = ParseTags(info.Description)
                    If tags IsNot Nothing AndAlso tags.Count > 0 Then
                        info.Parent = ILayerGroup.Owned
                        info.Owner = tags(0)
                    End If
                Catch
                    info = Nothing
                End Try
                If info IsNot Nothing Then
                    entries.Add(info)
                End If
            Next
        End If

        Return entries
    End Function

    ''' <summary>
    ''' Like ParseEntries, this returns Nothing when nothing matches. Each pair takes group 1 as its
    ''' first text and the full match as its second.
    ''' </summary>
    Friend Shared Function ParseTags(str As String) As List(Of TextPair)
        Dim pair As TextPair
        Dim tags As List(Of TextPair) = Nothing
        Dim pattern As String = RegexPatterns.LayerTag
        If Regex.IsMatch(str, pattern, RegexOptions.IgnoreCase) Then
            tags = New List(Of TextPair)
            For Each item As Match In Regex.Matches(str, pattern, RegexOptions.IgnoreCase)
                pair = Nothing
                Try
                    Dim newPair As New TextPair()
                    newPair.SetFirstText(item.Groups(1).Value)
                    newPair.SetSecondText(item.Value)
                    pair = newPair
                Catch
                    pair = Nothing
                End Try
                If pair IsNot Nothing Then
                    tags.Add(pair)
                End If
            Next
        End If

        Return tags
    End Function

    Friend Shared Function StripMarkup(str As String) As String
        ' The four patterns run in sequence, each on the previous result, so a later pattern sees
        ' text that earlier ones have already stripped.
        str = Regex.Replace(str, RegexPatterns.Markup1, String.Empty, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        str = Regex.Replace(str, RegexPatterns.Markup2, String.Empty, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        str = Regex.Replace(str, RegexPatterns.Markup3, String.Empty, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        str = Regex.Replace(str, RegexPatterns.Markup4, String.Empty, RegexOptions.IgnoreCase Or RegexOptions.Compiled)

        Return str
    End Function

    Friend Shared Function StripTrailingNoise(str As String) As String
        Return Regex.Replace(str, RegexPatterns.TrailingNoise, String.Empty, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    End Function

    Friend Shared Function ExtractField(ByVal str As String, startText As String, endText As String) As String
        Dim mark As String = String.Format("", startText, RegexPatterns.FieldValue, endText)
        If Regex.IsMatch(str, mark, RegexOptions.IgnoreCase) Then
            Dim ma As Match = Regex.Match(str, mark, RegexOptions.IgnoreCase)
            If ma IsNot Nothing AndAlso ma.Groups.Count > 0 Then
                ' Gives the first match's group 1, trimmed, or an empty string when nothing
                ' matches.
                Return ma.Groups(1).Value.Trim()
            End If
        End If

        Return String.Empty
    End Function

    Friend Shared Function ExtractFirstGroup(text As String) As String
        ' Unlike the other helpers, this match is case-sensitive. It gives group 1 of the first
        ' match, trimmed, or an empty string.
        If Regex.IsMatch(text, RegexPatterns.FirstGroup) Then
            Return Regex.Match(text, RegexPatterns.FirstGroup).Groups(1).Value.Trim()
        End If
        Return String.Empty
    End Function
End Class
