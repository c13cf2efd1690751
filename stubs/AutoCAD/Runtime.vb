' Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime namespace (command attribute, extension entry
' point, AutoCAD's exception type).
Namespace Autodesk.AutoCAD.Runtime

    Public Enum ErrorStatus
        OK = 0
        NullObjectId
        UnknownHandle
        WasErased
        NotOpenForWrite
        InvalidInput
        KeyNotFound
        DuplicateKey
        InvalidExtents
        NotApplicable
        NoDocument
        FileNotFound
    End Enum

    ''' <summary>AutoCAD's own exception; carries an ErrorStatus.</summary>
    Public Class Exception
        Inherits System.Exception

        Private ReadOnly _status As ErrorStatus

        Public Sub New(ByVal status As ErrorStatus)
            MyBase.New("e" & status.ToString())
            _status = status
        End Sub

        Public Sub New(ByVal status As ErrorStatus, ByVal message As String)
            MyBase.New("e" & status.ToString() & ": " & message)
            _status = status
        End Sub

        Public ReadOnly Property ErrorStatus As ErrorStatus
            Get
                Return _status
            End Get
        End Property
    End Class

    <Flags>
    Public Enum CommandFlags
        Modal = 0
        Transparent = 1
        UsePickSet = 2
        Redraw = 4
        NoPerspective = 8
        NoMultiple = 16
        NoTileMode = 32
        NoPaperSpace = 64
        Session = &H200000
    End Enum

    ''' <summary>Marks a method as a command; one method may carry several names.</summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Private ReadOnly _globalName As String
        Private ReadOnly _flags As CommandFlags

        Public Sub New(ByVal globalName As String)
            Me.New(globalName, CommandFlags.Modal)
        End Sub

        Public Sub New(ByVal globalName As String, ByVal flags As CommandFlags)
            _globalName = globalName
            _flags = flags
        End Sub

        Public ReadOnly Property GlobalName As String
            Get
                Return _globalName
            End Get
        End Property

        Public ReadOnly Property Flags As CommandFlags
            Get
                Return _flags
            End Get
        End Property
    End Class

    ''' <summary>Entry point of a plug-in: the host calls Initialize on load and Terminate on quit.</summary>
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

End Namespace
