' Makes a template column's editor put keyboard focus on the first TextBox inside the editing
' element and select all its text, so typing replaces the old value.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace CALVOVEL.CAD.UI
Public Class MyCustomDataColumn
    Inherits DataGridTemplateColumn

    ''' <summary>
    ''' Searches the editing ContentPresenter's visual tree for a TextBox. It focuses and selects
    ''' that box when one is found and returns Nothing either way.
    ''' </summary>
    Protected Overrides Function PrepareCellForEdit(editingElement As FrameworkElement, editingEventArgs As RoutedEventArgs) As Object
        'if column is open in edit state the cursor to go to textBox instead of default focus
        Dim textBox As TextBox = FindVisualChild(Of TextBox)(TryCast(editingElement, ContentPresenter))
        If Not textBox Is Nothing Then
            textBox.Focus()
        End If

        If Not textBox Is Nothing Then
            textBox.SelectAll()
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Searches depth-first in child order and returns the first descendant of type T. It returns
    ''' Nothing when none exists, and the parent itself is never tested.
    ''' </summary>
    Private Shared Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, i)
            If child IsNot Nothing AndAlso TypeOf child Is T Then
                Return DirectCast(CObj(child), T)
            Else
                Dim grandChild As T = FindVisualChild(Of T)(child)
                If grandChild IsNot Nothing Then
                    Return grandChild
                End If
            End If
        Next

        Return Nothing
    End Function
End Class
End Namespace
