''' <summary>
''' Base of the disposable drawing wrappers (DisposableCollection and so DocumentAccess); it holds
''' nothing itself.
''' </summary>
Public Class ComponentBase
End Class

''' <summary>
''' Which layer states ApplyLayerStates changes. PlotManager and the applier spell the flags
''' differently; each pair names the same bit.
''' </summary>
<Flags>
Public Enum LayerOptions
    None = 0
    TurnOn = 1
    ShowHidden = TurnOn
    Thaw = 2
    ThawFrozen = Thaw
    Plottable = 4
    EnablePlot = Plottable
End Enum

Partial Friend NotInheritable Class FontSettings2
    ''' <summary>
    ''' The font settings found missing, checked in this order: big font, font file, Windows font.
    ''' ResolveFontFlags and DisplayLabel spell them differently; each pair names the same bit.
    ''' </summary>
    <Flags>
    Friend Enum DisplayParts
        None = 0
        MissingFont = 1
        FontName = MissingFont
        MissingFile = 2
        FileName = MissingFile
        MissingWindowsFont = 4
        WindowsFont = MissingWindowsFont
    End Enum
End Class

Partial Module ArrayHelper
    ''' <summary>The items joined into one text for a log line.</summary>
    Public Function JoinItems(ByVal items As IEnumerable(Of String)) As String
        If items Is Nothing Then Return String.Empty
        Return String.Join(", ", items)
    End Function
End Module
