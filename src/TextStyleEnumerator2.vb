' Walks the records of a TextStyleTable, acting as both enumerable and enumerator. Moving and
' resetting go to an inner TextStyleEnumerator built with this instance, and each record read
' through Current is handed to the inherited AddDisposable. GetEnumerator returns this same
' object, so every For Each over one instance shares one position.
Imports Autodesk.AutoCAD.DatabaseServices

Public NotInheritable Class TextStyleEnumerator2
    Inherits DisposableCollection
    Implements IEnumerator(Of TextStyleTableRecord), IEnumerable(Of TextStyleTableRecord)

    Private _session As DocumentAccess
    Private _textStyleTable As TextStyleTable
    Private _textStyleEnumerator As TextStyleEnumerator

    Public Sub New(session As DocumentAccess, table As TextStyleTable)
        _session = session
        _textStyleTable = table
        ' The fields are set before the inner enumerator is created with Me, so they are already
        ' there when it is constructed.
        _textStyleEnumerator = New TextStyleEnumerator(Me)
    End Sub

    Friend Function GetSession() As DocumentAccess
        Return _session
    End Function

    Public Function GetTransaction() As Transaction
        ' Reuses the session's open transaction or starts one.
        Return _session.GetOrStartTransaction()
    End Function

    Public Function GetDatabase() As Database
        Return _session.GetDatabase()
    End Function

    Public Function GetTextStyleTable() As TextStyleTable
        Return _textStyleTable
    End Function

    Public ReadOnly Property Current As TextStyleTableRecord Implements IEnumerator(Of TextStyleTableRecord).Current
        Get
            Dim record As TextStyleTableRecord = _textStyleEnumerator.Current
            ' Each read of Current registers the record with this collection, so records are
            ' disposed along with it rather than by the caller.
            AddDisposable(record)
            Return _textStyleEnumerator.Current
        End Get
    End Property

    Private ReadOnly Property IEnumerator_Current As Object Implements IEnumerator.Current
        Get
            Return Current
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        Return _textStyleEnumerator.MoveNext()
    End Function

    Public Sub Reset() Implements IEnumerator.Reset
        _textStyleEnumerator.Reset()
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of TextStyleTableRecord) Implements IEnumerable(Of TextStyleTableRecord).GetEnumerator
        ' Reset is not called here, so a second For Each carries on from where the last one
        ' stopped unless Reset is called first.
        Return Me
    End Function

    Private Function System_Collections_IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Me
    End Function
End Class
