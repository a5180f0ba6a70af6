' Exposes the inherited command name constants under this module's Constants namespace, adding
' none.
Namespace Constants
    Public Class CommandNames

        Inherits TALMEBEX.Infrastructure.Interface.Constants.CommandNames

    End Class
End Namespace
