''' <summary>
''' Reads a date from the header of one of two font files, trying them in turn and returning the
''' first date that can be read and parsed.
''' </summary>
Friend NotInheritable Class NetworkClock
    Public Shared Function GetServerTime() As DateTime
        Dim files As String() = {Utility.BaseFont, Utility.SpecialFont}
        Dim list As New List(Of DateTime)
        Dim dateTm As DateTime

        For Each one In files
            Try
                dateTm = GetDateTime(one)
                list.Add(dateTm)
                ' Stopping at the first success keeps the list to one entry, so the second file is
                ' tried only after the first fails.
                Exit For
            Catch
                Continue For
            End Try
        Next

        If list.Count > 0 Then
            Return list.Item(0)
        End If
        ' With no readable date this returns the default DateTime rather than raising an error.
        Return Nothing
    End Function

    Private Shared Function GetDateTime(filename As String) As DateTime
        Dim Serializer As New JsonWare
        Dim fileContain As New JFileContain

        fileContain.SetFileName(filename)
        Dim fileContainRes As FileContain = Serializer.GetFileContain(fileContain)
        Dim dateTimeStr = fileContainRes.Header.Item(HeaderName.FileDate)

        ' DateTime.Parse uses the current culture, so the header text must be in a format that
        ' culture accepts.
        Return DateTime.Parse(dateTimeStr)
    End Function
End Class
