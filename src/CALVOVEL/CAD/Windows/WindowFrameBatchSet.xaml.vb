' Checks the FrameBatchSet it exposes before closing with DialogResult True. On a failed check it
' shows an error and stays open.
Imports System.Windows
Imports Panuon.UI.Silver

Namespace CALVOVEL.CAD.Windows
Public Class WindowFrameBatchSet
    ''' <summary>
    ''' Defaults enable scale setting with PrintScale 1, so an untouched dialog passes validation.
    ''' </summary>
    Private ReadOnly _frameBatchSet As Sets.FrameBatchSet = New Sets.FrameBatchSet() With {
            .SetScale = True,
            .PrintScale = 1
        }

    Public ReadOnly Property FrameBatchSet As Sets.FrameBatchSet
        Get
            Return _frameBatchSet
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
        ' Each check applies only when its option is enabled. A disabled option's value is never
        ' examined.
        If FrameBatchSet.SetScale AndAlso FrameBatchSet.PrintScale <= 0 Then
            ControlDialogs.ShowMessage(Me, "打印比例必须大于0", "错误")
            Return
        End If

        If FrameBatchSet.SetFrame AndAlso Extension.IsNullOrEmpty(FrameBatchSet.ShowFrameText) Then
            ControlDialogs.ShowMessage(Me, "图框文本不能为空", "错误")
            Return
        End If

        Me.DialogResult = True
        Me.Close()
    End Sub
End Class
End Namespace
