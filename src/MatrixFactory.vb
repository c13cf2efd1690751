' Copies a Transform2D's nine values into a 4x4 Matrix3d, adding an identity Z row and column so Z
' passes through unchanged.
Imports Autodesk.AutoCAD.Geometry

Friend Module MatrixFactory
    Public Function ToMatrix3d(tf As Transform2D) As Matrix3d
        Return New Matrix3d({tf.GetM11(), tf.GetM12(), 0.0, tf.GetM13(), tf.GetM21(), tf.GetM22(), 0.0, tf.GetM23(), 0.0, 0.0, 1.0, 0.0, tf.GetM31(), tf.GetM32(), 0.0, tf.GetM33()})
    End Function

End Module
