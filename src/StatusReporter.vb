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
        _primaryPath = CALVOVEL.Common.Contracts.Constants.ProductName & StringTable.ati(1600723286)
        _secondaryPath = CALVOVEL.Common.Contracts.Constants.ProductName & StringTable.ati(1600723297)
    End Sub

    Public Sub ReportExtents(extents As Extents3d, scale As Double, flag As Boolean)
        ' The callee receives the arguments by position, so their order in args must stay Me,
        ' extents, scale, flag.
        Dim args As Object() = New Object(3) {}
        args(0) = Me
        args(1) = extents
        args(2) = scale
        args(3) = flag
        LogFactory.CreateHandle().CallMethod(LogFactory.GetStream(), "Em[3nG'A%N", args)
    End Sub

    Public Function GetLastMessage() As String
        Return _lastMessage
    End Function

    Public Function GetPrimaryPath() As String
        Return _primaryPath
    End Function

    Public Sub ReportPaths()
        Dim store As ConfigStore = _configStore
        ' The third text comes first in paths, ahead of the second.
        Dim paths As String() = New String() {_thirdText, _secondText}
        Dim args As Object() = New Object(2) {}
        args(0) = Me
        args(1) = store
        args(2) = paths
        LogFactory.CreateHandle().CallMethod(LogFactory.GetStream(), "ElL(YG'A%N", args)
    End Sub
End Class
