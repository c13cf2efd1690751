''' <summary>
''' Where a RecordDto came from; nothing in the source names its members, so it carries none.
''' </summary>
Friend NotInheritable Class ExportSource
End Class
