' Turns on, thaws and makes plottable every layer of a drawing, each change only when its
' LayerOptions bit is set, then commits once after the loop. ApplyToAllLayers wraps the active
' document in a DocumentAccess that is disposed afterwards.
Imports Autodesk.AutoCAD.DatabaseServices

Friend NotInheritable Class LayerStateApplier

    Public Shared Sub ApplyToAllLayers(options As LayerOptions)
        Using access As DocumentAccess = DocumentAccess.FromActiveDocument()
            ApplyLayerStates(access, options)
        End Using
    End Sub

    Public Shared Sub ApplyLayerStates(access As DocumentAccess, options As LayerOptions)
        Dim layers As LayerTable = CType(access.GetObject(access.GetDatabase().LayerTableId), LayerTable)
        For Each layerId As ObjectId In layers
            Dim layer As LayerTableRecord = CType(access.GetObject(layerId, OpenMode.ForWrite), LayerTableRecord)
            ' Each property sits in its own Try, so one that throws skips only that change; the
            ' other flags and layers still apply.
            Try
                If (options And LayerOptions.TurnOn) > 0 Then
                    layer.IsOff = False
                End If
            Catch ex As Exception
            End Try
            Try
                If (options And LayerOptions.Thaw) > 0 Then
                    layer.IsFrozen = False
                End If
            Catch ex As Exception
            End Try
            Try
                If (options And LayerOptions.Plottable) > 0 Then
                    layer.IsPlottable = True
                End If
            Catch ex As Exception
            End Try
        Next
        access.GetOrStartTransaction().Commit()
    End Sub
End Class
