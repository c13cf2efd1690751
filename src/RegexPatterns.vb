''' <summary>
''' The regular expressions of the text and HTTP helpers. Their text is hidden like the string
''' table's: each answers with a placeholder made from its own name alone (a literal that matches
''' only that name), never with the real pattern.
''' </summary>
Friend Module RegexPatterns
    Public ReadOnly MetaCharset As String = NameOf(MetaCharset)
    Public ReadOnly LayerEntry As String = NameOf(LayerEntry)
    Public ReadOnly LayerTag As String = NameOf(LayerTag)
    Public ReadOnly Markup1 As String = NameOf(Markup1)
    Public ReadOnly Markup2 As String = NameOf(Markup2)
    Public ReadOnly Markup3 As String = NameOf(Markup3)
    Public ReadOnly Markup4 As String = NameOf(Markup4)
    Public ReadOnly TrailingNoise As String = NameOf(TrailingNoise)
    Public ReadOnly FieldValue As String = NameOf(FieldValue)
    Public ReadOnly FirstGroup As String = NameOf(FirstGroup)
End Module
