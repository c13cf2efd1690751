' Stands in for DevExpress.Utils (appearance settings, word wrap, mouse arguments, cursor resources,
' the top-most form base and the GDI helper), built on plain Windows Forms and GDI.
Imports System.Drawing
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace DevExpress.Utils

    Public Enum WordWrap
        [Default]
        NoWrap
    End Enum

    Public Class TextOptions
        Public Property WordWrap As WordWrap = WordWrap.Default
    End Class

    Public Class AppearanceOptions
        Public Property UseBackColor As Boolean
        Public Property UseFont As Boolean
        Public Property UseTextOptions As Boolean
    End Class

    ''' <summary>
    ''' Colour, font and text options; a value counts only when its Options flag is set.
    ''' </summary>
    Public Class AppearanceObject
        Public Property BackColor As Color = Color.Empty
        Public Property Font As Font
        Public ReadOnly Property Options As New AppearanceOptions()
        Public ReadOnly Property TextOptions As New TextOptions()
    End Class

    ''' <summary>
    ''' Mouse arguments a handler can mark as handled.
    ''' </summary>
    Public Class DXMouseEventArgs
        Inherits MouseEventArgs

        Public Sub New(e As MouseEventArgs)
            MyBase.New(e.Button, e.Clicks, e.X, e.Y, e.Delta)
        End Sub

        Public Property Handled As Boolean

        Public Shared Function GetMouseArgs(e As MouseEventArgs) As DXMouseEventArgs
            Dim dx = TryCast(e, DXMouseEventArgs)
            Return If(dx, New DXMouseEventArgs(e))
        End Function
    End Class

    Public NotInheritable Class ResourceImageHelper
        ''' <summary>
        ''' The cursor stored as a manifest resource of that name, or Nothing when there is none.
        ''' </summary>
        Public Shared Function CreateCursorFromResources(name As String, asm As Assembly) As Cursor
            Dim stream = asm.GetManifestResourceStream(name)
            If stream Is Nothing Then
                Return Nothing
            End If
            Using stream
                Return New Cursor(stream)
            End Using
        End Function
    End Class

End Namespace

Namespace DevExpress.Utils.Win

    ''' <summary>
    ''' Borderless, top-most form that shows without taking the focus.
    ''' </summary>
    Public Class TopFormBase
        Inherits Form

        Public Sub New()
            FormBorderStyle = FormBorderStyle.None
            TopMost = True
        End Sub

        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

End Namespace

Namespace DevExpress.Utils.Drawing

    Public Enum IndicatorKind
        Header
        Row
    End Enum

    Public Class IndicatorObjectInfoArgs
        Public Property Kind As IndicatorKind
        Public Property DisplayText As String
    End Class

End Namespace

Namespace DevExpress.Utils.Drawing.Helpers

    Public NotInheritable Class NativeMethods
        <DllImport("gdi32.dll")>
        Public Shared Function DeleteDC(hdc As IntPtr) As Boolean
        End Function
    End Class

End Namespace
