Namespace CALVOVEL.CAD.Windows
    ''' <summary>
    ''' Texts of the frame review window. DrawingTitle and DrawingNum must equal the column headers
    ''' of WindowFrameDetail.xaml, which the sort menu compares with them.
    ''' </summary>
    Friend NotInheritable Class Consts
        ''' <summary>
        ''' Ends with a space, and AutoFrameDoubleClickChange starts with one, so either joins
        ''' cleanly to the text beside it.
        ''' </summary>
        Public Const AutoCalFrame As String = "Recognised frames "
        Public Const AutoFrameDoubleClickChange As String = " (auto scale; double-click a row to change it)"
        ''' <summary>
        ''' Ends at "1:", so a scale number written after it reads as a ratio; for example, 100
        ''' gives 1:100.
        ''' </summary>
        Public Const FixedScale As String = "Recognised frames, fixed scale 1:"
        Public Const RunCommandAndClosed As String = "A pick is still running; close the window when it has finished."
        Public Const Tips As String = "Notice"
        ''' <summary>
        ''' Ends with a colon and a space so that an error message can follow.
        ''' </summary>
        Public Const CodeRuntimeError As String = "Error: "
        Public Const WarningNoPlot As String = "There is no frame to plot."
        Public Const NoValidFrame As String = "No frame has a valid scale."
        Public Const FrameNoScaleConfirm As String = "Frames without a valid scale will not be plotted. Continue?"
        Public Const IgnoreNDrawNFrames As String = "Skip frames without scale"
        Public Const OK As String = "OK"
        Public Const Cancel As String = "Cancel"
        ''' <summary>
        ''' {0} is a String.Format placeholder, so this text must be formatted with the number of
        ''' frames before it is shown.
        ''' </summary>
        Public Const ConfirmDeleteNFrames As String = "Delete the {0} selected frames?"
        Public Const Confirm As String = "Confirm"
        Public Const Deleted As String = "Delete"
        Public Const DrawingTitle As String = "Drawing Title"
        Public Const DrawingNum As String = "Drawing No."
        ''' <summary>
        ''' Begins with a colon and a space, so it reads as a suffix to another label.
        ''' </summary>
        Public Const SortInPrefix As String = ": sort by prefixes"
        Public Const ConfirmDeleteAllMyAnnos As String = "Delete all annotations drawn by this tool?"
        Public Const NoBelongFrameByRect As String = "The picked rectangle lies in no frame."
        Public Const OperationError As String = "Operation failed"
        Public Const NoValidScale As String = "The frame has no valid scale."
    End Class
End Namespace
