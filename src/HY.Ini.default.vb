''' <summary>
''' 默认配置
''' </summary>
Friend Class ReportGroup
    Inherits DocumentFile
    ''' <summary>
    ''' Only Scale, Visible and Weight get defaults here; Enabled and Description are left unset.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.SetScale(1.0)
        Me.SetVisible(False)
        Me.SetWeight(1.0)
    End Sub

    ''' <summary>
    ''' 获取新扩展项的序号
    ''' </summary>
    Private Function GetNextIndex() As Integer
        ' Items are numbered 0, 1, 2... The next index is past both the count and the highest
        ' numeric name, so with extras "0" and "2" after a removal the next item is named "3".
        Return Me.GetExtras().Aggregate(Me.GetExtraCount(), Function(i, x) Math.Max(i, x.Name.ParseInt(-1) + 1))
    End Function

    ''' <summary>
    ''' 获取扩展项集合
    ''' </summary>
    Public Function GetExtras() As ICollection(Of ReportEntry)
        ' Always returns a new list, never Nothing, so adding to or removing from it leaves the
        ' underlying node unchanged; AddItem writes to the node directly.
        Dim children As IEnumerable(Of ReportEntry) = Me.GetExtrasCore()
        If children Is Nothing Then Return New List(Of ReportEntry)()
        Return children.ToList()
    End Function

    ''' <summary>
    ''' 获取所有扩展配置
    ''' </summary>
    Public Function GetChildMap() As IDictionary(Of Integer, Double)
        ' Can return Nothing when the group has no children or no rates node, even though
        ' GetExtras maps its own empty case to an empty list.
        Return Me.BuildChildMap()
    End Function

#Region "属性"

    Public Property Description() As String
        Get
            Return Me.GetAttributes()(StringTable.GetString(1600726524))
        End Get
        Set(value As String)
            Me.SetAttribute(StringTable.GetString(1600726524), value)
        End Set
    End Property

    Public Function GetEnabled() As Boolean
        ' Boolean.Parse ignores case, so the upper-case "TRUE"/"FALSE" written by SetEnabled reads
        ' back correctly.
        Return Boolean.Parse(Me.GetAttributes()(StringTable.GetString(1600725653)))
    End Function

    Public Sub SetEnabled(value As Boolean)
        Me.SetAttribute(StringTable.GetString(1600725653), value.ToString().ToUpper())
    End Sub

    Public Function GetScale() As Double
        ' Double.Parse and ToString in SetScale both use the current culture, so a value like 1.5
        ' round-trips only while the culture stays the same.
        Return Double.Parse(Me.GetAttributes()(StringTable.GetString(1600725679)))
    End Function

    Public Sub SetScale(newValue As Double)
        Me.SetAttribute(StringTable.GetString(1600725679), newValue.ToString())
    End Sub

    Public Function GetVisible() As Boolean
        Return Boolean.Parse(Me.GetAttributes()(StringTable.GetString(1600725826)))
    End Function

    Public Sub SetVisible(newValue As Boolean)
        Me.SetAttribute(StringTable.GetString(1600725826), newValue.ToString().ToUpper())
    End Sub

    Public Function GetWeight() As Double
        Return Double.Parse(Me.GetAttributes()(StringTable.GetString(1600725845)))
    End Function

    Public Sub SetWeight(newValue As Double)
        Me.SetAttribute(StringTable.GetString(1600725845), newValue.ToString())
    End Sub
#End Region

#Region "Extras"

    Private Function GetExtraCount() As Integer
        ' Throws when the extras node is absent, but returns 0 when the node exists with no
        ' children.
        Dim [extras] As PropertyNode = Me(StringTable.GetString(1600725883))
        If [extras] Is Nothing Then
            Throw New NotImplementedException(StringTable.GetString(1600725772))
        End If
        Return If([extras].HasChildren(), [extras].GetChildren().Count, 0)
    End Function

#Region "自定义"
    ''' <summary>
    ''' 获取扩展项
    ''' </summary>
    Protected Overridable Function GetExtrasCore() As IEnumerable(Of ReportEntry)
        ' Returns Nothing instead of an empty sequence. GetExtras turns that into an empty
        ' list.
        If Not Me.HasChildren() Then
            Return Nothing
        End If

        Dim [extras] As PropertyNode = Me(StringTable.GetString(1600725883))
        If [extras] Is Nothing OrElse Not [extras].HasChildren() Then
            Return Nothing
        End If
        Return [extras].GetChildren().[Select](Function(x) New ReportEntry(x))
    End Function

#End Region

    ''' <summary>
    ''' 获取键值映射
    ''' </summary>
    Protected Function BuildChildMap() As Dictionary(Of Integer, Double)
        If Not Me.HasChildren() Then
            Return Nothing
        End If
        Dim rates As PropertyNode = Me(StringTable.GetString(1600725817))
        If rates Is Nothing Then Return Nothing
        ' Keys must parse as Integer and values as Double, or FormatException is thrown; keys "1"
        ' and "01" both parse to 1, so ToDictionary throws a duplicate-key ArgumentException.
        Return rates.GetAttributes().ToDictionary(Function(x) Integer.Parse(x.Key), Function(x) Double.Parse(x.Value))
    End Function

    ''' <summary>
    ''' 添加扩展项
    ''' </summary>
    ''' <param name="item"></param>
    Public Overridable Sub AddItem(item As ReportEntry)
        ' Checks run in this order: null first, then a duplicate among the current extras, then
        ' the extras node must exist.
        If item Is Nothing Then
            Throw New ArgumentNullException(StringTable.GetString(1600725975))
        End If
        If Me.GetExtras().Contains(item) Then
            Throw New ArgumentException(String.Format(StringTable.GetString(1600725986), item.Name))
        End If
        Dim [extras] As PropertyNode = Me(StringTable.GetString(1600725883))
        If [extras] Is Nothing Then
            Throw New NotImplementedException(StringTable.GetString(1600725772))
        End If

        ' Any name the caller set is overwritten. With extras "0" and "1", the new item is named
        ' "2".
        item.SetName(Me.GetNextIndex().ToString())
        ' Added to the node's live child list, not to the copy that GetExtras returns.
        [extras].GetChildren().Add(item)
    End Sub

#End Region
End Class
