''' <summary>
''' Holds the settings that Main loads at startup, shared with the settings form.
''' </summary>
Module modGlobals

    Public Settings As SettingsContainer

End Module
