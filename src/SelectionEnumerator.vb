' Walks the entities of the editor's implied selection. It delegates position to an
' EntityEnumerator3 and registers each entity it hands out with the inherited
' DisposableCollection. Because GetEnumerator returns Me, it acts as its own enumerator, and every
' loop over one instance shares a single position. Transaction and database come from the
' DocumentAccess passed in.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Public NotInheritable Class SelectionEnumerator
    Inherits DisposableCollection
    Implements IEnumerator(Of Entity), IEnumerable(Of Entity)

    Private _session As DocumentAccess
    Private _selection As PromptSelectionResult
    Private _entities As EntityEnumerator3

    Public Sub New(session As DocumentAccess)
        _session = session
        ' The implied selection is read once, at construction; later changes to the selection are
        ' not seen.
        _selection = session.GetEditor().SelectImplied()
        _entities = New EntityEnumerator3(Me)
    End Sub

    Friend Function GetDocument() As DocumentAccess
        Return _session
    End Function

    Public Function GetTransaction() As Transaction
        Return _session.GetOrStartTransaction()
    End Function

    Public Function GetDatabase() As Database
        Return _session.GetDatabase()
    End Function

    Public Function GetSelection() As PromptSelectionResult
        Return _selection
    End Function

    ''' <summary>
    ''' True when the prompt result or its selection set is missing, so callers can skip
    ''' enumeration.
    ''' </summary>
    Public Function IsSelectionEmpty() As Boolean
        Return _selection Is Nothing OrElse _selection.Value Is Nothing
    End Function

    Public ReadOnly Property Current As Entity Implements IEnumerator(Of Entity).Current
        Get
            Dim item As Entity = _entities.Current
            AddDisposable(item)
            Return _entities.Current
        End Get
    End Property

    ''' <summary>
    ''' The non-generic Current goes through the typed one, so entities read this way are registered
    ''' as well.
    ''' </summary>
    Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
        Get
            Return Current
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        Return _entities.MoveNext()
    End Function

    Public Sub Reset() Implements IEnumerator.Reset
        _entities.Reset()
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of Entity) Implements IEnumerable(Of Entity).GetEnumerator
        Return Me
    End Function

    Private Function GetEnumeratorObject() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Me
    End Function
End Class
