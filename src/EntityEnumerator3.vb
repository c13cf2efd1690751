Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

''' <summary>
''' Walks the entities of a selection and opens each one through the selection context's transaction
''' when Current is read.
''' </summary>
Friend NotInheritable Class EntityEnumerator3
    Implements IEnumerator(Of Entity)
    Private _selectContext As SelectionEnumerator

    Private Shared ReadOnly s_selectedObjects As List(Of SelectedObject) = New List(Of SelectedObject)()
    ''' <summary>
    ''' This shared enumerator runs over a list that stays empty. It is used when there is no
    ''' selection or the selection's value is Nothing, so MoveNext returns False at once.
    ''' </summary>
    Private Shared ReadOnly s_emptyEnumerator As IEnumerator = s_selectedObjects.GetEnumerator()
    Private _enumerator As IEnumerator
    Sub New(selection As SelectionEnumerator)
        _selectContext = selection
        If (selection.GetSelection() Is Nothing) OrElse (selection.GetSelection().Value Is Nothing) Then
            _enumerator = s_emptyEnumerator
        Else
            _enumerator = selection.GetSelection().Value.GetEnumerator()
        End If

        ' When no mode is given, entities are opened for write.
        _OpenMode = OpenMode.ForWrite
    End Sub

    Sub New(selection As SelectionEnumerator, mode As OpenMode)
        _selectContext = selection

        If (selection.GetSelection() Is Nothing) OrElse (selection.GetSelection().Value Is Nothing) Then
            _enumerator = s_emptyEnumerator
        Else
            _enumerator = selection.GetSelection().Value.GetEnumerator()
        End If

        _OpenMode = mode

    End Sub

    Private _OpenMode As OpenMode
    ''' <summary>
    ''' 为0，以读方式打开；为1，锁定对象，准备写入。
    ''' </summary>
    Public Function GetOpenMode() As OpenMode
        Return _OpenMode
    End Function
    ''' <summary>
    ''' Changing the mode during enumeration affects only later reads of Current.
    ''' </summary>
    Public Sub SetOpenMode(mode As OpenMode)
        _OpenMode = mode
    End Sub
    Public ReadOnly Property Current As Entity Implements IEnumerator(Of Entity).Current
        Get
            ' Each read of Current opens the object again, using the current mode and the
            ' document's open-erased and locked-layer flags. A null or erased id gives Nothing, so
            ' callers must check for it.
            Dim oid As ObjectId = DirectCast(_enumerator.Current, SelectedObject).ObjectId
            If (Not oid.IsNull) AndAlso (Not oid.IsErased) Then
                _entity = CType(_selectContext.GetTransaction().GetObject(oid, GetOpenMode(), _selectContext.GetDocument().GetOpenErased(), _selectContext.GetDocument().GetOpenLockedLayers()), Entity)
                Return _entity
            End If

            Return Nothing
        End Get
    End Property

    Private _entity As Entity
    Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
        Get
            Return Current
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        Return _enumerator.MoveNext()
    End Function

    Public Sub Reset() Implements IEnumerator.Reset
        _enumerator.Reset()
    End Sub

    Private _disposedValue As Boolean

    Protected Sub ReleaseResources(disposing As Boolean)
        ' This only sets the disposed flag; nothing else is released here.
        _disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ReleaseResources(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
