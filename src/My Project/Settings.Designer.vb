Namespace My
    ''' <summary>
    ''' The project's settings; it declares none, since nothing reads one.
    ''' </summary>
    Friend NotInheritable Class MySettings
        Inherits System.Configuration.ApplicationSettingsBase

        Private Shared ReadOnly s_Default As MySettings = CType(Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return s_Default
            End Get
        End Property
    End Class
End Namespace
