' Wraps one AutoCAD document behind a single lazily started transaction. Every getter opens
' database objects through that transaction, using the stored default open mode, erased flag and
' locked-layer flag unless a mode is passed. Opened records and the enumerator wrappers built
' around them are passed to AddDisposable, so they live as long as this instance. Callers create
' an instance, adjust the defaults if needed, fetch spaces, blocks, styles or objects, and then
' dispose it, which disposes the transaction. The drawing helpers only send temporary vectors to
' the editor and do not change the database.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Public NotInheritable Class DocumentAccess
    Inherits DisposableCollection

    Private m_Document As Document
    Private m_Transaction As Transaction
    ''' <summary>
    ''' Read-only by default; objects to be modified must be opened ForWrite, either through
    ''' SetOpenMode or through the overloads that take a mode.
    ''' </summary>
    Private m_OpenMode As OpenMode = OpenMode.ForRead
    Private m_OpenErased As Boolean
    Private m_OpenLockedLayers As Boolean
    Private m_Disposed As Boolean

    Public Shared ReadOnly BlockKeyPrimary As Object = "Layout"
    Public Shared ReadOnly BlockKeySecondary As Object = "Model"
    Public Shared ReadOnly BlockReferenceType As Type = GetType(BlockReference)

    ''' <summary>
    ''' CAD实例
    ''' </summary>
    Public Sub New(ByVal doc As Document)
        ' Defaults: erased objects are skipped and objects on locked layers are still opened. This
        ' matters when the mode is ForWrite.
        SetOpenErased(False)
        SetOpenLockedLayers(True)
        m_Document = doc
    End Sub

#Region "属性"
    Public Function GetDocument() As Document
        Return m_Document
    End Function

    Public Function GetDatabase() As Database
        Return GetDocument().Database
    End Function

    Public Function GetEditor() As Editor
        Return GetDocument().Editor
    End Function

    ''' <summary>
    ''' 事物
    ''' </summary>
    Public Function GetOrStartTransaction() As Transaction
        ' The transaction starts on first use and is then reused by every later call, so all
        ' objects this instance opens belong to the same transaction.
        If m_Transaction Is Nothing Then
            m_Transaction = GetDatabase().TransactionManager.StartTransaction
        End If

        Return m_Transaction
    End Function

    ''' <summary>
    ''' 默认开启模式,用于设置,必须与获取对象的模式一致
    ''' </summary>
    Public Function GetOpenMode() As OpenMode
        Return m_OpenMode
    End Function

    Public Sub SetOpenMode(ByVal value As OpenMode)
        m_OpenMode = value
    End Sub

    ''' <summary>
    ''' 默认打开时是否包括已删除对象
    ''' </summary>
    Public Function GetOpenErased() As Boolean
        Return m_OpenErased
    End Function

    Public Sub SetOpenErased(ByVal value As Boolean)
        m_OpenErased = value
    End Sub

    ''' <summary>
    ''' 默认开用写模式时是否开锁定
    ''' </summary>
    Public Function GetOpenLockedLayers() As Boolean
        Return m_OpenLockedLayers
    End Function

    Public Sub SetOpenLockedLayers(ByVal value As Boolean)
        m_OpenLockedLayers = value
    End Sub
#End Region

#Region "方法"
    ''' <summary>
    ''' 获取文件路径
    ''' </summary>
    Public Function GetFileName() As String
        If GetDatabase() IsNot Nothing Then
            Return GetDatabase().Filename
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' 获取文件所在目录
    ''' </summary>
    Public Function GetDirectoryPath() As String
        ' An unsaved drawing has an empty Filename; returning early keeps the empty path away from
        ' Path.GetDirectoryName.
        If GetFileName() = String.Empty Then Return String.Empty
        Return System.IO.Path.GetDirectoryName(GetFileName())
    End Function

    ''' <summary>
    ''' 获取打开状态下的模型空间
    ''' </summary>
    Public Function GetModelSpace() As EntityEnumerator
        ' Takes the first record that the model-space filter keeps from the block table.
        Return GetBlocks(GetOpenMode(), BlockFilter.LayoutModelSpace)(0)
    End Function

    ''' <summary>
    ''' 获取打开状态下的模型空间
    ''' </summary>
    Public Function GetModelSpace(ByVal mode As OpenMode) As EntityEnumerator
        Return GetBlocks(mode, BlockFilter.LayoutModelSpace)(0)
    End Function

    ''' <summary>
    ''' 获取布局集合
    ''' </summary>
    Public Function GetPaperSpaces() As List(Of EntityEnumerator)
        Return GetBlocks(GetOpenMode(), BlockFilter.LayoutPaperSpace)
    End Function

    ''' <summary>
    ''' 获取布局集合
    ''' </summary>
    Public Function GetPaperSpaces(ByVal mode As OpenMode) As List(Of EntityEnumerator)
        Return GetBlocks(mode, BlockFilter.LayoutPaperSpace)
    End Function

    ''' <summary>
    ''' 获取打开状态下的空间
    ''' </summary>
    Public Function GetCurrentSpace() As EntityEnumerator
        Return GetCurrentSpace(GetOpenMode())
    End Function

    ''' <summary>
    ''' 获取打开状态下的空间
    ''' </summary>
    Public Function GetCurrentSpace(ByVal mode As OpenMode) As EntityEnumerator
        ' CurrentSpaceId points at whichever space is active in the editor, model space or the
        ' current paper-space layout.
        Dim rec As BlockTableRecord = GetOrStartTransaction().GetObject(GetDatabase().CurrentSpaceId, mode, GetOpenErased(), GetOpenLockedLayers())
        AddDisposable(rec)
        Dim space As New EntityEnumerator(Me, rec)
        AddDisposable(space)
        Return space
    End Function

    Public Function GetBlocks(ByVal filter As BlockFilter) As List(Of EntityEnumerator)
        Return GetBlocks(GetOpenMode(), filter)
    End Function

    ''' <summary>
    ''' 获取块表记录,所包含的布局
    ''' </summary>
    Public Function GetBlocks(ByVal mode As OpenMode, ByVal filter As BlockFilter) As List(Of EntityEnumerator)
        Dim recList As New List(Of BlockTableRecord)
        ' The table itself is disposed when the Using block ends. The records opened inside it are
        ' kept through AddDisposable. Each record is opened with the same mode as the table, so
        ' ForWrite opens every record for write.
        Using table As BlockTable = GetOrStartTransaction().GetObject(GetDatabase().BlockTableId, mode, GetOpenErased(), GetOpenLockedLayers())
            For Each id As ObjectId In table
                Dim rec As BlockTableRecord = GetOrStartTransaction().GetObject(id, mode, GetOpenErased(), GetOpenLockedLayers())
                AddDisposable(rec)
                If filter = BlockFilter.Default Then  '任意块表记录，包括匿名块
                    recList.Add(rec)
                ElseIf rec.IsLayout Then    '布局
                    ' Layout names are compared case-insensitively with Contains rather than
                    ' equality. For example, with the paper-space flag set, a layout record named
                    ' "*Paper_Space0" lowercases to text containing "*paper_space" and is added
                    ' alongside "*Paper_Space".
                    If (filter And BlockFilter.LayoutModelSpace) <> 0 And rec.Name.ToLower.Contains(BlockTableRecord.ModelSpace.ToLower) Then
                        recList.Add(rec)
                    ElseIf (filter And BlockFilter.LayoutPaperSpace) <> 0 And rec.Name.ToLower.Contains(BlockTableRecord.PaperSpace.ToLower) Then
                        recList.Add(rec)
                    End If
                Else '块
                    ' For ordinary blocks, the first flag that matches decides. For example, with
                    ' only BlockExternal set, a block that is not an external reference fails all
                    ' three tests and is skipped. With BlockNested set, any block not taken by the
                    ' first two tests is added whatever its external-reference state.
                    If (filter And BlockFilter.BlockNoExternal) <> 0 And rec.IsFromExternalReference = False Then
                        recList.Add(rec)
                    ElseIf (filter And BlockFilter.BlockExternal) <> 0 And rec.IsFromExternalReference Then
                        recList.Add(rec)
                    ElseIf (filter And BlockFilter.BlockNested) <> 0 Then
                        recList.Add(rec)
                    End If
                End If
            Next
        End Using

        ' A wrapper is created for each kept record, in block-table order, and the whole list is
        ' registered at once.
        Dim list = recList.Select(Function(rec) New EntityEnumerator(Me, rec)).ToList
        AddDisposables(list)
        Return list
    End Function

    ''' <summary>
    ''' 获取块,由包装类负责回收
    ''' </summary>
    Public Function GetBlock(ByVal id As ObjectId) As EntityEnumerator
        Return GetBlock(GetOpenMode(), id)
    End Function

    ''' <summary>
    ''' 获取块,由包装类负责回收
    ''' </summary>
    Public Function GetBlock(ByVal mode As OpenMode, ByVal id As ObjectId) As EntityEnumerator
        Dim rec As BlockTableRecord = Nothing
        Try
            ' Any exception while opening or converting the object is caught, for example when the
            ' id is not a block table record. The method then returns Nothing instead of throwing,
            ' and nothing is registered.
            rec = GetOrStartTransaction().GetObject(id, mode, GetOpenErased(), GetOpenLockedLayers())
        Catch ex As Exception
        End Try
        If rec Is Nothing Then Return Nothing
        AddDisposable(rec)
        Dim cadRec As New EntityEnumerator(Me, rec)
        AddDisposable(cadRec)
        Return cadRec
    End Function

    ''' <summary>
    ''' 包装块表记录,由包装类负责回收
    ''' </summary>
    Public Function WrapBlock(ByVal rec As BlockTableRecord) As EntityEnumerator
        ' Takes a record that is already open. It is registered here exactly as GetBlock registers
        ' its own records.
        If rec Is Nothing Then Return Nothing
        AddDisposable(rec)
        Dim cadRec As New EntityEnumerator(Me, rec)
        AddDisposable(cadRec)
        Return cadRec
    End Function

    Public Function GetImpliedSelection() As SelectionEnumerator
        Dim selection As New SelectionEnumerator(Me)
        AddDisposable(selection)
        Return selection
    End Function

    ''' <summary>
    ''' 获取文本样列表
    ''' </summary>
    Public Function GetTextStyleTable(ByVal mode As OpenMode) As TextStyleEnumerator2
        Dim table As TextStyleTable = GetOrStartTransaction().GetObject(GetDatabase().TextStyleTableId, mode, GetOpenErased(), GetOpenLockedLayers())
        AddDisposable(table)
        Dim styles As New TextStyleEnumerator2(Me, table)
        AddDisposable(styles)
        Return styles
    End Function

    ''' <summary>
    ''' 获取文本样列表
    ''' </summary>
    Public Function GetTextStyleTable() As TextStyleEnumerator2
        Return GetTextStyleTable(GetOpenMode())
    End Function

    Public Shared Function FromActiveDocument() As DocumentAccess
        ' Binds to the document that is active when this is called; switching documents later does
        ' not change which document the instance uses.
        Return New DocumentAccess(AcApp.DocumentManager.MdiActiveDocument)
    End Function
#End Region

#Region "对象"
    Public Function GetObject(ByVal id As ObjectId) As Object
        ' Returns the raw opened object as Object; the caller must cast it to the expected type.
        Return GetOrStartTransaction().GetObject(id, GetOpenMode(), GetOpenErased(), GetOpenLockedLayers())
    End Function

    Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode) As Object
        Return GetOrStartTransaction().GetObject(id, mode, GetOpenErased(), GetOpenLockedLayers())
    End Function
#End Region

#Region "编辑器"
    ''' <summary>
    ''' 在临时图形中画包围盒线框
    ''' </summary>
    Public Sub DrawBoundingBox(ByVal extents As Extents3d, ByVal colorIndex As Integer)
        Dim lb = extents.MinPoint
        Dim rt = extents.MaxPoint
        ' rb and lt take their Z from MinPoint, while rt keeps MaxPoint's Z. For extents
        ' (0,0,0)-(10,5,3) the corners are (0,0,0), (10,0,0), (10,5,3) and (0,5,0).
        Dim rb As New Point3d(rt.X, lb.Y, lb.Z)
        Dim lt As New Point3d(lb.X, rt.Y, lb.Z)

        ' Draws the four sides and then both diagonals, so the box appears crossed. These vectors
        ' are highlighted screen graphics only and disappear on regeneration.
        GetEditor().DrawVector(lb, rb, colorIndex, True)
        GetEditor().DrawVector(rb, rt, colorIndex, True)
        GetEditor().DrawVector(rt, lt, colorIndex, True)
        GetEditor().DrawVector(lt, lb, colorIndex, True)
        GetEditor().DrawVector(lb, rt, colorIndex, True)
        GetEditor().DrawVector(rb, lt, colorIndex, True)
    End Sub

    ''' <summary>
    ''' 画线
    ''' </summary>
    Public Sub DrawLine(ByVal startPoint As Point3d, ByVal endPoint As Point3d, ByVal colorIndex As Integer)
        GetEditor().DrawVector(startPoint, endPoint, colorIndex, True)
    End Sub
#End Region

    Protected Overrides Sub DisposeCore(ByVal disposing As Boolean)
        ' The flag makes the transaction dispose only once. It is set even when disposing is
        ' False, and the base class is always called afterwards.
        If Not m_Disposed Then
            If disposing Then
                Try
                    If m_Transaction IsNot Nothing Then
                        ' Disposing a transaction that was never committed aborts it, so changes
                        ' are kept only if the caller commits the transaction from
                        ' GetOrStartTransaction first. Any exception here is swallowed so the base
                        ' cleanup still runs.
                        m_Transaction.Dispose()
                    End If
                Catch ex As Exception
                End Try
            End If
        End If
        m_Disposed = True
        MyBase.DisposeCore(disposing)
    End Sub

End Class
