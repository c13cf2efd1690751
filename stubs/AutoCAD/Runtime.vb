' Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime namespace (command attribute, extension entry
' point, AutoCAD's exception type).
Namespace Autodesk.AutoCAD.Runtime

    Public Enum ErrorStatus
        NullObjectId = 0
        WasErased = 1
        InvalidInput = 2
        KeyNotFound = 3
        DuplicateKey = 4
        InvalidExtents = 5
        NotApplicable = 6
        NoDocument = 7
    End Enum

    ''' <summary>AutoCAD's own exception; its message names the ErrorStatus.</summary>
    Public Class Exception
        Inherits System.Exception

        Public Sub New(ByVal status As ErrorStatus)
            MyBase.New(status.ToString())
        End Sub

        Public Sub New(ByVal status As ErrorStatus, ByVal message As String)
            MyBase.New(status.ToString() & ": " & message)
        End Sub
    End Class

    <Flags>
    Public Enum CommandFlags
        Session = 1
    End Enum

    ''' <summary>Marks a method as a command; one method may carry several names.</summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Private ReadOnly _globalName As String

        Public Sub New(ByVal globalName As String, ByVal flags As CommandFlags)
            _globalName = globalName
        End Sub

        Public ReadOnly Property GlobalName As String
            Get
                Return _globalName
            End Get
        End Property
    End Class

    ''' <summary>Entry point of a plug-in: the host calls Initialize on load and Terminate on quit.</summary>
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

End Namespace
