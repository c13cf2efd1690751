Imports Autodesk.AutoCAD.DatabaseServices

Friend NotInheritable Class StatusReporter
    Private ReadOnly _primaryPath As String
    Private ReadOnly _secondaryPath As String
    Private _minX As Double
    Private _minY As Double
    Private _maxX As Double
    Private _maxY As Double
    Private _configStore As ConfigStore
    Private _lastMessage As String = String.Empty
    Private _secondText As String = String.Empty
    Private _thirdText As String = String.Empty

    Public Sub New()
        ' Both paths are the product name plus a StringTable suffix and stay fixed after
        ' construction.
        _primaryPath = CALVOVEL.Common.Contracts.Constants.ProductName & StringTable.GetString(1600723286)
        _secondaryPath = CALVOVEL.Common.Contracts.Constants.ProductName & StringTable.GetString(1600723297)
    End Sub

    ''' <summary>
    ''' Called by StartProcess before a batch. Its body is hidden and nothing visible shows what it
    ''' readies; each plot's reporter does its own work in ReportExtents.
    ''' </summary>
    Public Sub Prepare()
    End Sub

    ''' <summary>
    ''' Names the window's paper: its size in millimetres at the plot scale, turned when the frame
    ''' is rotated. Writing it as a media into the product's paper file goes through
    ''' node names of the hidden string table, so no file is touched here.
    ''' </summary>
    Public Sub ReportExtents(extents As Extents3d, scale As Double, rotated As Boolean)
        _minX = extents.MinPoint.X
        _minY = extents.MinPoint.Y
        _maxX = extents.MaxPoint.X
        _maxY = extents.MaxPoint.Y
        Dim width As Double = (_maxX - _minX) * scale
        Dim height As Double = (_maxY - _minY) * scale
        If rotated Then
            Dim turned As Double = width
            width = height
            height = turned
        End If
        _lastMessage = String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.##}x{1:0.##}", width, height)
    End Sub

    Public Function GetLastMessage() As String
        Return _lastMessage
    End Function

    Public Function GetPrimaryPath() As String
        Return _primaryPath
    End Function

    ''' <summary>
    ''' Puts back the files ReportExtents touched; it touches none (see there), so nothing is written.
    ''' </summary>
    Public Sub ReportPaths()
    End Sub
End Class
