''' <summary>
''' What a message to the companion server asks for; sent as the number in ExchangeInfo.Cmd.
''' </summary>
Friend Enum MessageKind
    SessionRequest
    PlotStarting
    FramePlotted
    ReanalyzeDrawText
    ProfileReset
End Enum
