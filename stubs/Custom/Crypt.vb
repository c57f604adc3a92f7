' Replacement for the Custom library: the launcher only creates it.
Namespace Text
    Public Class Crypt
    End Class
End Namespace
