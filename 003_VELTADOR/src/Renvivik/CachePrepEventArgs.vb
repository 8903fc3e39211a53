' Marker event argument type that adds nothing to EventArgs, so handlers learn only that the event
' fired.
Namespace Renvivik
    Public Class CachePrepEventArgs
        Inherits EventArgs

    End Class
End Namespace
