Option Strict On
Option Explicit On

Namespace My
    ''' <summary>
    ''' The project's settings class, behind My.Settings. The project keeps no settings in it.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)
    End Class
End Namespace
