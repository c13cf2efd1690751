''' <summary>
''' Plain holder for a name, a count and an active flag, with a ToString that formats them for
''' display; the flag picks the single-choice or multiple-choice label.
''' </summary>
Friend NotInheritable Class NamedItem
    Private _count As Integer
    Private _active As Boolean
    Private _name As String

    Public Sub SetCount(count As Integer)
        Me._count = count
    End Sub

    Public Function GetCount() As Integer
        Return Me._count
    End Function

    Public Sub SetActive(active As Boolean)
        Me._active = active
    End Sub

    Public Function IsActive() As Boolean
        Return Me._active
    End Function

    Public Property Name As String
        Get
            Return Me._name
        End Get
        Set(value As String)
            Me._name = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Const Format = "{0}({1}):{2}"
        Dim choice As String
        ' Example: active, count 3 and name Size give sing choice(3):Size.
        If Me.IsActive() Then
            choice = "sing choice"
        Else
            choice = "mult choice"
        End If
        Return String.Format(Format, choice, GetCount(), Me.Name)
    End Function
End Class
