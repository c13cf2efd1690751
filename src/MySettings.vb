Namespace My
    ''' <summary>
    ''' The application settings class the designer would generate; the project defines no
    ''' settings, so it holds none.
    ''' </summary>
    Friend NotInheritable Class Settings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared ReadOnly _default As Settings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New Settings()), Settings)

        Public Shared ReadOnly Property [Default] As Settings
            Get
                Return _default
            End Get
        End Property
    End Class
End Namespace
