' Pairs a machine's GUID with its integer testing-machine id and caches it under the GUID's string
' form for 900. CopyTo and Clone both carry over these two values.
Namespace Renvivik
Public Class MachineIdentity
    Implements ICacheObject


    Public Event CachePrep As CachePrepEventHandler Implements ICacheObject.CachePrep

#Region "Public Properties"

    Public Property UniqueId As Guid

    Public Property AdaptiveTestingMachineId As Integer
#End Region

#Region "ICacheObject"
    Public ReadOnly Property CacheId As String Implements ICacheObject.CacheId
        Get
            Return GetCacheId(UniqueId)
        End Get
    End Property

    ''' <summary>
    ''' Lets callers build the lookup key from a GUID alone, before they hold an instance. The key
    ''' is the GUID's default hyphenated text.
    ''' </summary>
    Public Shared Function GetCacheId(machineGuid As Guid) As String
        Return machineGuid.ToString()
    End Function

    Public ReadOnly Property IsCacheable As Boolean Implements ICacheObject.IsCacheable
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CacheLife As Integer Implements ICacheObject.CacheLife
        Get
            Return 60 * 15
        End Get
    End Property

    Public Sub PrepareForCache() Implements ICacheObject.PrepareForCache
    End Sub

    Public Sub New(machineGuid As Guid, machineId As Integer)
        UniqueId = machineGuid
        AdaptiveTestingMachineId = machineId
    End Sub


    Public Sub CopyTo(o As Object) Implements ICacheObject.CopyTo
        ' The runtime type must be exactly MachineIdentity. A subclass instance or any other type
        ' makes this throw.
        If Not GetType(MachineIdentity).Equals(o.GetType()) Then
            Throw New NotImplementedException()
        End If
        DirectCast(o, MachineIdentity).UniqueId = UniqueId
        DirectCast(o, MachineIdentity).AdaptiveTestingMachineId = AdaptiveTestingMachineId
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        ' Builds a separate instance through the constructor with the same two values.
        Return New MachineIdentity(UniqueId, AdaptiveTestingMachineId)
    End Function
#End Region


End Class
End Namespace
