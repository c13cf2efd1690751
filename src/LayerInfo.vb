''' <summary>
''' Plain data holder for one layer: name, description, key, owner pair and parent group. Each
''' property is a read/write wrapper over a private field, with no validation and no change
''' notification. Every field starts as Nothing until it is assigned. Nothing here checks that Key
''' is unique or that Name is non-empty. Parent and Owner hold whatever references are assigned.
''' </summary>
Friend NotInheritable Class LayerInfo
    Private nameValue As String

    Public Property Name() As String
        Get
            Return Me.nameValue
        End Get
        Set(ByVal value As String)
            Me.nameValue = value
        End Set
    End Property

    Private descriptionValue As String

    Public Property Description() As String
        Get
            Return Me.descriptionValue
        End Get
        Set(ByVal value As String)
            Me.descriptionValue = value
        End Set
    End Property

    Private ownerValue As TextPair

    Public Property Owner() As TextPair
        Get
            Return Me.ownerValue
        End Get
        Set(ByVal value As TextPair)
            Me.ownerValue = value
        End Set
    End Property

    Private keyValue As String

    Public Property Key() As String
        Get
            Return Me.keyValue
        End Get
        Set(ByVal value As String)
            Me.keyValue = value
        End Set
    End Property

    Private parentValue As ILayerGroup

    Public Property Parent() As ILayerGroup
        Get
            Return Me.parentValue
        End Get
        Set(ByVal value As ILayerGroup)
            ' Only stores the reference. Setting Parent does not add this layer to the group's own
            ' contents.
            Me.parentValue = value
        End Set
    End Property
End Class
