' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices namespace, part 1: object ids, the
' in-memory drawing database, transactions (nested; ended without Commit they restore what was
' opened), symbol tables and their records, dictionaries and extents.
Imports System.Collections
Imports System.Reflection
Imports Autodesk.AutoCAD.Geometry
Imports AcRx = Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    ''' <summary>Names one object of one database; Null names nothing.</summary>
    Public Structure ObjectId
        Private ReadOnly _database As Database
        Private ReadOnly _handle As Long

        Friend Sub New(ByVal database As Database, ByVal handle As Long)
            _database = database
            _handle = handle
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return _database Is Nothing
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return _database
            End Get
        End Property

        Friend ReadOnly Property Handle As Long
            Get
                Return _handle
            End Get
        End Property

        ''' <summary>True for an erased object and for one whose creation was undone.</summary>
        Public ReadOnly Property IsErased As Boolean
            Get
                If IsNull Then Return False
                Dim obj As DBObject = _database.Lookup(Me)
                Return obj Is Nothing OrElse obj.IsErased
            End Get
        End Property

        ''' <summary>Opens the object in the database's top transaction.</summary>
        Public Function GetObject(ByVal mode As OpenMode) As DBObject
            If IsNull Then Throw New AcRx.Exception(AcRx.ErrorStatus.NullObjectId)
            Dim top As Transaction = _database.TransactionManager.TopTransaction
            If top Is Nothing Then Throw New AcRx.Exception(AcRx.ErrorStatus.NotApplicable, "no active transaction")
            Return top.GetObject(Me, mode, False, False)
        End Function

        Public Overloads Function Equals(ByVal other As ObjectId) As Boolean
            Return _database Is other.Database AndAlso _handle = other.Handle
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso Equals(DirectCast(obj, ObjectId))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _handle.GetHashCode()
        End Function

        Public Shared Operator =(ByVal a As ObjectId, ByVal b As ObjectId) As Boolean
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(ByVal a As ObjectId, ByVal b As ObjectId) As Boolean
            Return Not a.Equals(b)
        End Operator

        Public Overrides Function ToString() As String
            Return "(" & _handle.ToString() & ")"
        End Function
    End Structure

    ''' <summary>Base of everything a database holds.</summary>
    Public MustInherit Class DBObject
        Implements IDisposable

        Private _database As Database
        Private _id As ObjectId
        Private _erased As Boolean
        Private _extensionDictionary As ObjectId

        Public ReadOnly Property Id As ObjectId
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return _database
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return _erased
            End Get
        End Property

        ''' <summary>
        ''' Nothing in this stub assigns the field, so this is always ObjectId.Null. In AutoCAD it
        ''' gives the id of the object's extension dictionary once one has been created.
        ''' </summary>
        Public ReadOnly Property ExtensionDictionary As ObjectId
            Get
                Return _extensionDictionary
            End Get
        End Property

        Friend Sub Attach(ByVal database As Database, ByVal id As ObjectId)
            _database = database
            _id = id
        End Sub

        Public Sub [Erase]()
            [Erase](True)
        End Sub

        Public Sub [Erase](ByVal erasing As Boolean)
            ' Only database membership is checked. No open mode is kept anywhere in this stub, so
            ' an object opened ForRead can be erased here, while AutoCAD throws eNotOpenForWrite
            ' for it.
            If _database Is Nothing Then Throw New AcRx.Exception(AcRx.ErrorStatus.NotApplicable, "object is not in a database")
            _erased = erasing
        End Sub

        ''' <summary>
        ''' Empty here. Because the stub records no open mode, an object opened ForRead is already
        ''' changeable. In AutoCAD this call switches a read-opened object to write, and changes
        ''' made without it fail.
        ''' </summary>
        Public Sub UpgradeOpen()
        End Sub

        ''' <summary>Objects stay in their database; closing them releases nothing here.</summary>
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>A copy of the state, lists and dictionaries copied too.</summary>
        Friend Function Snapshot() As DBObject
            Dim copy As DBObject = DirectCast(MemberwiseClone(), DBObject)
            For Each field As FieldInfo In StateFields(Me.GetType())
                Dim value As Object = field.GetValue(copy)
                If value IsNot Nothing AndAlso (TypeOf value Is IList OrElse TypeOf value Is IDictionary) AndAlso value.GetType().IsGenericType Then
                    field.SetValue(copy, Activator.CreateInstance(value.GetType(), value))
                End If
            Next
            Return copy
        End Function

        Friend Sub RestoreFrom(ByVal state As DBObject)
            For Each field As FieldInfo In StateFields(Me.GetType())
                field.SetValue(Me, field.GetValue(state))
            Next
        End Sub

        Private Shared Iterator Function StateFields(ByVal t As Type) As IEnumerable(Of FieldInfo)
            While t IsNot Nothing AndAlso t IsNot GetType(Object)
                For Each field As FieldInfo In t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    Yield field
                Next
                t = t.BaseType
            End While
        End Function
    End Class

    ''' <summary>A drawing held in memory; its objects are found by ObjectId.</summary>
    Public NotInheritable Class Database
        Implements IDisposable

        Private ReadOnly _objects As New Dictionary(Of Long, DBObject)
        Private _nextHandle As Long = 1
        Private ReadOnly _transactionManager As TransactionManager
        Private _filename As String = String.Empty
        Private _blockTableId As ObjectId
        Private _layerTableId As ObjectId
        Private _textStyleTableId As ObjectId
        Private _modelSpaceId As ObjectId
        Private _paperSpaceId As ObjectId
        Private _tileMode As Boolean = True

        ''' <summary>
        ''' noDocument is ignored. The block, layer and text style tables are made even when
        ''' buildDefaultDrawing is False. Those are the only tables made: AutoCAD's database also
        ''' holds further tables and dictionaries, such as linetypes, dimension styles and the named
        ''' objects dictionary.
        ''' </summary>
        Public Sub New(ByVal buildDefaultDrawing As Boolean, ByVal noDocument As Boolean)
            _transactionManager = New TransactionManager()
            Dim blocks As New BlockTable()
            _blockTableId = AddObject(blocks)
            Dim layers As New LayerTable()
            _layerTableId = AddObject(layers)
            Dim styles As New TextStyleTable()
            _textStyleTableId = AddObject(styles)
            If buildDefaultDrawing Then
                layers.AddRecord(New LayerTableRecord() With {.Name = "0"})
                styles.AddRecord(New TextStyleTableRecord() With {.Name = "Standard", .FileName = "txt"})
                _modelSpaceId = AddLayout(blocks, BlockTableRecord.ModelSpace, "Model", 0)
                _paperSpaceId = AddLayout(blocks, BlockTableRecord.PaperSpace, "Layout1", 1)
            End If
        End Sub

        Private Function AddLayout(ByVal blocks As BlockTable, ByVal recordName As String, ByVal layoutName As String, ByVal tabOrder As Integer) As ObjectId
            Dim record As New BlockTableRecord() With {.Name = recordName}
            Dim recordId As ObjectId = blocks.AddRecord(record)
            Dim lay As New Layout(tabOrder = 0) With {.LayoutName = layoutName, .TabOrder = tabOrder}
            lay.SetBlockTableRecordId(recordId)
            record.SetLayoutId(AddObject(lay))
            Return recordId
        End Function

        Friend Function AddObject(ByVal obj As DBObject) As ObjectId
            If obj.Database IsNot Nothing Then Throw New AcRx.Exception(AcRx.ErrorStatus.NotApplicable, "object is already in a database")
            Dim id As New ObjectId(Me, _nextHandle)
            _nextHandle += 1
            _objects.Add(id.Handle, obj)
            obj.Attach(Me, id)
            Dim top As Transaction = _transactionManager.TopTransaction
            If top IsNot Nothing Then top.TrackCreated(obj)
            Return id
        End Function

        Friend Sub RemoveObject(ByVal obj As DBObject)
            _objects.Remove(obj.Id.Handle)
        End Sub

        Friend Function Lookup(ByVal id As ObjectId) As DBObject
            Dim obj As DBObject = Nothing
            If id.Database Is Me Then _objects.TryGetValue(id.Handle, obj)
            Return obj
        End Function

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return _transactionManager
            End Get
        End Property

        Public ReadOnly Property Filename As String
            Get
                Return _filename
            End Get
        End Property

        Friend Sub SetFilename(ByVal value As String)
            _filename = value
        End Sub

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return _blockTableId
            End Get
        End Property

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return _layerTableId
            End Get
        End Property

        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return _textStyleTableId
            End Get
        End Property

        ''' <summary>Model space while TileMode is on, else the current layout's paper space.</summary>
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                Return If(_tileMode, _modelSpaceId, _paperSpaceId)
            End Get
        End Property

        Public Property TileMode As Boolean
            Get
                Return _tileMode
            End Get
            Set(ByVal value As Boolean)
                _tileMode = value
            End Set
        End Property

        Friend Sub SetCurrentPaperSpace(ByVal recordId As ObjectId)
            _paperSpaceId = recordId
        End Sub

        ''' <summary>
        ''' Computed afresh on each read from the visible entities of model space. AutoCAD instead
        ''' returns the value stored in the drawing header, which can lag behind the geometry until
        ''' Database.UpdateExt refreshes it.
        ''' </summary>
        Public ReadOnly Property Extmin As Point3d
            Get
                Return SpaceExtents(_modelSpaceId, True)
            End Get
        End Property

        Public ReadOnly Property Extmax As Point3d
            Get
                Return SpaceExtents(_modelSpaceId, False)
            End Get
        End Property

        Public ReadOnly Property Pextmin As Point3d
            Get
                Return SpaceExtents(_paperSpaceId, True)
            End Get
        End Property

        Public ReadOnly Property Pextmax As Point3d
            Get
                Return SpaceExtents(_paperSpaceId, False)
            End Get
        End Property

        ''' <summary>Extents of what a space holds; an empty space gives 1E20 / -1E20 as AutoCAD does.</summary>
        Private Function SpaceExtents(ByVal spaceId As ObjectId, ByVal min As Boolean) As Point3d
            Dim record As BlockTableRecord = TryCast(Lookup(spaceId), BlockTableRecord)
            Dim box As Extents3d? = If(record Is Nothing, Nothing, record.ContentExtents(Matrix3d.Identity))
            If box Is Nothing Then Return If(min, New Point3d(1.0E+20, 1.0E+20, 1.0E+20), New Point3d(-1.0E+20, -1.0E+20, -1.0E+20))
            Return If(min, box.Value.MinPoint, box.Value.MaxPoint)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public NotInheritable Class TransactionManager
        Private ReadOnly _active As New List(Of Transaction)

        Friend Sub New()
        End Sub

        ''' <summary>Starts a transaction; one started while another runs is nested inside it.</summary>
        Public Function StartTransaction() As Transaction
            Dim tr As New Transaction(Me)
            _active.Add(tr)
            Return tr
        End Function

        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return If(_active.Count = 0, Nothing, _active(_active.Count - 1))
            End Get
        End Property

        Friend Function Outer(ByVal tr As Transaction) As Transaction
            Dim index As Integer = _active.IndexOf(tr)
            Return If(index > 0, _active(index - 1), Nothing)
        End Function

        Friend Sub Ended(ByVal tr As Transaction)
            _active.Remove(tr)
        End Sub
    End Class

    ''' <summary>
    ''' Keeps the state every object had when first opened in it. Commit hands that state to the
    ''' enclosing transaction (or forgets it at the top); Abort, or Dispose without Commit, puts it
    ''' back and removes the objects created inside.
    ''' </summary>
    Public NotInheritable Class Transaction
        Implements IDisposable

        Private ReadOnly _manager As TransactionManager
        Private ReadOnly _saved As New Dictionary(Of DBObject, DBObject)
        Private ReadOnly _created As New List(Of DBObject)
        Private _ended As Boolean

        Friend Sub New(ByVal manager As TransactionManager)
            _manager = manager
        End Sub

        Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode) As DBObject
            Return GetObject(id, mode, False, False)
        End Function

        Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode, ByVal openErased As Boolean) As DBObject
            Return GetObject(id, mode, openErased, False)
        End Function

        ''' <summary>Returns the object itself, of its exact class; an erased one only when openErased.</summary>
        Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode, ByVal openErased As Boolean, ByVal forceOpenOnLockedLayer As Boolean) As DBObject
            ' The mode and forceOpenOnLockedLayer arguments are ignored, so any object opens
            ' ForWrite here. In AutoCAD, opening an entity on a locked layer ForWrite fails unless
            ' forceOpenOnLockedLayer is True.
            If id.IsNull Then Throw New AcRx.Exception(AcRx.ErrorStatus.NullObjectId)
            Dim obj As DBObject = id.Database.Lookup(id)
            If obj Is Nothing Then Throw New AcRx.Exception(AcRx.ErrorStatus.WasErased)
            If obj.IsErased AndAlso Not openErased Then Throw New AcRx.Exception(AcRx.ErrorStatus.WasErased)
            Track(obj)
            Return obj
        End Function

        Friend Sub Track(ByVal obj As DBObject)
            If Not _saved.ContainsKey(obj) AndAlso Not _created.Contains(obj) Then _saved.Add(obj, obj.Snapshot())
        End Sub

        Friend Sub TrackCreated(ByVal obj As DBObject)
            If Not _created.Contains(obj) Then _created.Add(obj)
        End Sub

        Public Sub AddNewlyCreatedDBObject(ByVal obj As DBObject, ByVal add As Boolean)
            If add AndAlso obj.Database IsNot Nothing Then TrackCreated(obj)
        End Sub

        Public Sub Commit()
            If _ended Then Return
            Dim parent As Transaction = _manager.Outer(Me)
            If parent IsNot Nothing Then
                For Each pair In _saved
                    If Not parent._saved.ContainsKey(pair.Key) AndAlso Not parent._created.Contains(pair.Key) Then parent._saved.Add(pair.Key, pair.Value)
                Next
                For Each obj As DBObject In _created
                    parent.TrackCreated(obj)
                Next
            End If
            Finish()
        End Sub

        Public Sub Abort()
            If _ended Then Return
            For Each pair In _saved
                pair.Key.RestoreFrom(pair.Value)
            Next
            For Each obj As DBObject In _created
                obj.Database.RemoveObject(obj)
            Next
            Finish()
        End Sub

        Private Sub Finish()
            _ended = True
            _saved.Clear()
            _created.Clear()
            _manager.Ended(Me)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Abort()
        End Sub
    End Class

    Public Structure Extents3d
        Private _min As Point3d
        Private _max As Point3d

        Public Sub New(ByVal min As Point3d, ByVal max As Point3d)
            _min = min
            _max = max
        End Sub

        Public ReadOnly Property MinPoint As Point3d
            Get
                Return _min
            End Get
        End Property

        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return _max
            End Get
        End Property

        ''' <summary>Grows the box to hold the point.</summary>
        Public Sub AddPoint(ByVal p As Point3d)
            _min = New Point3d(Math.Min(_min.X, p.X), Math.Min(_min.Y, p.Y), Math.Min(_min.Z, p.Z))
            _max = New Point3d(Math.Max(_max.X, p.X), Math.Max(_max.Y, p.Y), Math.Max(_max.Z, p.Z))
        End Sub

        Public Sub AddExtents(ByVal other As Extents3d)
            AddPoint(other.MinPoint)
            AddPoint(other.MaxPoint)
        End Sub

        ''' <summary>Transforms this box in place: the box of its eight transformed corners.</summary>
        Public Sub TransformBy(ByVal m As Matrix3d)
            Dim corners As New List(Of Point3d)
            For Each x As Double In {_min.X, _max.X}
                For Each y As Double In {_min.Y, _max.Y}
                    For Each z As Double In {_min.Z, _max.Z}
                        corners.Add(New Point3d(x, y, z).TransformBy(m))
                    Next
                Next
            Next
            _min = corners(0)
            _max = corners(0)
            For Each p As Point3d In corners
                AddPoint(p)
            Next
        End Sub

        Public Shared Operator =(ByVal a As Extents3d, ByVal b As Extents3d) As Boolean
            Return a.MinPoint = b.MinPoint AndAlso a.MaxPoint = b.MaxPoint
        End Operator

        Public Shared Operator <>(ByVal a As Extents3d, ByVal b As Extents3d) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is Extents3d AndAlso Me = DirectCast(obj, Extents3d)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _min.GetHashCode() Xor _max.GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return "(" & _min.ToString() & "," & _max.ToString() & ")"
        End Function
    End Structure

    Public Structure Extents2d
        Private ReadOnly _min As Point2d
        Private ReadOnly _max As Point2d

        Public Sub New(ByVal min As Point2d, ByVal max As Point2d)
            _min = min
            _max = max
        End Sub

        Public ReadOnly Property MinPoint As Point2d
            Get
                Return _min
            End Get
        End Property

        Public ReadOnly Property MaxPoint As Point2d
            Get
                Return _max
            End Get
        End Property
    End Structure

    Public NotInheritable Class DBObjectCollection
        Implements IEnumerable, IDisposable

        Private ReadOnly _items As New List(Of DBObject)

        Public Function Add(ByVal value As DBObject) As Integer
            _items.Add(value)
            Return _items.Count - 1
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Name-to-object dictionary (extension dictionaries and the like).</summary>
    Public Class DBDictionary
        Inherits DBObject

        Private ReadOnly _entries As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)

        Public Function GetAt(ByVal entryName As String) As ObjectId
            Dim id As ObjectId = ObjectId.Null
            If Not _entries.TryGetValue(entryName, id) Then Throw New AcRx.Exception(AcRx.ErrorStatus.KeyNotFound, entryName)
            Return id
        End Function
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject

        Private _name As String = String.Empty

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property
    End Class

    ''' <summary>Walks a list of ids, a symbol table's records or a block's entities (erased ones skipped).</summary>
    Public Class SymbolTableEnumerator
        Implements IEnumerator(Of ObjectId)

        Private ReadOnly _ids As List(Of ObjectId)
        Private _index As Integer = -1

        Friend Sub New(ByVal ids As IEnumerable(Of ObjectId))
            _ids = ids.Where(Function(id) Not id.IsErased).ToList()
        End Sub

        Public ReadOnly Property Current As ObjectId Implements IEnumerator(Of ObjectId).Current
            Get
                Return _ids(_index)
            End Get
        End Property

        Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            _index += 1
            Return _index < _ids.Count
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            _index = -1
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A table of named records, names matched without regard to case.</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable

        Private ReadOnly _ids As New List(Of ObjectId)

        ''' <summary>
        ''' Erased records are passed over, so Has and the indexer never return an erased record.
        ''' AutoCAD's Has and indexer can still find an erased record of that name, so callers there
        ''' check IsErased themselves.
        ''' </summary>
        Private Function Find(ByVal name As String) As ObjectId
            For Each id As ObjectId In _ids
                Dim rec As SymbolTableRecord = TryCast(Database.Lookup(id), SymbolTableRecord)
                If rec IsNot Nothing AndAlso Not rec.IsErased AndAlso String.Equals(rec.Name, name, StringComparison.OrdinalIgnoreCase) Then Return id
            Next
            Return ObjectId.Null
        End Function

        Public Function Has(ByVal key As String) As Boolean
            Return Not Find(key).IsNull
        End Function

        Default Public ReadOnly Property Item(ByVal key As String) As ObjectId
            Get
                Dim id As ObjectId = Find(key)
                If id.IsNull Then Throw New AcRx.Exception(AcRx.ErrorStatus.KeyNotFound, key)
                Return id
            End Get
        End Property

        Public Function Add(ByVal value As SymbolTableRecord) As ObjectId
            If String.IsNullOrEmpty(value.Name) Then Throw New AcRx.Exception(AcRx.ErrorStatus.InvalidInput, "a record needs a name")
            If Has(value.Name) Then Throw New AcRx.Exception(AcRx.ErrorStatus.DuplicateKey, value.Name)
            Return AddRecord(value)
        End Function

        Friend Function AddRecord(ByVal value As SymbolTableRecord) As ObjectId
            Dim id As ObjectId = Database.AddObject(value)
            _ids.Add(id)
            Return id
        End Function

        Public Function GetEnumerator() As SymbolTableEnumerator
            Return New SymbolTableEnumerator(_ids)
        End Function

        Private Function GetEnumeratorCore() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public NotInheritable Class BlockTable
        Inherits SymbolTable
    End Class

    Public NotInheritable Class LayerTable
        Inherits SymbolTable
    End Class

    Public NotInheritable Class TextStyleTable
        Inherits SymbolTable
    End Class

    Public NotInheritable Class LayerTableRecord
        Inherits SymbolTableRecord

        Private _isPlottable As Boolean = True
        Private _isOff As Boolean
        Private _isFrozen As Boolean
        Private _color As Colors.Color = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 7)

        Public Property IsPlottable As Boolean
            Get
                Return _isPlottable
            End Get
            Set(ByVal value As Boolean)
                _isPlottable = value
            End Set
        End Property

        Public Property IsOff As Boolean
            Get
                Return _isOff
            End Get
            Set(ByVal value As Boolean)
                _isOff = value
            End Set
        End Property

        Public Property IsFrozen As Boolean
            Get
                Return _isFrozen
            End Get
            Set(ByVal value As Boolean)
                _isFrozen = value
            End Set
        End Property

        Public Property Color As Colors.Color
            Get
                Return _color
            End Get
            Set(ByVal value As Colors.Color)
                _color = value
            End Set
        End Property
    End Class

    Public NotInheritable Class TextStyleTableRecord
        Inherits SymbolTableRecord

        Private _fileName As String = String.Empty
        Private _bigFontFileName As String = String.Empty
        Private _font As New GraphicsInterface.FontDescriptor(String.Empty, False, False, 0, 0)

        Public Property FileName As String
            Get
                Return _fileName
            End Get
            Set(ByVal value As String)
                _fileName = value
            End Set
        End Property

        Public Property BigFontFileName As String
            Get
                Return _bigFontFileName
            End Get
            Set(ByVal value As String)
                _bigFontFileName = value
            End Set
        End Property

        Public Property Font As GraphicsInterface.FontDescriptor
            Get
                Return _font
            End Get
            Set(ByVal value As GraphicsInterface.FontDescriptor)
                _font = value
            End Set
        End Property
    End Class

    ''' <summary>The walk over a block's entity ids.</summary>
    Public NotInheritable Class BlockTableRecordEnumerator
        Inherits SymbolTableEnumerator

        Friend Sub New(ByVal ids As IEnumerable(Of ObjectId))
            MyBase.New(ids)
        End Sub
    End Class

    ''' <summary>A block: model space, a layout's paper space or a named block.</summary>
    Public NotInheritable Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable

        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"

        Private ReadOnly _entities As New List(Of ObjectId)
        Private _layoutId As ObjectId
        Private _isFromExternalReference As Boolean

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Not _layoutId.IsNull
            End Get
        End Property

        Public ReadOnly Property LayoutId As ObjectId
            Get
                Return _layoutId
            End Get
        End Property

        Friend Sub SetLayoutId(ByVal value As ObjectId)
            _layoutId = value
        End Sub

        ''' <summary>
        ''' Nothing in this stub sets the field, so this is always False. In AutoCAD it is True for
        ''' a block that comes from an attached external reference.
        ''' </summary>
        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return _isFromExternalReference
            End Get
        End Property

        Public Function AppendEntity(ByVal entity As Entity) As ObjectId
            If Database Is Nothing Then Throw New AcRx.Exception(AcRx.ErrorStatus.NotApplicable, "block is not in a database")
            Dim id As ObjectId = Database.AddObject(entity)
            _entities.Add(id)
            Return id
        End Function

        Public Function GetEnumerator() As BlockTableRecordEnumerator
            Return New BlockTableRecordEnumerator(_entities)
        End Function

        Private Function GetEnumeratorCore() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        ''' <summary>Visible entities that have extents, each transformed; Nothing when none has.</summary>
        Friend Function ContentExtents(ByVal transform As Geometry.Matrix3d) As Extents3d?
            Dim result As Extents3d? = Nothing
            For Each id As ObjectId In _entities
                Dim ent As Entity = TryCast(Database.Lookup(id), Entity)
                If ent Is Nothing OrElse ent.IsErased OrElse Not ent.Visible Then Continue For
                Dim box As Extents3d
                Try
                    box = ent.GeometricExtents
                Catch ex As AcRx.Exception
                    Continue For
                End Try
                box.TransformBy(transform)
                If result Is Nothing Then
                    result = box
                Else
                    Dim grown As Extents3d = result.Value
                    grown.AddExtents(box)
                    result = grown
                End If
            Next
            Return result
        End Function

        Friend Function EntityIds() As List(Of ObjectId)
            Return _entities.Where(Function(id) Not id.IsErased).ToList()
        End Function
    End Class

    Namespace Filters
        Public NotInheritable Class SpatialFilterDefinition
            Private _enabled As Boolean

            Public Property Enabled As Boolean
                Get
                    Return _enabled
                End Get
                Set(ByVal value As Boolean)
                    _enabled = value
                End Set
            End Property
        End Class

        ''' <summary>Clip of a block reference, kept in its extension dictionary.</summary>
        Public NotInheritable Class SpatialFilter
            Inherits DBObject

            Private _definition As New SpatialFilterDefinition()

            Public Property Definition As SpatialFilterDefinition
                Get
                    Return _definition
                End Get
                Set(ByVal value As SpatialFilterDefinition)
                    _definition = value
                End Set
            End Property
        End Class
    End Namespace

End Namespace
