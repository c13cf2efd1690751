' Stand-in for AutoCAD's Autodesk.AutoCAD.Windows namespace (the main window's state and place).
Namespace Autodesk.AutoCAD.Windows

    Public Class Window
        Public Enum State
            Maximized = 0
        End Enum

        Private _state As State = State.Maximized
        Private _location As New System.Windows.Point(0, 0)
        Private _size As New System.Windows.Size(1920, 1080)

        ''' <summary>
        ''' These setters only store the value, and the size starts at a fixed 1920 by 1080. No
        ''' window moves or resizes, unlike AutoCAD's main window.
        ''' </summary>
        Public Property WindowState As State
            Get
                Return _state
            End Get
            Set(ByVal value As State)
                _state = value
            End Set
        End Property

        Public Property DeviceIndependentLocation As System.Windows.Point
            Get
                Return _location
            End Get
            Set(ByVal value As System.Windows.Point)
                _location = value
            End Set
        End Property

        Public Property DeviceIndependentSize As System.Windows.Size
            Get
                Return _size
            End Get
            Set(ByVal value As System.Windows.Size)
                _size = value
            End Set
        End Property

        ''' <summary>The host is a console program: it has no window handle.</summary>
        Public ReadOnly Property Handle As IntPtr
            Get
                Return IntPtr.Zero
            End Get
        End Property
    End Class

End Namespace
