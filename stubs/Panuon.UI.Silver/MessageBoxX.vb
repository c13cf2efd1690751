' Stand-in for Panuon.UI.Silver's MessageBoxX: a plain System.Windows.MessageBox centred on the
' owner's window; the configured button texts and sizes are kept but the plain box cannot show them.
Namespace Panuon.UI.Silver
    Public Enum MessageBoxIcon
        None
        Info
        Question
        Warning
        [Error]
        Success
    End Enum

    Public NotInheritable Class MessageBoxX
        Public Shared Function Show(message As String, caption As String, owner As DependencyObject, button As MessageBoxButton, configurations As Core.MessageBoxXConfigurations) As MessageBoxResult
            Dim image As MessageBoxImage = MessageBoxImage.None
            Select Case If(configurations?.MessageBoxIcon, MessageBoxIcon.None)
                ' Success has no icon of its own here and shows as Information, whereas Panuon's
                ' MessageBoxX draws a separate success icon.
                Case MessageBoxIcon.Info, MessageBoxIcon.Success
                    image = MessageBoxImage.Information
                Case MessageBoxIcon.Question
                    image = MessageBoxImage.Question
                Case MessageBoxIcon.Warning
                    image = MessageBoxImage.Warning
                Case MessageBoxIcon.Error
                    image = MessageBoxImage.Error
            End Select
            Dim ownerWindow As Window = If(owner Is Nothing, Nothing, Window.GetWindow(owner))
            If ownerWindow Is Nothing Then
                Return MessageBox.Show(message, caption, button, image)
            End If
            Return MessageBox.Show(ownerWindow, message, caption, button, image)
        End Function
    End Class
End Namespace

Namespace Panuon.UI.Silver.Core
    Public Class MessageBoxXConfigurations
        Public Property MessageBoxIcon As MessageBoxIcon
        Public Property MinWidth As Double
        Public Property MinHeight As Double
        Public Property MaxContentWidth As Double
        Public Property MaxContentHeight As Double
        Public Property OKButton As String
        Public Property YesButton As String
        Public Property NoButton As String
        Public Property WindowStartupLocation As WindowStartupLocation
    End Class
End Namespace
