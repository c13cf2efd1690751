''' <summary>
''' Holds a profile's settings in memory on top of DocumentFile, which receives the file name. Each
''' private field has a get/set pair that stores or returns the value unchanged. No setter
''' validates, trims or converts its input, and none of the accessors reads or writes the file.
''' Until a setter runs, strings read Nothing, numbers read 0 and flags read False.
''' </summary>
Friend NotInheritable Class ProfileSettings
    Inherits DocumentFile

    Private _name2 As String
    Private _path As String
    Private _owner As String
    Private _source As String
    Private _target As String
    ''' <summary>
    ''' The Short fields (_rank, _depth, _mode) take -32768 to 32767, negatives included, with no
    ''' check on meaning.
    ''' </summary>
    Private _rank As Short
    Private _depth As Short
    Private _comment As String
    ''' <summary>
    ''' The Boolean fields are independent of one another; setting one never changes another.
    ''' </summary>
    Private _isEnabled As Boolean
    Private _isHidden As Boolean
    Private _tag As String
    Private _category As String
    Private _description As String
    Private _isLocked As Boolean
    ''' <summary>
    ''' Long, so it holds values beyond Integer's 2,147,483,647 limit.
    ''' </summary>
    Private _size As Long
    ''' <summary>
    ''' Stored as text only; no format is checked, and nothing here compares it with the file's
    ''' contents.
    ''' </summary>
    Private _checksum As String
    Private _version As String
    Private _culture As String
    Private _region As String
    ''' <summary>
    ''' Kept as a plain string in memory; the getter returns the same reference the setter was
    ''' given.
    ''' </summary>
    Private _token As String
    Private _mode As Short
    Private _isReadOnly As Boolean
    Private _alias As String
    Private _note As String

    ''' <summary>
    ''' fileName goes only to the base constructor; no field here is filled from it.
    ''' </summary>
    Public Sub New(ByVal fileName As String)
        MyBase.New(fileName)
    End Sub

    Public Function GetName2() As String
        Return Me._name2
    End Function
    ''' <summary>
    ''' Replaces the value outright; there is no change notification or dirty tracking, and the
    ''' other setters behave the same way.
    ''' </summary>
    Public Sub SetName2(ByVal value As String)
        Me._name2 = value
    End Sub

    Public Function GetPath() As String
        Return Me._path
    End Function
    Public Sub SetPath(ByVal value As String)
        Me._path = value
    End Sub

    Public Function GetOwner() As String
        Return Me._owner
    End Function
    Public Sub SetOwner(ByVal value As String)
        Me._owner = value
    End Sub

    Public Function GetSource() As String
        Return Me._source
    End Function
    Public Sub SetSource(ByVal value As String)
        Me._source = value
    End Sub

    Public Function GetTarget() As String
        Return Me._target
    End Function
    Public Sub SetTarget(ByVal value As String)
        Me._target = value
    End Sub

    Public Function GetRank() As Short
        Return Me._rank
    End Function
    Public Sub SetRank(ByVal value As Short)
        Me._rank = value
    End Sub

    Public Function GetDepth() As Short
        Return Me._depth
    End Function
    Public Sub SetDepth(ByVal value As Short)
        Me._depth = value
    End Sub

    Public Function GetComment() As String
        Return Me._comment
    End Function
    Public Sub SetComment(ByVal value As String)
        Me._comment = value
    End Sub

    Public Function GetIsEnabled() As Boolean
        Return Me._isEnabled
    End Function
    Public Sub SetIsEnabled(ByVal value As Boolean)
        Me._isEnabled = value
    End Sub

    Public Function GetIsHidden() As Boolean
        Return Me._isHidden
    End Function
    Public Sub SetIsHidden(ByVal value As Boolean)
        Me._isHidden = value
    End Sub

    Public Function GetTag() As String
        Return Me._tag
    End Function
    Public Sub SetTag(ByVal value As String)
        Me._tag = value
    End Sub

    Public Function GetCategory() As String
        Return Me._category
    End Function
    Public Sub SetCategory(ByVal value As String)
        Me._category = value
    End Sub

    Public Function GetDescription() As String
        Return Me._description
    End Function
    Public Sub SetDescription(ByVal value As String)
        Me._description = value
    End Sub

    Public Function GetIsLocked() As Boolean
        Return Me._isLocked
    End Function
    Public Sub SetIsLocked(ByVal value As Boolean)
        Me._isLocked = value
    End Sub

    Public Function GetSize() As Long
        Return Me._size
    End Function
    ''' <summary>
    ''' Accepts any Long, including negative values.
    ''' </summary>
    Public Sub SetSize(ByVal value As Long)
        Me._size = value
    End Sub

    Public Function GetChecksum() As String
        Return Me._checksum
    End Function
    Public Sub SetChecksum(ByVal value As String)
        Me._checksum = value
    End Sub

    Public Function GetVersion() As String
        Return Me._version
    End Function
    Public Sub SetVersion(ByVal value As String)
        Me._version = value
    End Sub

    Public Function GetCulture() As String
        Return Me._culture
    End Function
    Public Sub SetCulture(ByVal value As String)
        Me._culture = value
    End Sub

    Public Function GetRegion() As String
        Return Me._region
    End Function
    Public Sub SetRegion(ByVal value As String)
        Me._region = value
    End Sub

    Public Function GetToken() As String
        Return Me._token
    End Function
    Public Sub SetToken(ByVal value As String)
        Me._token = value
    End Sub

    Public Function GetMode() As Short
        Return Me._mode
    End Function
    Public Sub SetMode(ByVal value As Short)
        Me._mode = value
    End Sub

    Public Function GetIsReadOnly() As Boolean
        Return Me._isReadOnly
    End Function
    Public Sub SetIsReadOnly(ByVal value As Boolean)
        Me._isReadOnly = value
    End Sub

    Public Function GetAlias() As String
        Return Me._alias
    End Function
    Public Sub SetAlias(ByVal value As String)
        Me._alias = value
    End Sub

    Public Function GetNote() As String
        Return Me._note
    End Function
    Public Sub SetNote(ByVal value As String)
        Me._note = value
    End Sub
End Class
