Namespace CALVOVEL.CAD.Annotations
    ''' <summary>
    ''' Marks what may be null-free; carries no data.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method Or AttributeTargets.Parameter Or AttributeTargets.Property Or AttributeTargets.Field)>
    Public NotInheritable Class NotNullAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' Marks a method that raises PropertyChanged; carries no data.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class NotifyPropertyChangedInvocatorAttribute
        Inherits Attribute
    End Class

    <Flags>
    Public Enum ImplicitUseKindFlags
        [Default] = 0
    End Enum

    <Flags>
    Public Enum ImplicitUseTargetFlags
        [Default] = 0
    End Enum
End Namespace
