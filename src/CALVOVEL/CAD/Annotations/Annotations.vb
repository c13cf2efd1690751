' Declares attribute classes that store the values given to their constructors and expose them
' through read-only properties. None of these classes has any other behaviour.
#Region "ReSharper Annotations"

Namespace CALVOVEL.CAD.Annotations
    <AttributeUsage(AttributeTargets.All)> _
    Public NotInheritable Class UsedImplicitlyAttribute
        Inherits Attribute

        ''' <summary>
        ''' Both flag values are fixed at construction and have no setter, so an instance never
        ''' changes after the attribute is created.
        ''' </summary>
        Private ReadOnly _useKindFlags As ImplicitUseKindFlags, _targetFlags As ImplicitUseTargetFlags

        Public Sub New(useKindFlags As ImplicitUseKindFlags, targetFlags As ImplicitUseTargetFlags)
            _useKindFlags = useKindFlags
            _targetFlags = targetFlags
        End Sub

        Public ReadOnly Property UseKindFlags As ImplicitUseKindFlags
            Get
                Return _useKindFlags
            End Get
        End Property

        Public ReadOnly Property TargetFlags As ImplicitUseTargetFlags
            Get
                Return _targetFlags
            End Get
        End Property
    End Class

    ''' <summary>
    ''' AllowMultiple lets one property, field or parameter carry several names.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field Or AttributeTargets.Parameter, AllowMultiple:=True)> _
    Public NotInheritable Class ValueProviderAttribute
        Inherits Attribute
        Private ReadOnly _name As String

        Public Sub New(<NotNull> name As String)
            _name = name
        End Sub

        <NotNull>
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
    End Class

    <AttributeUsage(
        AttributeTargets.Parameter Or AttributeTargets.Delegate Or AttributeTargets.Field Or AttributeTargets.Property _
        Or AttributeTargets.Method, AllowMultiple:=True)> _
    Public NotInheritable Class ValueRangeAttribute
        Inherits Attribute

        ''' <summary>
        ''' The bounds are typed as Object so that one pair of fields can hold either the Long or
        ''' the ULong overload's values. Readers must check the boxed type before comparing them.
        ''' </summary>
        Private ReadOnly _from As Object, _to As Object

        Public Sub New(from As Long, [to] As Long)
            _from = [from]
            _to = [to]
        End Sub

        Public Sub New(from As ULong, [to] As ULong)
            _from = [from]
            _to = [to]
        End Sub

        ''' <summary>
        ''' The single-value form makes a one-point range: New ValueRangeAttribute(7) yields From =
        ''' 7 and To = 7, both boxed as Long.
        ''' </summary>
        Public Sub New(value As Long)
            _to = value
            _from = _to
        End Sub

        Public Sub New(value As ULong)
            _to = value
            _from = _to
        End Sub

        Public ReadOnly Property From As Object
            Get
                Return _from
            End Get
        End Property

        Public ReadOnly Property [To] As Object
            Get
                Return _to
            End Get
        End Property
    End Class

End Namespace

#End Region
