' The numbers of these enumerations are also the values the shapes write in their byte layouts.
' The ones the companion server reads cannot be recovered; these are plain choices, and each
' Serialize/Deserialize pair stays inverse to the other.

Namespace CyvoVel.Geometry
    ''' <summary>
    ''' How the layer of a shape shows: ZeroLayer is a bit, so ZeroLayerHidden = ZeroLayer Or Hidden.
    ''' </summary>
    <Flags>
    Public Enum EntityLayerVisible As Integer
        Visibility = 0
        Hidden = 1
        ZeroLayer = 2
        ZeroLayerHidden = 3
    End Enum
End Namespace

''' <summary>
''' Where a point, segment or rectangle lies against a rectangle. IsInclusion is the bit the
''' region filters test.
''' </summary>
<Flags>
Public Enum SpatialRelation
    IsOutOf = 0
    IsInclusion = 1
    Intersection = 2
    Equaling = 4
    IsSpanning = 8
End Enum

''' <summary>
''' Where a point or segment lies against a segment.
''' </summary>
Public Enum IntersectionResult
    点在延长线上
    点在线段上
    一条线段是另一条的延伸
    相交
End Enum

''' <summary>
''' Which block table records are wanted, and what kind of space an enumerator walks. A layout's
''' paper space starts with the layout's own viewport, which the shape collection skips
''' (FromModelSpaceBlock is that case, the paper space).
''' </summary>
<Flags>
Public Enum BlockFilter
    [Default] = 0
    LayoutModelSpace = 1
    LayoutPaperSpace = 2
    BlockNoExternal = 4
    BlockExternal = 8
    BlockNested = 16
    Model = 32
    Paper = 64
    Xref = 128
    Normal = 256
    FromModelSpaceBlock = Paper
End Enum

''' <summary>
''' The reading order of the frames in a region.
''' </summary>
<Flags>
Public Enum EntityHandle
    None = 0
    ColumnFirst = 1
    RightToLeft = 2
    TopToBottom = 4
End Enum

''' <summary>
''' Whether a layer entry was found inside a text's tags.
''' </summary>
Public Enum ILayerGroup
    None
    Owned
End Enum

Namespace CALVOVEL.Common.Contracts.CAD.Enums
    ''' <summary>
    ''' Which text of a frame is read again: its number or its title (sent to the server as JSON).
    ''' </summary>
    Public Enum DwgInfoType
        DrawNo = 0
        DrawTitle = 1
    End Enum
End Namespace

Namespace PlotPresentation
    ''' <summary>
    ''' Which spaces the batch plot scans; 0, the current space, is what a new settings file holds.
    ''' </summary>
    Public Enum ScanArea
        Current = 0
        Model = 1
        Paper = 2
        ModelAndPaper = 3
    End Enum
End Namespace
