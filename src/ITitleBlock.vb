''' <summary>
''' Exposes a drawing's title text and drawing number as read-write strings.
''' </summary>
Friend Interface ITitleBlock
    Property DrawTitle As String
    Property DrawNo As String
End Interface
