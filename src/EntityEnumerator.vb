' Walks the entities of one block table record through an EntityEnumerator2. Every Entity read
' through Current, and every Layout opened here, is handed to the DisposableCollection base
' through AddDisposable. Transaction, database and open flags all come from the DocumentAccess
' session passed in. The class is its own enumerator: GetEnumerator returns Me, so every For Each
' over one instance shares a single position and needs Reset to start again.
Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' 图形区域(模型空间/图纸空间)
''' </summary>
Public NotInheritable Class EntityEnumerator
    Inherits DisposableCollection
    Implements IEnumerator(Of Entity)
    Implements IEnumerable(Of Entity)


    Private _session As DocumentAccess
    Private _space As BlockTableRecord
    Private _enumerator As EntityEnumerator2
    ''' <summary>
    ''' 构造函数
    ''' </summary>
    ''' <param name="session">操作数据库所需的包装类</param>
    Public Sub New(ByVal session As DocumentAccess, ByVal space As BlockTableRecord)
        Me._session = session
        Me._space = space
        ' _session must already be assigned here, because the inner enumerator takes the session's
        ' open mode along with this instance.
        _enumerator = New EntityEnumerator2(Me, _session.GetOpenMode())

    End Sub

    Friend Function GetDocument() As DocumentAccess
        Return _session
    End Function
    ''' <summary>
    ''' 数据库事务
    ''' </summary>
    Public Function GetTransaction() As Transaction
        Return _session.GetOrStartTransaction()
    End Function

    ''' <summary>
    ''' 绑定的数据库
    ''' </summary>
    Public Function GetDatabase() As Database
        Return _session.GetDatabase()
    End Function

    ''' <summary>
    ''' 空间对象
    ''' </summary>
    ''' <remarks>模型空间 或 布局空间</remarks>
    Public Function GetBlockRecord() As BlockTableRecord
        Return _space
    End Function


#Region "图层"

    ''' <summary>
    ''' 布局名
    ''' </summary>
    Public Function GetLayoutName() As String
        If GetBlockRecord.IsLayout Then
            ' The Layout is opened in the session's current transaction, using the session's open
            ' mode and its erased and locked-layer flags.
            Dim lay = DirectCast(GetTransaction.GetObject(GetBlockRecord.LayoutId, GetDocument.GetOpenMode(), GetDocument.GetOpenErased(), GetDocument.GetOpenLockedLayers()), Layout)
            Me.AddDisposable(lay)
            Return lay.LayoutName
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' 获取对象
    ''' </summary>
    Public ReadOnly Property Current As Entity Implements IEnumerator(Of Entity).Current
        Get
            ' Each read of Current registers the entity with this collection, tying its lifetime
            ' to this enumerator.
            Dim result = _enumerator.Current
            Me.AddDisposable(result)
            Return _enumerator.Current
        End Get
    End Property

    Private ReadOnly Property IEnumerator_Current As Object Implements IEnumerator.Current
        Get
            Return Current
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext

        Return _enumerator.MoveNext

    End Function

    Sub Reset() Implements IEnumerator.Reset
        _enumerator.Reset()

    End Sub

    Public Function GetEnumerator() As IEnumerator(Of Entity) Implements IEnumerable(Of Entity).GetEnumerator
        Return Me
    End Function

    Private Function GetNonGenericEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Me
    End Function

#End Region

    ''' <summary>
    ''' 获取范围的空间类型
    ''' </summary>
    Public Function GetLayoutType() As BlockFilter
        If GetBlockRecord.IsLayout Then
            ' This is a case-insensitive substring match on the record's name. Model space is
            ' checked before paper space, and a layout matching neither returns Nothing.
            If GetBlockRecord.Name.ToLower.Contains(BlockTableRecord.ModelSpace.ToLower) Then
                Return BlockFilter.Model
            ElseIf GetBlockRecord.Name.ToLower.Contains(BlockTableRecord.PaperSpace.ToLower) Then
                Return BlockFilter.Paper
            Else
                Return Nothing
            End If
        Else
            ' A record that is not a layout is Xref when it comes from an external reference and
            ' Normal otherwise.
            If GetBlockRecord.IsFromExternalReference Then
                Return BlockFilter.Xref
            Else
                Return BlockFilter.Normal
            End If
        End If
    End Function

End Class
