' Two holders of plain values with getters and setters and no checks on any value.
' PlotMediaSettings keeps a media name, its MediaBounds from AutoCAD's plotting services and a
' device name behind Friend accessors. JobInfo keeps a label, a description and a deadline behind
' Public accessors. Each getter returns the last value set, or the field's default if it was never
' set.
Imports Autodesk.AutoCAD.PlottingServices

NotInheritable Class PlotMediaSettings
    Private _mediaName As String
    Private _mediaBounds As MediaBounds
    Private _deviceName As String

    Friend Sub SetMediaName(ByVal value As String)
        _mediaName = value
    End Sub

    Friend Function GetMediaName() As String
        Return _mediaName
    End Function

    Friend Sub SetMediaBounds(ByVal value As MediaBounds)
        _mediaBounds = value
    End Sub

    Friend Function GetMediaBounds() As MediaBounds
        Return _mediaBounds
    End Function

    Friend Sub SetDeviceName(ByVal value As String)
        _deviceName = value
    End Sub

    Friend Function GetDeviceName() As String
        Return _deviceName
    End Function
End Class

NotInheritable Class JobInfo
    Private _label As String
    Private _description As String
    ''' <summary>
    ''' Nullable, so a job can carry no deadline; GetDeadline then returns a value whose HasValue is
    ''' False.
    ''' </summary>
    Private _deadline As Nullable(Of DateTime)

    Public Function GetLabel() As String
        Return _label
    End Function

    Public Sub SetLabel(ByVal value As String)
        _label = value
    End Sub

    Public Function GetDescription() As String
        Return _description
    End Function

    Public Sub SetDescription(ByVal value As String)
        _description = value
    End Sub

    Public Function GetDeadline() As Nullable(Of DateTime)
        Return _deadline
    End Function

    Public Sub SetDeadline(ByVal value As Nullable(Of DateTime))
        _deadline = value
    End Sub

End Class
