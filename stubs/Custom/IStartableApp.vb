' Replacement for the Custom library: the application module that the launcher starts.
Public Interface IStartableApp
    Sub Initialize()
End Interface
