''' <summary>
''' A wait form that mirrors its caption and description onto progressPanel1. Commands sent to it
''' change either text through the same overrides, so the base form and the panel stay in step.
''' </summary>
Friend NotInheritable Class ProgressWaitForm

    Public Sub New()
        InitializeComponent()
        ' Set after InitializeComponent, which creates the designer's panel.
        progressPanel1.AutoHeight = True
    End Sub

    Public Overrides Sub SetCaption(ByVal caption As String)
        MyBase.SetCaption(caption)
        progressPanel1.Caption = caption
    End Sub
    Public Overrides Sub SetDescription(ByVal description As String)
        MyBase.SetDescription(description)
        progressPanel1.Description = description
    End Sub
    ''' <summary>
    ''' Base handling runs first. Codes other than the two enum values do nothing here, and a
    ''' non-string arg becomes Nothing through TryCast.
    ''' </summary>
    Public Overrides Sub ProcessCommand(ByVal cmd As System.Enum, ByVal arg As Object)
        MyBase.ProcessCommand(cmd, arg)
        Select Case CType(cmd, ProgressCommand)
            Case ProgressCommand.UpdateCaption
                SetCaption(TryCast(arg, String))
            Case ProgressCommand.UpdateDescription
                SetDescription(TryCast(arg, String))
        End Select
    End Sub

    Public Enum ProgressCommand As Integer
        UpdateCaption = 0
        UpdateDescription = 1
    End Enum
End Class
