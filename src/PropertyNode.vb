''' <summary>
''' A node of a plotter configuration text: key=value attributes and named child blocks
''' ("name{" ... "}"). Enumerating a node gives its children.
''' </summary>
Friend Class PropertyNode
    Implements IEnumerable(Of PropertyNode)

    Private _name As String = String.Empty
    Private _parent As PropertyNode
    Private _context As DocumentFile
    Private _attributes As IDictionary(Of String, String) = New Dictionary(Of String, String)()
    Private _children As ICollection(Of PropertyNode) = New List(Of PropertyNode)()

    Public Sub New()
    End Sub

    ''' <summary>A node filled from the text of a block.</summary>
    Public Sub New(ByVal content As String)
        ConfigExtensions.ParseInto(Me, content)
    End Sub

    ''' <summary>A wrapper sharing the node's attributes and children.</summary>
    Protected Sub New(ByVal node As PropertyNode)
        _name = node.GetName()
        _parent = node.GetParent()
        _context = node.GetContext()
        _attributes = node.GetAttributes()
        _children = node.GetChildren()
    End Sub

    Public Function GetAttributes() As IDictionary(Of String, String)
        Return _attributes
    End Function

    Public Sub SetAttribute(ByVal key As String, ByVal value As String)
        _attributes(key) = value
    End Sub

    Public Function GetChildren() As ICollection(Of PropertyNode)
        Return _children
    End Function

    Public Function HasChildren() As Boolean
        Return _children.Count > 0
    End Function

    Public Function GetName() As String
        Return _name
    End Function

    Public Sub SetName(ByVal value As String)
        _name = value
    End Sub

    Public Function GetParent() As PropertyNode
        Return _parent
    End Function

    Public Sub SetParent(ByVal value As PropertyNode)
        _parent = value
    End Sub

    Public Function GetContext() As DocumentFile
        Return _context
    End Function

    Public Sub SetContext(ByVal value As DocumentFile)
        _context = value
    End Sub

    ''' <summary>The first child of that name (spaces around the parsed name ignored), or Nothing.</summary>
    Default Public ReadOnly Property Item(ByVal name As String) As PropertyNode
        Get
            Return _children.FirstOrDefault(Function(c) String.Equals(c.GetName().Trim(), name, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of PropertyNode) Implements IEnumerable(Of PropertyNode).GetEnumerator
        Return _children.GetEnumerator()
    End Function

    Private Function GetEnumeratorCore() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

''' <summary>An extra item of a ReportGroup: a node wrapper compared by name.</summary>
Friend Class ReportEntry
    Inherits PropertyNode

    Public Sub New(ByVal node As PropertyNode)
        MyBase.New(node)
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return GetName()
        End Get
    End Property

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As ReportEntry = TryCast(obj, ReportEntry)
        Return other IsNot Nothing AndAlso String.Equals(Name, other.Name)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return If(Name, String.Empty).GetHashCode()
    End Function
End Class

''' <summary>The 48-byte header text a plotter configuration file starts with.</summary>
Friend NotInheritable Class PrinterDescriptor
    Public Const HeaderLength As Integer = 48

    Private ReadOnly _text As String

    Public Sub New(ByVal header As String)
        _text = header
    End Sub

    Public Function GetText() As String
        Return _text
    End Function

    ''' <summary>The header as written back: platform default encoding, cut or zero-padded to 48 bytes.</summary>
    Public Function ToBytes() As Byte()
        Dim bytes As Byte() = System.Text.Encoding.[Default].GetBytes(If(_text, String.Empty))
        Array.Resize(bytes, HeaderLength)
        Return bytes
    End Function
End Class
