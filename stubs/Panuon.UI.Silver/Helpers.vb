' Stand-in for Panuon.UI.Silver's attached helpers (ButtonHelper, ComboBoxHelper, IconHelper): the
' attached properties and the search event the plug-in's windows set and handle.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports Panuon.UI.Silver.Core

Namespace Panuon.UI.Silver
    Public NotInheritable Class ButtonHelper
        ''' <summary>
        ''' Icon, CornerRadius and IconHelper's Foreground are only stored here; no template in this
        ''' stub reads them, whereas Panuon's button styles draw the icon and round the corners from
        ''' these properties.
        ''' </summary>
        Public Shared ReadOnly IconProperty As DependencyProperty = DependencyProperty.RegisterAttached("Icon", GetType(Object), GetType(ButtonHelper), New PropertyMetadata(Nothing))
        Public Shared ReadOnly CornerRadiusProperty As DependencyProperty = DependencyProperty.RegisterAttached("CornerRadius", GetType(CornerRadius), GetType(ButtonHelper), New PropertyMetadata(New CornerRadius()))
        ''' <summary>
        ''' A waiting button is disabled until waiting is switched off again.
        ''' </summary>
        Public Shared ReadOnly IsWaitingProperty As DependencyProperty = DependencyProperty.RegisterAttached("IsWaiting", GetType(Boolean), GetType(ButtonHelper), New PropertyMetadata(False, AddressOf OnIsWaitingChanged))

        Public Shared Sub SetIcon(element As DependencyObject, value As Object)
            element.SetValue(IconProperty, value)
        End Sub

        Public Shared Sub SetCornerRadius(element As DependencyObject, value As CornerRadius)
            element.SetValue(CornerRadiusProperty, value)
        End Sub

        Public Shared Sub SetIsWaiting(element As DependencyObject, value As Boolean)
            element.SetValue(IsWaitingProperty, value)
        End Sub

        Private Shared Sub OnIsWaitingChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim element = TryCast(d, UIElement)
            If element IsNot Nothing Then
                element.IsEnabled = Not CBool(e.NewValue)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' A combo box with a visible search box becomes editable; the text typed into it is raised as
    ''' SearchTextChanged on the combo box.
    ''' </summary>
    Public NotInheritable Class ComboBoxHelper
        Public Shared ReadOnly IsSearchTextBoxVisibleProperty As DependencyProperty = DependencyProperty.RegisterAttached("IsSearchTextBoxVisible", GetType(Boolean), GetType(ComboBoxHelper), New PropertyMetadata(False, AddressOf OnIsSearchTextBoxVisibleChanged))
        Public Shared ReadOnly WatermarkProperty As DependencyProperty = DependencyProperty.RegisterAttached("Watermark", GetType(String), GetType(ComboBoxHelper), New PropertyMetadata(Nothing))
        Public Shared ReadOnly SearchTextChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SearchTextChanged", RoutingStrategy.Bubble, GetType(SearchTextChangedEventHandler), GetType(ComboBoxHelper))

        Public Shared Sub SetIsSearchTextBoxVisible(element As DependencyObject, value As Boolean)
            element.SetValue(IsSearchTextBoxVisibleProperty, value)
        End Sub

        Public Shared Sub SetWatermark(element As DependencyObject, value As String)
            element.SetValue(WatermarkProperty, value)
        End Sub

        Public Shared Sub AddSearchTextChangedHandler(element As DependencyObject, handler As SearchTextChangedEventHandler)
            TryCast(element, UIElement)?.AddHandler(SearchTextChangedEvent, handler)
        End Sub

        Private Shared Sub OnIsSearchTextBoxVisibleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim combo = TryCast(d, ComboBox)
            If combo Is Nothing Then
                Return
            End If
            combo.IsEditable = CBool(e.NewValue)
            combo.IsTextSearchEnabled = Not CBool(e.NewValue)
            If CBool(e.NewValue) Then
                combo.AddHandler(TextBoxBase.TextChangedEvent, New TextChangedEventHandler(AddressOf OnComboTextChanged))
            Else
                combo.RemoveHandler(TextBoxBase.TextChangedEvent, New TextChangedEventHandler(AddressOf OnComboTextChanged))
            End If
        End Sub

        Private Shared Sub OnComboTextChanged(sender As Object, e As TextChangedEventArgs)
            Dim combo = DirectCast(sender, ComboBox)
            combo.RaiseEvent(New SearchTextChangedEventArgs(SearchTextChangedEvent, combo, combo.Text))
        End Sub
    End Class

    Public NotInheritable Class IconHelper
        Public Shared ReadOnly ForegroundProperty As DependencyProperty = DependencyProperty.RegisterAttached("Foreground", GetType(Brush), GetType(IconHelper), New PropertyMetadata(Nothing))

        Public Shared Sub SetForeground(element As DependencyObject, value As Brush)
            element.SetValue(ForegroundProperty, value)
        End Sub
    End Class
End Namespace

Namespace Panuon.UI.Silver.Core
    Public Delegate Sub SearchTextChangedEventHandler(sender As Object, e As SearchTextChangedEventArgs)

    Public Class SearchTextChangedEventArgs
        Inherits RoutedEventArgs

        Public Sub New(routedEvent As RoutedEvent, source As Object, text As String)
            MyBase.New(routedEvent, source)
            Me.Text = text
        End Sub

        Public ReadOnly Property Text As String

        Protected Overrides Sub InvokeEventHandler(genericHandler As [Delegate], genericTarget As Object)
            DirectCast(genericHandler, SearchTextChangedEventHandler)(genericTarget, Me)
        End Sub
    End Class
End Namespace
