Imports VELTADOR.Storage
Imports BRIDATOR.Exception
Imports System.Web
Imports BRIDATOR.Utilities
Imports Microsoft.ApplicationServer.Caching
Imports System.Collections.Generic
Imports System.Linq

Namespace Renvivik
    ''' <summary>
    ''' Represents the method of specifying caching in GOLD
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CacheContext

        ''' <summary>
        ''' Used to define the cache
        ''' </summary>
        ''' <remarks></remarks>
        Private cacheSpecifications As List(Of CacheProviderSpecification)

        ''' <summary>
        ''' Constructor. The cache provider specifications are specific to the 
        ''' types of objects cached.
        ''' </summary>
        ''' <param name="specifications">Specifications created for the objects defined</param>
        Public Sub New(ByVal specifications() As CacheProviderSpecification)
            ' The specifications are copied into a new list, so later changes to the caller's
            ' array do not alter this context. A Nothing array makes AddRange throw
            ' ArgumentNullException. An empty array gives an empty list, and duplicate
            ' specifications are kept in order.
            cacheSpecifications = New List(Of CacheProviderSpecification)

            cacheSpecifications.AddRange(specifications)
        End Sub

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="specifications"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal specifications As List(Of CacheProviderSpecification))
            ' The same copy rule as the array overload applies: the caller's list is not held,
            ' Nothing throws ArgumentNullException, and duplicates are kept.
            cacheSpecifications = New List(Of CacheProviderSpecification)

            cacheSpecifications.AddRange(specifications)
        End Sub

        ''' <summary>
        ''' If true, the default cache will be used if the provider specified
        ''' cannot be found.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property [AllowDefault]() As Boolean

    End Class

    ''' <summary>
    '''  A Cache Specification is used to specify where a object of specified type
    '''  should be cached.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CacheProviderSpecification

#Region "New Definitions"

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="cacheObjectType">Type of cache object</param>
        ''' <param name="providerName">Provider name where the specified type should be stored</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal cacheObjectType As Type, ByVal providerName As String)
            ' Neither argument is checked, so a Nothing type or provider name is stored as given.
            Me.ProviderName = providerName
            Me.CacheObjectType = cacheObjectType
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Provider Name 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property [ProviderName]() As String

        ''' <summary>
        ''' Type
        ''' </summary>
        ''' <remarks></remarks>
        Public Property [CacheObjectType]() As Type

#End Region


    End Class


    ''' <summary>
    ''' Provides a common interface of caching
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CacheManager

#Region "New Methods"

#Region "Delete"

        ''' <summary>
        ''' Deletes the object using the remove method
        ''' </summary>
        ''' <typeparam name="T">Type of object being created</typeparam>
        ''' <param name="objectToRemove">Object to remove from the cache</param>
        ''' <param name="removeMethod">Method used to remove object</param>
        ''' <param name="args">Args to be passed into the remove method</param>
        ''' <remarks></remarks>
        Public Shared Sub Delete(Of T As ICacheObject)(ByVal objectToRemove As T, ByVal removeMethod As [Delegate], ByVal ParamArray args() As Object)

            ' Only args reach the delegate. objectToRemove is not passed, so args must carry
            ' whatever the remove method needs. DynamicInvoke throws TargetParameterCountException
            ' or ArgumentException when args do not match the delegate's signature, and wraps any
            ' exception from the target in a TargetInvocationException. A Nothing removeMethod
            ' raises NullReferenceException.
            removeMethod.DynamicInvoke(args)

        End Sub

        ''' <summary>
        ''' Deletes the object using the remove method
        ''' </summary>
        ''' <typeparam name="T">Type of object being created</typeparam>
        ''' <param name="objectToRemove">Object to remove from the cache</param>
        ''' <param name="removeMethod">Method used to remove object</param>
        ''' <param name="args">Args to be passed into the remove method</param>
        ''' <remarks></remarks>
        Public Shared Sub Delete(Of T As ICacheObject)(ByVal context As CacheContext, ByVal objectToRemove As T, ByVal removeMethod As [Delegate], ByVal ParamArray args() As Object)

            ' The context is not consulted, so this call behaves exactly like the overload without
            ' it.
            removeMethod.DynamicInvoke(args)

        End Sub

#End Region

#Region "Clear"

        ''' <summary>
        ''' Clears all items in GOLD's cache
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Sub Clear()

            Return

        End Sub

        ''' <summary>
        ''' Clears all items in GOLD's cache
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Sub Clear(Of T As ICacheObject)(ByVal context As CacheContext)

            Return

        End Sub

#End Region

#Region "ForceRemove"

        ''' <summary>
        ''' Forces the removal of the item specified from the cache
        ''' </summary>
        Public Shared Sub ForceRemove(ByVal absoluteCacheId As String)


        End Sub

#End Region

#Region "Get"

        ''' <summary>
        ''' Get a cached object
        ''' </summary>
        ''' <param name="cacheId">Cache ID</param>
        ''' <remarks></remarks>
        Public Shared Function [Get](Of T As ICacheObject)(ByVal cacheId As String) As T

            ' For a reference type T this yields Nothing. If T is a structure implementing
            ' ICacheObject, it yields that structure's default value, so callers should not test
            ' only for Nothing.
            Return Nothing

        End Function

        ''' <summary>
        ''' Gets a cached object
        ''' </summary>
        ''' <typeparam name="T">Type</typeparam>
        ''' <param name="context">Context</param>
        ''' <param name="cacheId">Cache Id</param>
        ''' <returns>Cache Object</returns>
        ''' <remarks></remarks>
        Public Shared Function [Get](Of T As ICacheObject)(ByVal context As CacheContext, ByVal cacheId As String) As T

            Return Nothing

        End Function

        ''' <summary>
        ''' Gets a cached object
        ''' </summary>
        ''' <typeparam name="T">Type</typeparam>
        ''' <param name="cacheIds">Cache Ids</param>
        ''' <returns>Cache Object</returns>
        ''' <remarks></remarks>
        Public Shared Function [Get](Of T As ICacheObject)(ByVal ParamArray cacheIds() As String) As IDictionary(Of String, T)

            ' This returns Nothing rather than an empty dictionary, so callers must check for
            ' Nothing before enumerating. An empty cacheIds array is accepted.
            Return Nothing

        End Function

        ''' <summary>
        ''' Gets a cached object
        ''' </summary>
        ''' <typeparam name="T">Type</typeparam>
        ''' <param name="context">Context</param>
        ''' <param name="cacheIds">Cache Ids</param>
        ''' <returns>Cache Object</returns>
        ''' <remarks></remarks>
        Public Shared Function [Get](Of T As ICacheObject)(ByVal context As CacheContext, ByVal ParamArray cacheIds() As String) As IDictionary(Of String, T)

            Return Nothing

        End Function


#End Region

#Region "GetAndLock"

        ''' <summary>
        ''' Gets the initialObject, locking the object in the cache so that no other process can get a handle
        ''' on it.
        ''' 
        ''' A corresponding call to PutAndUnlock MUST be made after the GetAndLock method
        ''' </summary>
        ''' <typeparam name="T">Type of object</typeparam>
        ''' <param name="lockHandle">If handle is returned, the cached object is locked.
        ''' If nothing is returned, the required object was not in the cache</param>
        ''' <param name="timeToLock">Amount of time to lock the object before the cache forcibly removes the lock.</param>
        ''' <remarks></remarks>
        Public Shared Function [GetAndLock](Of T As ICacheObject)(ByVal cacheId As String, ByRef lockHandle As DataCacheLockHandle, ByVal timeToLock As Integer) As T

            ' lockHandle is left unchanged. Per the contract above, a Nothing handle means the
            ' object was not found, and a non-Nothing handle must be followed by PutAndUnlock or
            ' Unlock.
            Return Nothing

        End Function

#End Region

#Region "Insert"

        ''' <summary>
        ''' Inserts an object into the cache
        ''' </summary>
        ''' <typeparam name="T">Cache Object</typeparam>
        ''' <param name="cacheObject">Object to insert</param>
        ''' <remarks></remarks>
        Public Shared Sub Insert(Of T As ICacheObject)(ByVal context As CacheContext, ByVal cacheObject As T, ByVal timeSpan As System.TimeSpan)

            Return

        End Sub

        ''' <summary>
        ''' Inserts an object into the cache
        ''' </summary>
        ''' <typeparam name="T">Cache Object</typeparam>
        ''' <param name="cacheObject">Object to insert</param>
        ''' <remarks></remarks>
        Public Shared Sub Insert(Of T As ICacheObject)(ByVal cacheObject As T, ByVal timeSpan As System.TimeSpan)

            Return

        End Sub


        ''' <summary>
        ''' Inserts an object into the cache
        ''' </summary>
        ''' <typeparam name="T">Cache Object</typeparam>
        ''' <param name="cacheObject">Object to insert</param>
        ''' <remarks></remarks>
        Public Shared Sub Insert(Of T As ICacheObject)(ByVal context As CacheContext, ByVal cacheObject As T)

            Return

        End Sub

        ''' <summary>
        ''' Inserts an object into the cache
        ''' </summary>
        ''' <typeparam name="T">Cache Object</typeparam>
        ''' <param name="cacheObject">Object to insert</param>
        ''' <remarks></remarks>
        Public Shared Sub Insert(Of T As ICacheObject)(ByVal cacheObject As T)

            Return

        End Sub

        ''' <summary>
        ''' Inserts an object into the cache not locked
        ''' </summary>
        ''' <typeparam name="T">Cache Object</typeparam>
        ''' <param name="cacheObject">Object to insert</param>
        ''' <remarks></remarks>
        Public Shared Sub InsertNoLock(Of T As ICacheObject)(ByVal cacheObject As T)

            Return

        End Sub

#End Region

#Region "Load"

        ''' <summary>
        ''' This must be called with CacheNoLock* functions and should be used with the SaveAndLock* method
        ''' The flow for ObjectA:
        ''' 1. ObjectA is loaded from the database
        ''' 2. Call ObjectA.Load(initialObject) 
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="context">Context of provider if other than default is needed</param>
        ''' <param name="retrieveMethod">Method to reload the item from storage (if the item is not found in the cache)</param>
        ''' <param name="args">Arguments to pass into the reload method reference</param>
        ''' <remarks></remarks>
        Public Shared Function Load(Of T As ICacheObject)(ByVal context As CacheContext, ByVal cacheId As String, ByVal retrieveMethod As [Delegate], ByVal ParamArray args() As Object) As T

            ' The retrieve method runs on every call and its return value is returned when it is a
            ' T. Otherwise callers receive the default of T, and exceptions from the delegate arrive
            ' wrapped in TargetInvocationException.
            Dim retrieved As Object = retrieveMethod.DynamicInvoke(args)
            If TypeOf retrieved Is T Then Return DirectCast(retrieved, T)

            Return Nothing

        End Function


        ''' <summary>
        ''' Loads the initial object with the cached object, if the cached version
        ''' is found.
        ''' 'This must be called with CacheNoLock* functions and should be used with the SaveAndLock* method
        ''' The flow for ObjectA:
        ''' 1. ObjectA is loaded from the database
        ''' 2. Call ObjectA.Load(initialObject) - 
        '''     * In the object's load method, the key used to retrieve the object from the cache
        '''     is encapsulated by the object, allowing the object to be completely reloaded from
        '''     the database if it is not in cache
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="context">Context of provider if other than default is needed</param>
        ''' <param name="initialObject">The initial object</param>
        ''' <param name="retrieveMethod">Method to reload the item from storage (if the item is not found in the cache)</param>
        ''' <param name="args">Arguments to pass into the reload method reference</param>
        ''' <remarks></remarks>
        Public Shared Sub Load(Of T As ICacheObject)(ByVal context As CacheContext, ByVal initialObject As T, ByVal retrieveMethod As [Delegate], ByVal ParamArray args() As Object)

            ' initialObject is neither passed to the delegate nor modified here, so any loading
            ' must happen through args.
            retrieveMethod.DynamicInvoke(args)

        End Sub


        ''' <summary>
        ''' Loads the initial object with the cached object, if the cached version
        ''' is found.
        ''' 'This must be called with CacheNoLock* functions and should be used with the SaveAndLock* method
        ''' The flow for ObjectA:
        ''' 1. ObjectA is loaded from the database
        ''' 2. Call ObjectA.Load(initialObject) - 
        '''     * In the object's load method, the key used to retrieve the object from the cache
        '''     is encapsulated by the object, allowing the object to be completely reloaded from
        '''     the database if it is not in cache
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="retrieveMethod">Method to reload the item from storage (if the item is not found in the cache)</param>
        ''' <param name="args">Arguments to pass into the reload method reference</param>
        ''' <remarks></remarks>
        Public Shared Function Load(Of T As ICacheObject)(ByVal cacheId As String, ByVal retrieveMethod As [Delegate], ByVal ParamArray args() As Object) As T

            ' As in the context overload, the retrieve method always runs and its result is
            ' returned when it is a T.
            Dim retrieved As Object = retrieveMethod.DynamicInvoke(args)
            If TypeOf retrieved Is T Then Return DirectCast(retrieved, T)

            Return Nothing

        End Function

        ''' <summary>
        ''' Loads the initial object with the cached object, if the cached version
        ''' is found.
        ''' 'This must be called with CacheNoLock* functions and should be used with the SaveAndLock* method
        ''' The flow for ObjectA:
        ''' 1. ObjectA is loaded from the database
        ''' 2. Call ObjectA.Load(initialObject) - 
        '''     * In the object's load method, the key used to retrieve the object from the cache
        '''     is encapsulated by the object, allowing the object to be completely reloaded from
        '''     the database if it is not in cache
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="initialObject">The initial object</param>
        ''' <param name="retrieveMethod">Method to reload the item from storage (if the item is not found in the cache)</param>
        ''' <param name="args">Arguments to pass into the reload method reference</param>
        ''' <remarks></remarks>
        Public Shared Sub Load(Of T As ICacheObject)(ByVal initialObject As T, ByVal retrieveMethod As [Delegate], ByVal ParamArray args() As Object)

            retrieveMethod.DynamicInvoke(args)

        End Sub

#End Region

#Region "PutAndUnlock"

        ''' <summary>
        ''' Puts the value of the LockHandle back into the cache and unlocks the object
        ''' </summary>
        ''' <param name="cacheObject">Object to put into the cache</param>
        ''' <param name="lockHandle">The DataCacheLockHandle obtained from the GetAndLock method</param>
        ''' <remarks></remarks>
        Public Shared Sub PutAndUnlock(ByVal cacheId As String, ByVal cacheObject As Object, ByVal lockHandle As DataCacheLockHandle)

            Return

        End Sub

#End Region

#Region "Reload"

        ''' <summary>
        ''' Reloads an object from the db, replacing whatever is in the cache
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="cacheId">Cache ID</param>
        ''' <param name="retrieveMethod">Method to reload the item from storage</param>
        ''' <param name="args">Args to pass into the reload method</param>
        ''' <remarks></remarks>
        Public Shared Function Reload(Of T As ICacheObject)(ByVal context As CacheContext, ByVal cacheId As String, ByVal retrieveMethod As [Delegate], ByVal ParamArray args() As Object) As T

            ' Every Reload call runs the retrieve method, so each one reaches storage. The
            ' method's result is returned when it is a T.
            Dim retrieved As Object = retrieveMethod.DynamicInvoke(args)
            If TypeOf retrieved Is T Then Return DirectCast(retrieved, T)

            Return Nothing

        End Function


        ''' <summary>
        ''' Reloads an object from the db, replacing whatever is in the cache
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="cacheId">Cache ID</param>
        ''' <param name="retrieveMethod">Method to reload the item from storage</param>
        ''' <param name="args">Args to pass into the reload method</param>
        ''' <remarks></remarks>
        Public Shared Function Reload(Of T As ICacheObject)(ByVal cacheId As String, ByVal retrieveMethod As [Delegate], ByVal ParamArray args() As Object) As T

            Dim retrieved As Object = retrieveMethod.DynamicInvoke(args)
            If TypeOf retrieved Is T Then Return DirectCast(retrieved, T)

            Return Nothing

        End Function

        ''' <summary>
        ''' Reloads an object from the db, replacing whatever is in the cache
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="initialObject">Object to insert</param>
        ''' <param name="retrieveMethod">Method to reload the item from storage</param>
        ''' <param name="args">Args to pass into the reload method</param>
        ''' <remarks></remarks>
        Public Shared Sub Reload(Of T As ICacheObject)(ByVal context As CacheContext, ByVal initialObject As T, ByVal retrieveMethod As [Delegate], ByVal ParamArray args() As Object)

            retrieveMethod.DynamicInvoke(args)

        End Sub

        ''' <summary>
        ''' Reloads an object from the db, replacing whatever is in the cache
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="initialObject">Object to insert</param>
        ''' <param name="retrieveMethod">Method to reload the item from storage</param>
        ''' <param name="args">Args to pass into the reload method</param>
        ''' <remarks></remarks>
        Public Shared Sub Reload(Of T As ICacheObject)(ByVal initialObject As T, ByVal retrieveMethod As [Delegate], ByVal ParamArray args() As Object)

            retrieveMethod.DynamicInvoke(args)

        End Sub

#End Region

#Region "Remove"

        ''' <summary>
        ''' Removes a given ID from the cache
        ''' </summary>
        ''' <param name="cacheId">Cache ID to remove</param>
        ''' <remarks></remarks>
        Public Shared Sub Remove(Of T As ICacheObject)(ByVal cacheId As String)

            Return

        End Sub

        ''' <summary>
        ''' Removes a given ID from the cache
        ''' </summary>
        ''' <param name="cacheId">Cache ID to remove</param>
        ''' <remarks></remarks>
        Public Shared Sub Remove(ByVal cacheId As String, ByVal lockHandle As DataCacheLockHandle)


        End Sub

        ''' <summary>
        ''' Removes a given ID from the cache
        ''' </summary>
        ''' <param name="cacheId">Cache ID to remove</param>
        ''' <remarks></remarks>
        Public Shared Sub Remove(Of T As ICacheObject)(ByVal context As CacheContext, ByVal cacheId As String)


        End Sub


#End Region

#Region "Save"

        ''' <summary>
        ''' saveMethod receives args only, because cacheObject is not passed to it. The return value
        ''' is the default of T, not the saved object.
        ''' </summary>
        Public Shared Function Save(Of T As ICacheObject)(ByVal cacheObject As T, ByVal saveMethod As [Delegate], ByVal ParamArray args() As Object) As T

            saveMethod.DynamicInvoke(args)

            Return Nothing

        End Function

        Public Shared Function Save(Of T As ICacheObject)(ByVal context As CacheContext, ByVal cacheObject As T, ByVal saveMethod As [Delegate], ByVal ParamArray args() As Object) As T

            saveMethod.DynamicInvoke(args)

            Return Nothing

        End Function


#End Region

#Region "Unlock"

        ''' <summary>
        ''' Unlocks the DataCacheLockHandle by releasing the lock
        ''' </summary>
        ''' <param name="lockHandle">DataCacheLockHandle obtained from the SaveAndLock method.
        ''' Determines if object is locked in the cache.</param>
        ''' <remarks></remarks>
        Public Shared Sub Unlock(ByVal cacheId As String, ByVal lockHandle As DataCacheLockHandle)

            Return

        End Sub

#End Region

#End Region

#Region "Properties"

        ''' <summary>
        ''' This shared Boolean is False until assigned, and every caller in the AppDomain sees the
        ''' same value.
        ''' </summary>
        Private Shared _Enabled As Boolean

        Public Shared ReadOnly Property [Enabled]() As Boolean
            Get
                Return CacheManager._Enabled
            End Get
        End Property

#End Region

    End Class
End Namespace
