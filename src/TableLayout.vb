Imports System.ComponentModel
Imports Newtonsoft.Json

''' <summary>
''' 交换模式
''' </summary>
Partial Friend NotInheritable Class TableLayout
    Implements INotifyPropertyChanged

#Region "Field"
    ''' <summary>
    ''' "行->列"
    ''' </summary>
    Private _rowBeforeColumn As Boolean
    ''' <summary>
    ''' "列->行"
    ''' </summary>
    Private _columnBeforeRow As Boolean
    ''' <summary>
    ''' 从右到左
    ''' </summary>
    Private _rightToLeft As Boolean
    ''' <summary>
    ''' 从下到上
    ''' </summary>
    Private _bottomToTop As Boolean

#End Region

    ''' <summary>
    ''' The four flags are stored as given; nothing makes sure exactly one of row-first and
    ''' column-first is set.
    ''' </summary>
    Public Sub New(rowFirst As Boolean, columnFirst As Boolean, fromRight As Boolean, fromBottom As Boolean)
        _rowBeforeColumn = rowFirst
        _columnBeforeRow = columnFirst
        _rightToLeft = fromRight
        _bottomToTop = fromBottom
    End Sub

#Region "Property"
    ''' <summary>
    ''' "行->列"
    ''' </summary>
    <JsonProperty("a")>
    Public Property RowBeforeColumn As Boolean
        Get
            ' The value is serialized under the short key "a". Renaming the property keeps stored
            ' JSON readable, but changing the key breaks existing data; the same applies to "b",
            ' "c" and "d".
            Return _rowBeforeColumn
        End Get
        Set(value As Boolean)
            _rowBeforeColumn = value
            ' PropertyChanged fires on every set, even when the value does not change.
            OnPropertyChanged(NameOf(RowBeforeColumn))
        End Set
    End Property

    ''' <summary>
    ''' "列->行"
    ''' </summary>
    <JsonProperty("b")>
    Public Property ColumnBeforeRow As Boolean
        Get
            Return _columnBeforeRow
        End Get
        Set(value As Boolean)
            _columnBeforeRow = value
            OnPropertyChanged(NameOf(ColumnBeforeRow))
        End Set
    End Property

    ''' <summary>
    ''' 从右到左
    ''' </summary>
    <JsonProperty("c")>
    Public Property RightToLeft As Boolean
        Get
            Return _rightToLeft
        End Get
        Set(value As Boolean)
            _rightToLeft = value
            OnPropertyChanged(NameOf(RightToLeft))
        End Set
    End Property

    ''' <summary>
    ''' 从下到上
    ''' </summary>
    <JsonProperty("d")>
    Public Property BottomToTop As Boolean
        Get
            Return _bottomToTop
        End Get
        Set(value As Boolean)
            _bottomToTop = value
            OnPropertyChanged(NameOf(BottomToTop))
        End Set
    End Property

#End Region

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(propertyName As String)
        ' RaiseEvent does nothing when no handler is attached.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

    Public Function Clone() As TableLayout
        ' Values are copied through the setters, so the new instance raises PropertyChanged, but
        ' nothing can be subscribed to it yet.
        Dim layout As New TableLayout()
        layout.ColumnBeforeRow = ColumnBeforeRow
        layout.RowBeforeColumn = RowBeforeColumn
        layout.RightToLeft = RightToLeft
        layout.BottomToTop = BottomToTop
        Return layout
    End Function

    Public Overrides Function ToString() As String
        ' Row-first is checked before column-first, so when both are set the row-first text wins.
        ' The four direction cases cover every combination, so a set order flag always returns
        ' inside its block. For example, RowBeforeColumn with RightToLeft and without BottomToTop
        ' gives right-to-left, then top-to-bottom.
        If RowBeforeColumn Then
            If Not RightToLeft AndAlso Not BottomToTop Then
                Return "先从左到右再从上到下"
            ElseIf RightToLeft AndAlso Not BottomToTop Then
                Return "先从右到左再从上到下"
            ElseIf Not RightToLeft AndAlso BottomToTop Then
                Return "先从左到右再从下到上"
            ElseIf RightToLeft AndAlso BottomToTop Then
                Return "先从右至左再从下到上"
            End If
        End If
        If ColumnBeforeRow Then
            If Not RightToLeft AndAlso Not BottomToTop Then
                Return "先从上到下再从左到右"
            ElseIf RightToLeft AndAlso Not BottomToTop Then
                Return "先从上到下再从右到左"
            ElseIf Not RightToLeft AndAlso BottomToTop Then
                Return "先从下到上再从左到右"
            ElseIf RightToLeft AndAlso BottomToTop Then
                Return "先从下到上再从右到左"
            End If
        End If
        ' Reached only when neither order flag is set.
        Return String.Empty
    End Function
End Class
