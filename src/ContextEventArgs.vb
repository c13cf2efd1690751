''' <summary>
''' Event arguments that carry one SessionState value, stored by SetContext and returned by
''' GetContext.
''' </summary>
Friend NotInheritable Class ContextEventArgs
    Inherits EventArgs

    Private m_Context As SessionState

    Public Sub SetContext(ByVal context As SessionState)
        m_Context = context
    End Sub

    Public Function GetContext() As SessionState
        Return m_Context
    End Function
End Class
