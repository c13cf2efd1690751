' Enumerates the object ids of the block table record that the given EntityEnumerator supplies,
' and opens each one as an Entity through that enumerator's transaction whenever Current is read.
' The open mode defaults to ForWrite and can be changed between steps, which affects later reads.
' Null or erased ids yield Nothing instead of an entity.
Imports Autodesk.AutoCAD.DatabaseServices

Friend NotInheritable Class EntityEnumerator2
	Implements IEnumerator(Of Entity)

	Private _space As EntityEnumerator
	Private _enumer As BlockTableRecordEnumerator
	Private _openMode As OpenMode
	Private _currentEntity As Entity
	Private disposed As Boolean

	Public Sub New(space As EntityEnumerator)
		_space = space
		' The record's enumerator is fetched once here, and Reset rewinds this same enumerator.
		_enumer = space.GetBlockRecord().GetEnumerator()
		_openMode = OpenMode.ForWrite
	End Sub

	Public Sub New(space As EntityEnumerator, mode As OpenMode)
		_space = space
		_enumer = space.GetBlockRecord().GetEnumerator()
		_openMode = mode
	End Sub

	Public Function GetOpenMode() As OpenMode
		Return Me._openMode
	End Function

	Public Sub SetOpenMode(mode As OpenMode)
		Me._openMode = mode
	End Sub

	Public ReadOnly Property Current As Entity Implements IEnumerator(Of Entity).Current
		Get
			' Every read of Current calls GetObject again, so reading it twice in one step opens
			' the object twice under whatever mode is set at that moment.
			Dim id As ObjectId = _enumer.Current
			If Not id.IsNull AndAlso Not id.IsErased Then
				_currentEntity = DirectCast(_space.GetTransaction().GetObject(id, GetOpenMode(), _space.GetDocument().GetOpenErased(), _space.GetDocument().GetOpenLockedLayers()), Entity)
				Return _currentEntity
			End If
			' Callers must check each step for Nothing, because erased ids are skipped only here
			' and not in MoveNext.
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

	Protected Sub Dispose(disposing As Boolean)
		disposed = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
End Class
