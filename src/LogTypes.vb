Imports System.ComponentModel

''' <summary>
''' Log level, ascending: Logger drops entries below its minimum level.
''' </summary>
Friend Enum CacheOwner
    <Description("DEBUG")> DEBUG
    <Description("INFO")> INFO
    <Description("WARM")> WARM
    <Description("ERROR")> [ERROR]
    <Description("FATAL")> FATAL
End Enum

''' <summary>
''' Layout of a log entry (see Logger.FormatEntry).
''' </summary>
Friend Enum LayoutUnit
    CLEAN
    FULLLOG
End Enum

''' <summary>
''' A named log category and its id.
''' </summary>
Friend NotInheritable Class LogCategory
    Private _id As Integer
    Public Property Name As String

    Public Sub SetId(ByVal id As Integer)
        _id = id
    End Sub

    Public Function GetId() As Integer
        Return _id
    End Function
End Class

Friend Interface ILogger
    Sub Log(ByVal message As String, ByVal ex As Exception, ByVal context As Object, ByVal level As Integer)
End Interface
