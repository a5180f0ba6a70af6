' Makes the inherited event topic names available in this module's Constants namespace, adding
' none.
Namespace Constants
    Public Class EventTopicNames
        Inherits TALMEBEX.Infrastructure.Interface.Constants.EventTopicNames

    End Class
End Namespace
