''' <summary>
''' Returns the path of each item in a new TemplateCollection, as an array.
''' </summary>
Friend NotInheritable Class LabelCollector

    Public Shared Function GetNames() As String()
        Dim collection As New TemplateCollection
        Return collection.Select(Function(i As ItemDescriptor) i.GetPath()).ToArray()
    End Function
End Class
