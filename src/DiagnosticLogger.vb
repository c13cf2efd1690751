''' <summary>
''' Implements ILogger by building a multi-line message and forwarding it to the application logger.
''' The message holds the context's type name if a context is given, then the message text, then the
''' formatted exception if one is given. The numeric level selects Info, Debug, Warn or Error.
''' </summary>
Friend NotInheritable Class DiagnosticLogger
    Implements ILogger

    Public Sub Log(ByVal message As String, ByVal ex As System.Exception, ByVal context As Object, ByVal level As Integer) Implements ILogger.Log
        Dim msg As New Text.StringBuilder()
        If context IsNot Nothing Then msg.AppendLine("异常发生在: " + context.GetType().ToString())
        msg.AppendLine("引发的消息是：" & message)
        If ex IsNot Nothing Then
            msg.AppendLine(Logger.FormatException(ex))
        End If
        ' Levels 1 and 2 both go to Info. Any level outside 1 to 5 builds the text but logs
        ' nothing.
        If level = 1 OrElse level = 2 Then
            PlotPresentation.AppState.GetLogger().Info(msg.ToString(), 0)
        ElseIf level = 3 Then
            PlotPresentation.AppState.GetLogger().Debug(msg.ToString(), 0)
        ElseIf level = 4 Then
            PlotPresentation.AppState.GetLogger().Warn(msg.ToString(), 0)
        ElseIf level = 5 Then
            PlotPresentation.AppState.GetLogger().Error(msg.ToString(), 0)
        End If
    End Sub
End Class
