' Stands in for DevExpress.XtraSplashScreen.SplashScreenManager: shows a wait form over its parent
' on the parent's UI thread, optionally keeping the parent disabled until the form closes.
Imports System.Drawing
Imports System.Windows.Forms
Imports DevExpress.XtraWaitForm

Namespace DevExpress.XtraSplashScreen

    Public Enum ParentFormState
        Locked
    End Enum

    Public NotInheritable Class SplashScreenManager

        Private Shared _default As SplashScreenManager

        Public Shared Property ActivateParentOnWaitFormClosing As Boolean = True
        Public Shared Property ActivateParentOnSplashFormClosing As Boolean = True

        Private ReadOnly _form As WaitForm
        Private ReadOnly _parent As Control
        Private ReadOnly _lockParent As Boolean

        Private Sub New(form As WaitForm, parent As Control, lockParent As Boolean)
            _form = form
            _parent = parent
            _lockParent = lockParent
        End Sub

        ''' <summary>
        ''' The manager of the last form shown; Nothing before the first ShowForm.
        ''' </summary>
        Public Shared ReadOnly Property [Default] As SplashScreenManager
            Get
                Return _default
            End Get
        End Property

        Public ReadOnly Property IsSplashFormVisible As Boolean
            Get
                Return Not _form.IsDisposed AndAlso _form.Visible
            End Get
        End Property

        ''' <summary>
        ''' Creates the wait form of that type and shows it centred over the parent. The fade flags
        ''' have no effect here.
        ''' </summary>
        Public Shared Sub ShowForm(parent As Control, formType As Type, useFadeIn As Boolean, useFadeOut As Boolean, parentState As ParentFormState)
            Dim form = DirectCast(Activator.CreateInstance(formType), WaitForm)
            Dim manager As New SplashScreenManager(form, parent, parentState = ParentFormState.Locked)
            _default = manager
            Dim owner As Form = parent.FindForm()
            Dim area As Rectangle = parent.RectangleToScreen(parent.ClientRectangle)
            form.StartPosition = FormStartPosition.Manual
            form.Location = New Point(area.Left + (area.Width - form.Width) \ 2, area.Top + (area.Height - form.Height) \ 2)
            If manager._lockParent Then
                parent.Enabled = False
            End If
            form.Show(owner)
        End Sub

        ''' <summary>
        ''' Closes the form shown last and unlocks its parent.
        ''' </summary>
        Public Shared Sub CloseForm(useFadeOut As Boolean)
            Dim manager = _default
            If manager Is Nothing Then
                Return
            End If
            manager._form.Close()
            manager._form.Dispose()
            If manager._lockParent Then
                manager._parent.Enabled = True
            End If
            If ActivateParentOnWaitFormClosing AndAlso ActivateParentOnSplashFormClosing Then
                Dim owner = manager._parent.FindForm()
                If owner IsNot Nothing Then
                    owner.Activate()
                End If
            End If
        End Sub

        Public Sub SendCommand(cmd As System.Enum, arg As Object)
            _form.ProcessCommand(cmd, arg)
        End Sub
    End Class

End Namespace
