' Collects the support contacts for one organization. The list starts empty and keeps contacts in
' the order they are added. The instance is cached for 300 under a key made of the full type name
' and the organization id.
Namespace Renvivik
Public Class OrganizationSupportContactInfo
    Implements ICacheObject

    Public Sub New(OrganizationId As Integer)
        Me.OrganizationId = OrganizationId
        Me.SupportContacts = New List(Of SupportContactInfo)()
    End Sub

    Property OrganizationId As Integer
    Property SupportContacts As List(Of SupportContactInfo)

    Public Sub AddSupportContactInfo(contactInformation As SupportContactInfo)
        Me.SupportContacts.Add(contactInformation)
    End Sub

    ''' <summary>
    ''' Appends the whole list in its order. Passing Nothing makes AddRange throw.
    ''' </summary>
    Public Sub AddSupportContactInfo(contactInformations As List(Of SupportContactInfo))
        Me.SupportContacts.AddRange(contactInformations)
    End Sub

#Region "ICacheObject"
    Private Shared Name As String = GetType(OrganizationSupportContactInfo).FullName
    Public Shared Function CreateCacheId(organizationId As Integer) As String
        ' Example: organization 42 gives "<type name>_42".
        Return String.Format("{0}_{1}", Name, organizationId)
    End Function

    Public ReadOnly Property CacheId As String Implements ICacheObject.CacheId
        Get
            Return CreateCacheId(Me.OrganizationId)
        End Get
    End Property

    Public ReadOnly Property IsCacheable As Boolean Implements ICacheObject.IsCacheable
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CacheLife As Integer Implements ICacheObject.CacheLife
        Get
            Return 60 * 5
        End Get
    End Property

    Public Event CachePrep As CachePrepEventHandler Implements ICacheObject.CachePrep

    ''' <summary>
    ''' Has no work to do before caching.
    ''' </summary>
    Public Sub PrepareForCache() Implements ICacheObject.PrepareForCache
    End Sub

    Public Sub CopyTo(o As Object) Implements ICacheObject.CopyTo
        Throw New NotImplementedException()
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Throw New NotImplementedException()
    End Function
#End Region

End Class
End Namespace
