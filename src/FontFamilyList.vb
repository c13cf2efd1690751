' Builds a collection of ControlSpec entries, one for each installed font family, with each
' family's name taken in a chosen locale. The constructors turn a culture name or LCID into a
' language id, and then LoadFonts fills the internal list. GetOrCreate keeps one shared list per
' LCID, so each locale's list is built only once per process. The ICollection members simply
' forward to the internal list.
Imports System.Globalization
Imports System.Drawing
Imports System.Drawing.Text

Friend NotInheritable Class FontFamilyList
    Implements ICollection(Of ControlSpec)
    ''' <summary>
    ''' 字库语种标识
    ''' </summary>
    Private _languageId As Int32
    ''' <summary>
    ''' Holds the entries in installed-family order, so each entry's index matches its position.
    ''' </summary>
    Private _items As List(Of ControlSpec) = New List(Of ControlSpec)()

    ''' <summary>
    ''' Keyed by LCID. Entries are never removed, so fonts installed later do not show up in a
    ''' cached list.
    ''' </summary>
    Private Shared _cache As New Dictionary(Of Int32, FontFamilyList)
    Public Sub New(ByVal pLanguage As String)
        Dim lcid = GetLocaleIdFromName(pLanguage)
        LoadFonts(lcid)
    End Sub

    Public Sub New(ByVal pLanguage As Int32)
        LoadFonts(pLanguage)
    End Sub

    Private Sub LoadFonts(ByVal pLanguage As Int32)
        ' Clearing first means a reload never keeps entries from an earlier language.
        _items.Clear()
        Dim installedFonts As New InstalledFontCollection
        With Me
            ._languageId = pLanguage
            Dim fontCount As Int32 = 0
            Dim faFamilies() As FontFamily = installedFonts.Families
            Dim afamily As FontFamily
            For Each afamily In faFamilies
                ' GetName returns the family name in the requested language.
                Dim fontName = afamily.GetName(._languageId)
                ' Each entry gets the localized name, a zero-based running index, the language id
                ' and two empty strings.
                Dim font As ControlSpec = New ControlSpec(fontName, fontCount, ._languageId, String.Empty, String.Empty)
                _items.Add(font)
                fontCount = fontCount + 1
            Next

        End With
        ' Disposed once the family names have been copied into entries.
        installedFonts.Dispose()
    End Sub

    Friend Shared Function GetLocaleIdFromName(ByVal pCulture As String) As Integer
        Dim lcid As Int32
        Try
            Dim culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo(pCulture)
            lcid = culture.LCID
        Catch ex As System.Globalization.CultureNotFoundException
            ' An unknown culture name reaches the caller as CultureNotFoundException.
            Throw ex
        End Try
        Return lcid
    End Function

    Friend Function GetLocaleId() As Int32
        Return _languageId
    End Function

    Friend Shared Function GetOrCreate(ByVal pLanguage As String) As FontFamilyList
        Dim lcid As Int32 = GetLocaleIdFromName(pLanguage)
        ' For example, "en-US" gives LCID 1033; the first call builds and stores the list, and
        ' later calls return the same instance.
        If _cache.ContainsKey(lcid) Then
            Return _cache(lcid)
        Else
            Dim fontsManager As New FontFamilyList(lcid)
            _cache.Add(lcid, fontsManager)
            Return fontsManager
        End If
    End Function

    Friend Sub Add(ByVal item As ControlSpec) Implements ICollection(Of ControlSpec).Add
        Me._items.Add(item)
    End Sub

    Friend Sub Clear() Implements ICollection(Of ControlSpec).Clear
        Me._items.Clear()
    End Sub

    Public Function Contains(ByVal item As ControlSpec) As Boolean Implements ICollection(Of ControlSpec).Contains
        Return Me._items.Contains(item)
    End Function

    Public Sub CopyTo(ByVal parray() As ControlSpec, ByVal arrayIndex As Int32) Implements ICollection(Of ControlSpec).CopyTo
        Me._items.CopyTo(parray, arrayIndex)
    End Sub

    ReadOnly Property Count() As Int32 Implements ICollection(Of ControlSpec).Count
        Get
            Return Me._items.Count
        End Get
    End Property

    ''' <summary>
    ''' Always False, so Add, Remove and Clear all change the list.
    ''' </summary>
    Private ReadOnly Property IsReadOnly() As Boolean Implements ICollection(Of ControlSpec).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Friend Function Remove(ByVal item As ControlSpec) As Boolean Implements ICollection(Of ControlSpec).Remove
        Return Me._items.Remove(item)
    End Function

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of ControlSpec) Implements System.Collections.Generic.IEnumerable(Of ControlSpec).GetEnumerator
        Return Me._items.GetEnumerator
    End Function

    Private Function GetNonGenericEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me._items.GetEnumerator

    End Function
End Class
