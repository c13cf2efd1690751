' Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsInterface namespace (the font of a text style).
Namespace Autodesk.AutoCAD.GraphicsInterface

    Public Structure FontDescriptor
        Private ReadOnly _typeFace As String
        Private ReadOnly _bold As Boolean
        Private ReadOnly _italic As Boolean
        Private ReadOnly _characterSet As Integer
        Private ReadOnly _pitchAndFamily As Integer

        Public Sub New(ByVal typeFace As String, ByVal bold As Boolean, ByVal italic As Boolean, ByVal characterSet As Integer, ByVal pitchAndFamily As Integer)
            _typeFace = typeFace
            _bold = bold
            _italic = italic
            _characterSet = characterSet
            _pitchAndFamily = pitchAndFamily
        End Sub

        ''' <summary>Empty when the style uses font files instead of a Windows font.</summary>
        Public ReadOnly Property TypeFace As String
            Get
                Return If(_typeFace, String.Empty)
            End Get
        End Property

        Public ReadOnly Property Bold As Boolean
            Get
                Return _bold
            End Get
        End Property

        Public ReadOnly Property Italic As Boolean
            Get
                Return _italic
            End Get
        End Property

        Public ReadOnly Property CharacterSet As Integer
            Get
                Return _characterSet
            End Get
        End Property

        Public ReadOnly Property PitchAndFamily As Integer
            Get
                Return _pitchAndFamily
            End Get
        End Property
    End Structure

End Namespace
