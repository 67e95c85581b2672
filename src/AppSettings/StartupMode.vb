Namespace Global.AppSettings
Partial Friend Class ScriptRepository

    ''' <summary>
    ''' Saved as a number under SpiHex: the language of the user data, or the library chosen.
    ''' </summary>
    Friend Enum StartupMode
        German = 0
        English
        Standard
        Custom
    End Enum

End Class
End Namespace
