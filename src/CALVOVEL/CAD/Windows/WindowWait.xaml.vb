' Keeps a wait window up over AutoCAD while a long operation runs, and exposes its caption and
' description as dependency properties. After its content renders, the window makes the AutoCAD
' main window its owner, records its own size and moves to the host's lower-right corner. Closing
' never destroys the window. While ConfirmClose is set, a close request asks whether to cancel the
' batch. Once a cancel is confirmed, later requests only hide the window.
Imports System.Windows
Imports System.Windows.Interop
Imports CALVOVEL.CAD.Extension
Imports Panuon.UI.Silver

Namespace CALVOVEL.CAD.Windows
    Public Class WindowWait
        Inherits WindowX

        Public Sub New()

            InitializeComponent()

            ' Title is assigned after InitializeComponent, so it overrides any title set in the
            ' XAML.
            Me.Title = ProductInfo.Name
        End Sub
        ''' <summary>
        ''' Both properties default to Nothing. A XAML binding or a direct SetValue writes the value
        ''' without running the CLR setters below, so only assignments through the Description
        ''' property reset _cancelConfirmed.
        ''' </summary>
        Public Shared ReadOnly CaptionProperty As DependencyProperty = DependencyProperty.Register("Caption", GetType(String), GetType(WindowWait), New PropertyMetadata(Nothing))
        Public Shared ReadOnly DescriptionProperty As DependencyProperty = DependencyProperty.Register("Description", GetType(String), GetType(WindowWait), New PropertyMetadata(Nothing))

        ''' <summary>
        ''' Set when the user confirms a cancel and cleared by the Description setter; while
        ''' ConfirmClose is False it decides whether a close request hides the window.
        ''' </summary>
        Private _cancelConfirmed As Boolean
        Private Declare Function SetWindowLongPtr Lib "user32.dll" (ByVal hWnd As [IntPtr], ByVal index As Integer, ByVal newValue As [IntPtr]) As IntPtr
        ''' <summary>
        ''' Filled from RenderSize in ContentRendered and subtracted in MoveToRightBottom so the
        ''' window's right and bottom edges, not its top-left corner, sit near the host's corner.
        ''' </summary>
        Private _renderedSize As System.Windows.Size

        Private _confirmClose As Boolean
        ''' <summary>
        ''' 关闭命令需要确认
        ''' </summary>
        Public Property ConfirmClose As Boolean
            Get
                Return _confirmClose
            End Get
            Set(value As Boolean)
                _confirmClose = value
            End Set
        End Property

        Public Property Caption As String
            Get
                Return DirectCast(GetValue(CaptionProperty), String)
            End Get
            Set(value As String)
                SetValue(CaptionProperty, value)
            End Set
        End Property

        Public Property Description As String
            Get
                Return DirectCast(GetValue(DescriptionProperty), String)
            End Get
            Set(value As String)
                SetValue(DescriptionProperty, value)
                ' A new description clears _cancelConfirmed, so close requests are ignored again until
                ' another cancel is confirmed.
                Me._cancelConfirmed = False
            End Set
        End Property

        Public Sub MoveToRightBottom()
            ' Manual placement makes WPF position the window from the Left and Top assigned below.
            Me.WindowStartupLocation = WindowStartupLocation.Manual
            ' Until ContentRendered sets _renderedSize it is 0x0, so an earlier call puts this
            ' window's top-left corner 30 and 70 units in from the host's corner.
            Dim location = Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.DeviceIndependentLocation
            Dim size = Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.DeviceIndependentSize
            ' Example: host at (100, 50) sized 1600x900 and window 300x120 gives Left 1370 and Top
            ' 760, leaving 30 units to the right and 70 below.
            Me.Left = location.X + size.Width - _renderedSize.Width - 30
            Me.Top = location.Y + size.Height - _renderedSize.Height - 70
        End Sub
        Private Sub WindowWait_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
            ' Cancel is set first and never reset, so no branch lets the window actually close; at
            ' most it is collapsed.
            e.Cancel = True

            If Me.ConfirmClose Then
                Dim msgboxResult As MessageBoxResult = MessageBoxX.Show($"{ProductInfo.Name}正在运算中，关闭会导致保存或打印命令结果丢失，是否要取消本次操作？", ProductInfo.Name, Nothing, MessageBoxButton.YesNo, New Panuon.UI.Silver.Core.MessageBoxXConfigurations() With {.MessageBoxIcon = MessageBoxIcon.Question, .YesButton = "取消操作", .NoButton = "不取消", .WindowStartupLocation = WindowStartupLocation.CenterScreen})
                ' Yes cancels the running batch (StartPlot sets the cancel flag that the plot loops
                ' test), clears ConfirmClose and sets _cancelConfirmed. The window hides on the next close
                ' request, not this one.
                If msgboxResult = MessageBoxResult.Yes Then
                    PlotManager.GetInstance().StartPlot()
                    Me.ConfirmClose = False
                    Me._cancelConfirmed = True
                End If
            Else
                If Me._cancelConfirmed Then
                    Me.Visibility = Visibility.Collapsed
                End If
            End If
        End Sub

        Private Sub WindowWait_ContentRendered(sender As Object, e As EventArgs)
            ' Index -8 is the Win32 owner slot (GWLP_HWNDPARENT), so the AutoCAD main window
            ' becomes the owner and this window stays above it and minimizes with it.
            SetWindowLongPtr(New WindowInteropHelper(Me).Handle, -8, Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.Handle)
            ' RenderSize only holds the real laid-out size once content has rendered, which is why
            ' positioning is repeated here.
            _renderedSize = Me.RenderSize
            MoveToRightBottom()
        End Sub


    End Class
End Namespace
