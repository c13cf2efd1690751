''' <summary>
''' 图层名称
''' </summary>
Friend NotInheritable Class NamedValue
    Public Sub New(ByVal itemName As String, ByVal appearanceCount As Integer)
        Me.Name = itemName
        Me.SetNumber(appearanceCount)
    End Sub

    Public Property Name As String

    ''' <summary>
    ''' 入口个数
    ''' </summary>
    Private _number As Integer

    ''' <summary>
    ''' 入口个数
    ''' </summary>
    Public Sub SetNumber(ByVal value As Integer)
        Me._number = value
    End Sub

    ''' <summary>
    ''' 入口个数
    ''' </summary>
    Public Function GetNumber() As Integer
        Return _number
    End Function

    Public Overrides Function ToString() As String
        ' The localized format receives the count as argument 0 and the name as argument 1; for
        ' example, count 3 and name Walls fill {0} with 3 and {1} with Walls.
        Return String.Format(StringTable.GetString(1600723975), GetNumber(), Me.Name)
    End Function

End Class
