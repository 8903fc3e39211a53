' Stand-in for the AppFabric cache client (Microsoft.ApplicationServer.Caching), which is not
' served here. VELTADOR's Renvivik CacheManager only names DataCacheLockHandle in its lock
' signatures; the handle carries no state of its own.
Namespace Microsoft.ApplicationServer.Caching
    Public Class DataCacheLockHandle
    End Class
End Namespace
