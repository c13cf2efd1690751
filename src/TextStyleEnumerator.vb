' Enumerates the text style records of an AutoCAD drawing. It walks the text style table's
' ObjectId enumerator and opens each record through the transaction supplied by the
' TextStyleEnumerator2 source. MoveNext and Reset only move the underlying id enumerator. The
' record is opened each time Current is read, using the chosen OpenMode and the session's
' open-erased and locked-layer flags. Dispose releases the id enumerator only.
Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' 字型容器的枚举器
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class TextStyleEnumerator
    Implements System.Collections.Generic.IEnumerator(Of TextStyleTableRecord)

    ''' <summary>
    ''' Acad实体所在的文档数据库
    ''' </summary>
    ''' <remarks></remarks>
    Private styles As TextStyleEnumerator2
    Private symbolEnumerator As SymbolTableEnumerator

    Public Sub New(ByVal styles As TextStyleEnumerator2)
        Me.styles = styles
        symbolEnumerator = styles.GetTextStyleTable().GetEnumerator()
        ' This constructor opens records for write. Use the other overload with OpenMode.ForRead
        ' for read-only iteration.
        Me.openModeValue = OpenMode.ForWrite
    End Sub

    Public Sub New(ByVal styles As TextStyleEnumerator2, ByVal mode As OpenMode)
        Me.styles = styles
        symbolEnumerator = styles.GetTextStyleTable().GetEnumerator()
        Me.openModeValue = mode
    End Sub

    Private openModeValue As OpenMode
    Public Function GetOpenMode() As OpenMode
        Return Me.openModeValue
    End Function

    Public Sub SetOpenMode(ByVal value As OpenMode)
        ' The new mode applies from the next read of Current onward, even in the middle of an
        ' iteration.
        Me.openModeValue = value
    End Sub

    Private currentRecord As TextStyleTableRecord
    Public ReadOnly Property Current() As TextStyleTableRecord Implements System.Collections.Generic.IEnumerator(Of TextStyleTableRecord).Current
        Get
            Dim id = symbolEnumerator.Current
            ' A null or erased id yields Nothing rather than a record. MoveNext still returns True
            ' for such an entry, so callers must check Current before using it.
            If Not id.IsNull AndAlso Not id.IsErased Then
                ' GetObject is called on every read, so reading Current twice opens the record
                ' twice through the transaction.
                currentRecord = DirectCast(styles.GetTransaction().GetObject(id, Me.openModeValue, styles.GetSession().GetOpenErased(), styles.GetSession().GetOpenLockedLayers()), TextStyleTableRecord)
                Return currentRecord
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private ReadOnly Property CurrentObject() As Object Implements System.Collections.IEnumerator.Current
        Get
            Return Current
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        ' Advancing opens nothing; the record is opened only when Current is read.
        Return symbolEnumerator.MoveNext()
    End Function

    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        symbolEnumerator.Reset()
    End Sub

    Private disposed As Boolean
    Protected Sub Dispose(ByVal disposing As Boolean)
        ' Releases the table's enumerator. Opened records stay with the transaction that opened them.
        symbolEnumerator.Dispose()
        disposed = True
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub
End Class
