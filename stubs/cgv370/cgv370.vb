' Plain stand-in for the application modules that the launcher loads: the module's Main
' and the gestionale window, whose caption shows what the launcher handed over.
Imports Custom

Public Class Main
    Implements IStartableApp

    Public Sub Initialize() Implements IStartableApp.Initialize
        ShMem.SharedItem("Initialized") = True
    End Sub
End Class

Public Class cgv370
    Inherits Form

    Public Sub New()
        Text = String.Format("{0} - Utente {1} - Versione {2} - CodRep {3} - Main inizializzato {4}",
            ShMem.AppName, ShMem.CodUte, ShMem.Version, ShMem.SharedItem("CodRep"), ShMem.SharedItem("Initialized"))
    End Sub
End Class
