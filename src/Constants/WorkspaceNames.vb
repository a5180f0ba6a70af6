' Carries the inherited workspace names into this Constants namespace without adding any.
Namespace Constants
    Public Class WorkspaceNames
        Inherits TALMEBEX.Infrastructure.Interface.Constants.WorkspaceNames

    End Class

End Namespace
