Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' The two container files NetworkClock reads its date from. Their names are not in the source,
''' so both stay Nothing and every read of them fails (the clock then answers DateTime.MinValue).
''' </summary>
Friend NotInheritable Class Utility
    Public Shared ReadOnly BaseFont As String = Nothing
    Public Shared ReadOnly SpecialFont As String = Nothing
End Class

''' <summary>
''' Keys of a container file's header.
''' </summary>
Friend Enum HeaderName
    FileDate
End Enum

''' <summary>
''' A request to read one container file.
''' </summary>
Friend NotInheritable Class JFileContain
    Private _fileName As String

    Public Sub SetFileName(ByVal fileName As String)
        _fileName = fileName
    End Sub

    Public Function GetFileName() As String
        Return _fileName
    End Function
End Class

''' <summary>
''' The contents of a container file: its header values by name.
''' </summary>
Friend NotInheritable Class FileContain
    Public Property Header As New Dictionary(Of HeaderName, String)()
End Class

''' <summary>
''' Reads container files written as JSON.
''' </summary>
Friend NotInheritable Class JsonWare
    ''' <summary>
    ''' Throws when the file is missing or not a container.
    ''' </summary>
    Public Function GetFileContain(ByVal request As JFileContain) As FileContain
        Dim result = JsonConvert.DeserializeObject(Of FileContain)(File.ReadAllText(request.GetFileName()))
        If result Is Nothing Then
            Throw New InvalidDataException(request.GetFileName())
        End If
        Return result
    End Function
End Class
