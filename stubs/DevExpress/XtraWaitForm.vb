' Stands in for DevExpress.XtraWaitForm (the wait form base and its progress panel): a plain
' Windows Forms form, and a panel of two labels over a marquee progress bar.
Imports System.Drawing
Imports System.Windows.Forms
Imports DevExpress.Utils

Namespace DevExpress.XtraWaitForm

    ''' <summary>
    ''' Base of the forms SplashScreenManager shows; commands arrive through ProcessCommand.
    ''' </summary>
    Public Class WaitForm
        Inherits Form

        Public Sub New()
            FormBorderStyle = FormBorderStyle.FixedToolWindow
            ShowInTaskbar = False
            ControlBox = False
        End Sub

        Public Overridable Sub SetCaption(caption As String)
        End Sub

        Public Overridable Sub SetDescription(description As String)
        End Sub

        Public Overridable Sub ProcessCommand(cmd As System.Enum, arg As Object)
        End Sub
    End Class

    ''' <summary>
    ''' Caption and description labels above a running marquee bar.
    ''' </summary>
    Public Class ProgressPanel
        Inherits UserControl

        Private ReadOnly _captionLabel As New Label() With {.AutoSize = True}
        Private ReadOnly _descriptionLabel As New Label() With {.AutoSize = True}
        Private ReadOnly _bar As New ProgressBar() With {.Style = ProgressBarStyle.Marquee, .Height = 6}

        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property AppearanceCaption As New AppearanceObject()
        Public ReadOnly Property AppearanceDescription As New AppearanceObject()
        Public Property AutoHeight As Boolean
        Public Property ImageHorzOffset As Integer

        Public Sub New()
            Dim stack As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoSize = True}
            stack.Controls.AddRange(New Control() {_captionLabel, _descriptionLabel, _bar})
            Controls.Add(stack)
        End Sub

        Public WriteOnly Property BarAnimationElementThickness As Integer
            Set(value As Integer)
                _bar.Height = value
            End Set
        End Property

        ''' <summary>
        ''' Caption and Description can only be set in this stub, whereas DevExpress's ProgressPanel
        ''' also lets both be read back.
        ''' </summary>
        Public WriteOnly Property Caption As String
            Set(value As String)
                _captionLabel.Text = value
                ApplyAppearance()
            End Set
        End Property

        Public WriteOnly Property Description As String
            Set(value As String)
                _descriptionLabel.Text = value
                ApplyAppearance()
            End Set
        End Property

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            ApplyAppearance()
        End Sub

        Private Sub ApplyAppearance()
            If Appearance.Options.UseBackColor Then
                BackColor = Appearance.BackColor
            End If
            ApplyTo(_captionLabel, AppearanceCaption)
            ApplyTo(_descriptionLabel, AppearanceDescription)
            _bar.Margin = New Padding(ImageHorzOffset, 3, 3, 3)
            If AutoHeight Then
                Height = _captionLabel.PreferredHeight + _descriptionLabel.PreferredHeight + _bar.Height + 12
            End If
        End Sub

        Private Shared Sub ApplyTo(label As Label, appearance As AppearanceObject)
            If appearance.Options.UseFont AndAlso appearance.Font IsNot Nothing Then
                label.Font = appearance.Font
            End If
            If appearance.Options.UseTextOptions Then
                label.AutoEllipsis = appearance.TextOptions.WordWrap = WordWrap.NoWrap
            End If
        End Sub
    End Class

End Namespace
