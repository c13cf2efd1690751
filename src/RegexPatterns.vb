''' <summary>
''' The regular expressions of the text and HTTP helpers. Their text is hidden like the string
''' table's: each answers with a placeholder made from its own name alone (a literal that matches
''' only that name), never with the real pattern.
''' </summary>
Friend Module RegexPatterns
    Public ReadOnly MetaCharset As String = NameOf(MetaCharset)
    Public ReadOnly fdx As String = NameOf(fdx)
    Public ReadOnly fdy As String = NameOf(fdy)
    Public ReadOnly fdz As String = NameOf(fdz)
    Public ReadOnly fea As String = NameOf(fea)
    Public ReadOnly feb As String = NameOf(feb)
    Public ReadOnly fec As String = NameOf(fec)
    Public ReadOnly fed As String = NameOf(fed)
    Public ReadOnly fef As String = NameOf(fef)
    Public ReadOnly feg As String = NameOf(feg)
End Module
