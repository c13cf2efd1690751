''' <summary>
''' Holds a job record and a list of jobs.
''' </summary>
Friend NotInheritable Class DragContext
    ''' <summary>
    ''' Initializes the DragContext instance.
    ''' </summary>
    Public Sub New()
        ' A new instance always starts with an empty record and an empty list.
        SetSource(New JobRecord())
        SetItems(New List(Of JobInfo)())
    End Sub

    ''' <summary>
    ''' Sets the <see cref="JobRecord"/> instance.
    ''' </summary>
    ''' <param name="value">The <see cref="JobRecord"/> instance.</param>
    Public Sub SetSource(value As JobRecord)
        ' The setters accept any value, including Nothing, and keep no copy.
        _source = value
    End Sub

    ''' <summary>
    ''' Gets the <see cref="JobRecord"/> instance.
    ''' </summary>
    ''' <returns>The <see cref="JobRecord"/> instance.</returns>
    Public Function GetSource() As JobRecord
        Return _source
    End Function

    ''' <summary>
    ''' Sets the list of jobs.
    ''' </summary>
    ''' <param name="value">The list of jobs.</param>
    Public Sub SetItems(value As List(Of JobInfo))
        ' The list is stored as given, so later changes by the caller show through GetItems.
        _items = value
    End Sub

    ''' <summary>
    ''' Gets the list of jobs.
    ''' </summary>
    ''' <returns>The list of jobs.</returns>
    Public Function GetItems() As List(Of JobInfo)
        Return _items
    End Function

#Region "Fields"
    ''' <summary>
    ''' The <see cref="JobRecord"/> instance.
    ''' </summary>
    Private _source As JobRecord

    ''' <summary>
    ''' The list of jobs.
    ''' </summary>
    Private _items As List(Of JobInfo)
#End Region

End Class
