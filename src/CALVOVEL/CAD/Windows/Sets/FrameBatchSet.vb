' Carries the batch frame options entered in WindowFrameBatchSet back to its caller.
Namespace CALVOVEL.CAD.Windows.Sets
Public Class FrameBatchSet
    Public Property SetScale As Boolean
    Public Property SetFrame As Boolean
    Public Property ShowFrameText As String
    Public Property PrintScale As Double
End Class
End Namespace
