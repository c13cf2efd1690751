''' <summary>
''' Helpers over sequences (the grid extensions); bvt is in DrawingSideTypes.vb.
''' </summary>
Partial Friend Module ArrayHelper
    ''' <summary>
    ''' True when the sequence is not Nothing and has at least one item (ValueChecks.IsNotEmpty for
    ''' any item type, value types included).
    ''' </summary>
    Public Function bvs(Of T)(values As IEnumerable(Of T)) As Boolean
        Return values IsNot Nothing AndAlso values.Any()
    End Function
End Module
