Imports Autodesk.AutoCAD.DatabaseServices

Friend NotInheritable Class EntityEnumerator2
	Implements IEnumerator(Of Entity)

	Private _cache As EntityEnumerator
	Private _enumer As BlockTableRecordEnumerator
	Private _forWriteMode As OpenMode
	Private _currentEntity As Entity
	Private disposed As Boolean

	Public Sub New(Cache As EntityEnumerator)
		_cache = Cache
		_enumer = Cache.GetBlockRecord().GetEnumerator()
		_forWriteMode = OpenMode.ForWrite
	End Sub

	Public Sub New(Cache As EntityEnumerator, forWriteMode As OpenMode)
		_cache = Cache
		_enumer = Cache.GetBlockRecord().GetEnumerator()
		_forWriteMode = forWriteMode
	End Sub

	Public Function GetOpenMode() As OpenMode
		Return Me._forWriteMode
	End Function

	Public Sub SetOpenMode(mode As OpenMode)
		Me._forWriteMode = mode
	End Sub

	Public ReadOnly Property Current As Entity Implements IEnumerator(Of Entity).Current
		Get
			Dim id As ObjectId = _enumer.Current
			If Not id.IsNull AndAlso Not id.IsErased Then
				_currentEntity = DirectCast(_cache.GetTransaction().GetObject(id, GetOpenMode(), _cache.GetDocument().GetOpenErased(), _cache.GetDocument().GetOpenLockedLayers()), Entity)
				Return _currentEntity
			End If
			Return Nothing
		End Get
	End Property

	Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
		Get
			Return Current
		End Get
	End Property

	Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
		Return _enumer.MoveNext()
	End Function

	Public Sub Reset() Implements IEnumerator.Reset
		_enumer.Reset()
	End Sub

	Protected Sub Dispose2(disposing As Boolean)
		disposed = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose2(True)
		GC.SuppressFinalize(Me)
	End Sub
End Class
