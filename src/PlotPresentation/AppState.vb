' Holds application-wide shared state: the open document and sheet collections, fixed lists of
' paper sizes, line weights and names, the logger, the print settings, and preview and loading
' flags. The shared constructor fills everything once, on first use of the class, and order
' matters because the logger is configured through GetLogger and the print settings are loaded
' last. Display strings come from StringTable by numeric id, and no member synchronizes access or
' raises change notifications.
Imports System.Collections.ObjectModel
Imports System.IO

Namespace PlotPresentation

    Friend NotInheritable Class AppState

        Public Shared Settings As New AppSettings()
        ''' <summary>
        ''' ReadOnly shared fields can be assigned only in the shared constructor, so these
        ''' references stay fixed for the life of the process, though the list's contents can still
        ''' change.
        ''' </summary>
        Private Shared ReadOnly _names As List(Of String)
        Private Shared _lineWeights As List(Of NamedValue)
        Private Shared ReadOnly _analyzer As PrintSettings
        Private Shared ReadOnly _logger As Logger
        Private Shared _previewing As Boolean
        Private Shared _loading As Boolean

        Shared Sub New()
            Documents = New ObservableCollection(Of BoundingEntry)()
            Sheets = New ObservableCollection(Of NamedItem)()
            ' The last five entries reuse the heights of the first five with Integer.MaxValue as
            ' width, giving an unbounded width for each height.
            PaperSizes = New List(Of LabeledPoint) From {
                New LabeledPoint(StringTable.GetString(1600719146), 1189, 841),
                New LabeledPoint(StringTable.GetString(1600719137), 841, 594),
                New LabeledPoint(StringTable.GetString(1600719155), 594, 420),
                New LabeledPoint(StringTable.GetString(1600719164), 420, 297),
                New LabeledPoint(StringTable.GetString(1600719301), 297, 210),
                New LabeledPoint(StringTable.GetString(1600728756), Integer.MaxValue, 841),
                New LabeledPoint(StringTable.GetString(1600728766), Integer.MaxValue, 594),
                New LabeledPoint(StringTable.GetString(1600728904), Integer.MaxValue, 420),
                New LabeledPoint(StringTable.GetString(1600728914), Integer.MaxValue, 297),
                New LabeledPoint(StringTable.GetString(1600728924), Integer.MaxValue, 210)
            }
            ' Line weights go through the setter, so a later SetLineWeights call can replace this
            ' whole list.
            SetLineWeights(New List(Of NamedValue) From {
                New NamedValue(StringTable.GetString(1600728934), 0),
                New NamedValue(StringTable.GetString(1600728945), 3),
                New NamedValue(StringTable.GetString(1600728954), 5),
                New NamedValue(StringTable.GetString(1600728837), 6),
                New NamedValue(StringTable.GetString(1600728846), 7),
                New NamedValue(StringTable.GetString(1600728857), 10)
            })
            _names = New List(Of String) From {
                StringTable.GetString(1600728868),
                StringTable.GetString(1600728876),
                StringTable.GetString(1600728884),
                StringTable.GetString(1600728893),
                StringTable.GetString(1600729030),
                StringTable.GetString(1600729039),
                StringTable.GetString(1600729048),
                StringTable.GetString(1600729057),
                StringTable.GetString(1600729067),
                StringTable.GetString(1600729077),
                StringTable.GetString(1600729087),
                StringTable.GetString(1600728969),
                StringTable.GetString(1600728979),
                StringTable.GetString(1600728989)
            }
            ' _logger must be assigned before the GetLogger calls below, which would otherwise
            ' return Nothing.
            _logger = Logger2.GetInstance()(String.Empty)
            GetLogger().SetMode(LayoutUnit.FULLLOG)
            GetLogger().SetLogFilePath(Path.Combine(ZTUtils.GetSharedDataPath(), StringTable.GetString(1600729000)))
            ' Any exception from constructing or loading the settings is caught and dropped: if
            ' the constructor throws, Analyzer stays Nothing, and if Load throws, FrameFilterLevel
            ' is not set to 0.
            Try
                _analyzer = New PrintSettings()
                Analyzer.Load()
                Analyzer.FrameFilterLevel = 0
            Catch ex As Exception
            End Try
        End Sub

        Public Shared Function GetNames() As List(Of String)
            Return _names
        End Function

        Public Shared Property PaperSizes As List(Of LabeledPoint)

        Public Shared Sub SetLineWeights(value As List(Of NamedValue))
            _lineWeights = value
        End Sub

        Public Shared Function GetLineWeights() As List(Of NamedValue)
            Return _lineWeights
        End Function

        Public Shared ReadOnly Property Analyzer As PrintSettings
            Get
                Return _analyzer
            End Get
        End Property

        Public Shared Function GetLogger() As Logger
            Return _logger
        End Function

        ''' <summary>
        ''' Plain auto-properties, so replacing a collection instance raises no notification, unlike
        ''' adding or removing its items.
        ''' </summary>
        Public Shared Property Documents As ObservableCollection(Of BoundingEntry)

        Public Shared Property Sheets As ObservableCollection(Of NamedItem)

        ''' <summary>
        ''' Plain shared flags with no locking or change event; readers see the value only when they
        ''' call the getter.
        ''' </summary>
        Public Shared Sub SetPreviewing(value As Boolean)
            _previewing = value
        End Sub

        Public Shared Function GetPreviewing() As Boolean
            Return _previewing
        End Function

        Public Shared Sub SetLoading(value As Boolean)
            _loading = value
        End Sub

        Public Shared Function GetLoading() As Boolean
            Return _loading
        End Function

    End Class

End Namespace
