Namespace Renvivik

    ''' <summary>
    ''' Signature of the ICacheObject.CachePrep event, which is raised before the object is put in
    ''' cache.
    ''' </summary>
    Public Delegate Sub CachePrepEventHandler(ByVal sender As Object, ByVal e As CachePrepEventArgs)

    ''' <summary>
    ''' Provides an interface to expose caching functionality for an object being cached.
    ''' </summary>
    Public Interface ICacheObject
        Inherits ICloneable

        ''' <summary>
        ''' Gets the id that identifies the object.
        ''' </summary>
        ReadOnly Property CacheId As String
        ''' <summary>
        ''' Gets whether the cache object should be cached.
        ''' </summary>
        ReadOnly Property IsCacheable As Boolean
        ''' <summary>
        ''' Gets the cache lifetime of the cache object.  If this property returns 0 (default) then the lifetime is inherited from the cache manager.
        ''' </summary>
        ReadOnly Property CacheLife As Integer
        ''' <summary>
        ''' Event fired prior to caching the object.  This gives the object a chance to clear any data it does not need to be cached.
        ''' </summary>
        Event CachePrep As CachePrepEventHandler

        ''' <summary>
        ''' Copies this instance of the cache object to the specified object instance.
        ''' </summary>
        ''' <param name="objectToCopyTo">The object to copy this object to.</param>
        ''' <remarks>Use this method to prepare data on an object instance prior to putting the object in cache.</remarks>
        Overloads Sub CopyTo(ByVal objectToCopyTo As Object)
        ''' <summary>
        ''' Use this method to prepare an instance of this object for cache storage.  This method should clear any large amount of data
        '''  which is not required to maintain the state of data between calls.
        ''' </summary>
        Sub PrepareForCache()

    End Interface

    ''' <summary>
    ''' Each name carries an explicit code from 11 to 34 with no gaps; keep existing numbers fixed
    ''' and add new codes after 34.
    ''' </summary>
    Public Enum ErrorTypeCode
        ArgumentException = 11
        ConfigurationException = 12
        InvalidOperationException = 13
        RenvivikCacheException = 14
        ArgumentNullException = 15
        GenericException = 16
        FormatException = 17
        InvalidDataException = 18
        NoDefaultRootLocationException = 19
        AccessDeniedException = 20
        AsyncHandlerException = 21
        RenvivikClientException = 22
        DataCacheException = 23
        RenvivikServiceException = 24
        RenvivikProviderException = 25
        ApplicationException = 26
        ArgumentOutOfRangeException = 27
        OverflowException = 28
        InvalidCaseException = 29
        NullReferenceException = 30
        ArithmeticException = 31
        AssessmentIrregularityException = 32
        SqlException = 33
        IndexOutOfRangeException = 34
    End Enum

    ''' <summary>
    ''' Represents eitem types.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum EItemTypes
        ''' <summary>
        ''' Zero is the value an unset EItemTypes field holds.
        ''' </summary>
        Unspecified = 0

        PsotTf = 1
        PsotMc = 2
        PsotMr = 3
        PsotGr = 4
        PsotSr = 5
        PsotEr = 6
        PsotRs = 7
        PsotIdd = 8
        PsotHs = 9
        PsotHt = 10
    End Enum

    ''' <summary>
    ''' Levels run from most severe at 0 (Fatal) to least severe at 4 (Debug).
    ''' </summary>
    Public Enum AppEventLevel
        ''' <summary>
        ''' Use this event level to report an unhandled exception.  
        ''' Will logs the exception in the event log and stops the assessment after displaying a helpful "server error has occurred" message.
        ''' </summary>
        Fatal = 0

        ''' <summary>
        ''' applicable only to client-side situations.
        ''' </summary>
        [Error] = 1

        ''' <summary>
        ''' applicable both in client and server-side situations.
        ''' In client-side situation throws a popup "The message".
        ''' In server-side situation logs an eventlog entry, and returns "The message" perhaps with a tool tip.
        ''' </summary>
        Warning = 2

        ''' <summary>
        ''' applicable both in client and server-side situations.
        ''' we don't plan to do anything in catch();
        ''' </summary>
        Info = 3
        Debug = 4
    End Enum

    ''' <summary>
    ''' Values are explicit and not contiguous, so a range check cannot tell whether a value is
    ''' valid.
    ''' </summary>
    Public Enum AreaType
        Mathematics = 1
        LanguageArts = 2
        GeneralScience = 3
        Science = 4
        Reading = 5
        LearningStyles = 6
        MathematicsSpanish = 11
        ReadingFoundation = 25
        Algebra = 31
        Geometry = 41
        TeiDemoLab = 998
        TeiDemo = 999
    End Enum

    ''' <summary>
    ''' The numbers do not follow the session life cycle: Finished is 1 while Active is 3.
    ''' Serialized data holds these numbers, so keep each one fixed.
    ''' </summary>
    <Serializable()>
    Public Enum AssessmentSessionStatus
        Unknown = 0
        Active = 3
        Paused = 2
        Finished = 1
        Spoiled = 4
    End Enum

    ''' <summary>
    ''' Codes are explicit and unordered; zero is the only value meaning the session was not
    ''' spoiled.
    ''' </summary>
    <Serializable()>
    Public Enum AssessmentSpoilReason
        NotSpoiled = 0
        SpoiledInactivity = 13
        SpoiledByCustomer = 4
        GoofedOff = 14
        SpoiledCouldNotFindPassage = 17
        SpoiledInvalidAnswerId = 18
        SpoiledInvalidTestState = 15
        NoItemsFound = 16
    End Enum

    ''' <summary>
    ''' Zero is the default for an unset status and names no outcome.
    ''' </summary>
    <Serializable()>
    Public Enum AssessmentStatus
        Unknown = 0
        DisplayNextItem = 1
        EndOfTest = 2
        StudentGoofingOff = 3
        CannotStart = 4
        CannotDecryptState = 5
        InvalidAnswerId = 6
        NoItemsFound = 7
    End Enum

    ''' <summary>
    ''' Student is zero, so an unset access type reads as Student.
    ''' </summary>
    Public Enum EAccessType
        Student = 0
        User = 1
    End Enum

End Namespace
