''' <summary>
''' Configures a BlockConverter from a geometry backend exchange. It sends a one-byte flag array and
''' decodes the reply into a payload and a revision. It then sets the converter's origins, revision,
''' view matrix and progress tracker.
''' </summary>
Friend NotInheritable Class ProfileConfigurator
    Public Shared Sub Configure(ByVal converter As BlockConverter)
        Dim flags = New Byte() {1}
        Dim revision As Int32
        Dim payload = GeometryMath.LoadPayload(GeometryMath.GetGeometryBackend().Exchange(flags), revision)
        converter.SetOriginY(GeometryMath.Tolerance)
        converter.SetOriginZ(GeometryMath.FineTolerance)
        converter.SetRevisionNumber(revision)
        converter.SetViewMatrix(Transform2D.FromBytes(payload))
        converter.SetProgressTracker(New WeightedSeries(GeometryMath._storedValues))
    End Sub
End Class
