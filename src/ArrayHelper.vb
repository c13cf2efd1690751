''' <summary>
''' Helpers over sequences used by the grid extensions and the plot-style installer.
''' </summary>
Friend Module ArrayHelper
    ''' <summary>
    ''' True when the sequence is not Nothing and has at least one item (ValueChecks.IsNotEmpty for
    ''' any item type, value types included).
    ''' </summary>
    Public Function bvs(Of T)(values As IEnumerable(Of T)) As Boolean
        Return values IsNot Nothing AndAlso values.Any()
    End Function

    ''' <summary>
    ''' The items joined into one line of text for the log; Nothing gives an empty string.
    ''' </summary>
    Public Function bvt(values As IEnumerable(Of String)) As String
        If values Is Nothing Then
            Return String.Empty
        End If
        Return String.Join(", ", values)
    End Function
End Module
