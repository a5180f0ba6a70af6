' Reuses the inherited UI extension site names in this namespace, adding no new ones.
Namespace Constants
    Public Class UIExtensionSiteNames
        Inherits TALMEBEX.Infrastructure.Interface.Constants.UIExtensionSiteNames
    End Class
End Namespace
