' Holds an organization's test access rules and is cached per organization id. The constructor
' creates every collection empty, so the Add methods and the access checks work straight away.
' AddAllowedTime and AddAllowedNetwork fill a private day-keyed schedule and a private network
' list, and only the two IsAccessAllowed overloads read them. The area lists and flags are public
' and callers set them directly.
Namespace Renvivik
    '''<summary>
    '''TestSettings for an organization test.
    '''</summary>
    Public Class OrganizationTestSettings
        Implements ICacheObject

#Region " Shared Methods And Properties "

        ''' <summary>
        ''' Full type name, shared by all instances, used as the prefix of every cache key.
        ''' </summary>
        Private Shared Name As String = GetType(OrganizationTestSettings).FullName

#End Region

        ''' <summary>
        ''' Because the schedule and network list start empty, both IsAccessAllowed overloads return
        ''' False until allowed times or networks are added.
        ''' </summary>
        Public Sub New(organizationId As Integer)
            Me.OrganizationId = organizationId
            Me.AreaIds = New List(Of Integer)
            Me.RestrictedAreaIds = New List(Of Integer)
            Me.AccessTimes = New Dictionary(Of DayOfWeek, AllowedHour)
            Me.AllowedNetworks = New List(Of AllowedNetwork)
            Me.IsContentViewer = False
            Me.RecordEvents = False
            Me.GradeBasedRestrictedAreaIds = New Dictionary(Of Integer, String)
        End Sub


#Region " TestSettings Methods "

        Public Property OrganizationId As Integer
        Public Property IsContentViewer As Boolean
        Public Property RecordEvents As Boolean
        Public Property AreaIds As List(Of Integer)
        Public Property RestrictedAreaIds As List(Of Integer)
        Public Property GradeBasedRestrictedAreaIds As Dictionary(Of Integer, String)

        ''' <summary>
        ''' True only when areaId appears in RestrictedAreaIds; AreaIds and
        ''' GradeBasedRestrictedAreaIds are not consulted.
        ''' </summary>
        Public Function IsSecureClientRequired(areaId As Integer) As Boolean
            Return Me.RestrictedAreaIds.Contains(areaId)
        End Function


#Region " Encapsulation of Restricted Areas "

        '''<summary>
        '''Is Access Open or Restricted At Time
        '''</summary>
        Public Function IsAccessAllowed(time As DateTime) As Boolean
            Dim isAllowed As Boolean

            ' With no schedule at all, access is denied for every time.
            If Me.AccessTimes Is Nothing OrElse Me.AccessTimes.Count < 1 Then
                isAllowed = False
            Else
                'Base Time is Believed to be daylight time at TimeZoneOffset
                'Convert Time to UTC
                'Add Offset to mirror to Standard Time
                Dim offsetEntry As AllowedHour = Nothing
                ' The zone offset comes from the entry for the requested day, or from the first
                ' entry in the dictionary when that day has no entry.
                If Not Me.AccessTimes.TryGetValue(time.DayOfWeek, offsetEntry) Then offsetEntry = Me.AccessTimes.Values.First()
                ' Example: a time that is 15:00 UTC with an offset of -6 gives 09:00; the decimal
                ' offset is applied as fractional hours, so -3.5 shifts by three and a half hours.
                Dim adjustedTime As DateTime = time.ToUniversalTime.Add(TimeSpan.FromHours(CDbl(offsetEntry.TimeZoneOffset)))

                Dim dstEntry As AllowedHour = Nothing
                ' The DST flag is read from the entry for the shifted day, which can differ from
                ' the original day when the offset crosses midnight; without such an entry the
                ' offset entry's flag is used.
                If Not Me.AccessTimes.TryGetValue(adjustedTime.DayOfWeek, dstEntry) Then dstEntry = offsetEntry
                If dstEntry.ObservesDst Then
                    ' DST is judged by the server's local time zone for the original time, not by
                    ' the organization's offset; in the example above, a DST date moves 09:00 to
                    ' 10:00.
                    If TimeZone.CurrentTimeZone.IsDaylightSavingTime(time) Then
                        'So dst, add an hour
                        adjustedTime = adjustedTime.Add(TimeSpan.FromHours(1))
                    End If
                End If

                Dim dayEntry As AllowedHour = Nothing
                ' Access needs an entry for the final shifted day, and that entry's own range
                ' check must pass; a day with no entry is denied.
                isAllowed = Me.AccessTimes.TryGetValue(adjustedTime.DayOfWeek, dayEntry) AndAlso dayEntry.IsWithinRange(adjustedTime)
            End If

            Return isAllowed
        End Function

#End Region

#Region " Encapsulation of Restricted IP Addresses "

        '''<summary>
        '''Is Access Open or Restricted At IP address
        '''</summary>
        Public Function IsAccessAllowed(ipAddress As Net.IPAddress) As Boolean
            ' One matching network is enough to grant access; an empty list denies every address.
            For Each network As AllowedNetwork In Me.AllowedNetworks
                If network.IsAccessAllowed(ipAddress) Then Return True
            Next

            Return False
        End Function

#End Region

#End Region

#Region " Required for Immediate Access "

        ''' <summary>
        ''' dayOfWeek is one-based, so 1 becomes DayOfWeek.Sunday and 7 becomes Saturday. Only one
        ''' window per day is kept, because Dictionary.Add throws on a second entry for the same
        ''' day.
        ''' </summary>
        Public Sub AddAllowedTime(ByVal dayOfWeek As Byte, ByVal beginHour As Byte, ByVal beginMinute As Byte, ByVal endHour As Byte, ByVal endMinute As Byte, ByVal timezoneOffset As Decimal, ByVal observesDst As Boolean)
            Dim actualDay As DayOfWeek = CType(dayOfWeek - 1, DayOfWeek)
            Me.AccessTimes.Add(actualDay, New AllowedHour(actualDay, beginHour, beginMinute, endHour, endMinute, timezoneOffset, observesDst, EAccessType.Student))
        End Sub

        ''' <summary>
        ''' Each call appends another network; duplicates are kept.
        ''' </summary>
        Public Sub AddAllowedNetwork(network As String, subnet As String)
            Me.AllowedNetworks.Add(New AllowedNetwork(network, subnet, EAccessType.Student))
        End Sub

        ''' <summary>
        ''' Private, so the schedule and networks change only through the Add methods above.
        ''' </summary>
        Private Property AccessTimes As Dictionary(Of DayOfWeek, AllowedHour)
        Private Property AllowedNetworks As List(Of AllowedNetwork)

#End Region

#Region " ICacheObject "

        ''' <summary>
        ''' Example: organization 42 gives "VELTADOR.Renvivik.OrganizationTestSettings_42".
        ''' </summary>
        Public Shared Function CreateCacheId(organizationId As Integer) As String
            Return $"{Name}_{organizationId}"
        End Function

        ''' <summary>
        ''' Derived from OrganizationId on every read, so changing OrganizationId changes the key.
        ''' </summary>
        Public ReadOnly Property CacheId As String Implements ICacheObject.CacheId
            Get
                Return OrganizationTestSettings.CreateCacheId(Me.OrganizationId)
            End Get
        End Property

        Public ReadOnly Property IsCacheable As Boolean Implements ICacheObject.IsCacheable
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CacheLife As Integer Implements ICacheObject.CacheLife
            Get
                Return 300
            End Get
        End Property

        Public Event CachePrep As CachePrepEventHandler Implements ICacheObject.CachePrep

        ''' <summary>
        ''' Left empty, as is CopyTo, so caching does no extra preparation and CopyTo copies nothing
        ''' into o.
        ''' </summary>
        Public Sub PrepareForCache() Implements ICacheObject.PrepareForCache
        End Sub

        Public Sub CopyTo(ByVal o As Object) Implements ICacheObject.CopyTo
        End Sub

        ''' <summary>
        ''' MemberwiseClone is shallow: the clone shares the same lists and dictionaries, so adding
        ''' an area or an allowed time through one shows in the other.
        ''' </summary>
        Public Function Clone() As Object Implements ICacheObject.Clone
            Return MemberwiseClone()
        End Function

#End Region

    End Class
End Namespace
