' Holds the items and passages of one adaptive content build, plus the difficulty bounds used to
' clamp an ability estimate. Items come in through AddItems, which recomputes the pool's build id
' from every held item and throws if more than one build is present. Passages come in through
' AddPassages, which recomputes the lowest and highest passage entry points. IsContentViewer must
' be set before the first item is added, and both adjusted difficulty bounds must be set before
' AdjustProficiency is called. Clone and CopyTo rebuild a pool by replaying those setters and Add
' calls in that order.
Imports System.Collections.ObjectModel
Imports System.Text

Namespace Renvivik

  Public Class ItemPool
    Implements IItemPool
    ''' <summary>
    ''' Only AddItems appends to this list, and after each append every held item must share one
    ''' AdaptiveContentBuildId.
    ''' </summary>
    Private ReadOnly _items As New List(Of AdaptiveItemStruct)()
    Private ReadOnly _passages As New List(Of AdaptivePassageStruct)()
    Private isForContentViewing As Boolean
    ''' <summary>
    ''' Set by SetAdaptiveContentBuildNumber on each non-empty AddItems, and stays 0 while the pool
    ''' holds no items.
    ''' </summary>
    Private _buildId As Long

    ''' <summary>
    ''' Nothing until assigned through the property or copied by Clone/CopyTo; AdjustProficiency
    ''' compares against it, so it must be set first.
    ''' </summary>
    Private _adjustedMaximumDifficulty As Logit

    Private _adjustedMinimumDifficulty As Logit

    ''' <summary>
    ''' Recomputed over all passages by AddPassages, and Nothing until a passage has been added.
    ''' </summary>
    Private _maximumPassageEntryPoint As Logit

    Private _minimumPassageEntryPoint As Logit

    Public Property StartingAbility As Decimal? Implements IItemPool.StartingAbility
    Public Property Id As Integer Implements IItemPool.Id
    ''' <summary>
    ''' The setter throws once any item is present, so callers, Clone and CopyTo included, must
    ''' assign this before AddItems.
    ''' </summary>
    Public Property IsContentViewer As Boolean Implements IItemPool.IsContentViewer
      Set(value As Boolean)
        If _items.Count > 0 Then Throw New Exception("Items already in pool")
        isForContentViewing = value
      End Set
      Get
        Return isForContentViewing
      End Get

    End Property

    Public ReadOnly Property HasPassages As Boolean Implements IItemPool.HasPassages
      Get
        Return _passages.Count > 0
      End Get
    End Property


    Public ReadOnly Property BuildId As Long Implements IItemPool.BuildId
      Get
        Return _buildId
      End Get
    End Property

    Public ReadOnly Property Passages As ReadOnlyCollection(Of AdaptivePassageStruct) Implements IItemPool.Passages
      Get
        ' The wrapper is over the live list rather than a copy, so passages added later show
        ' through a collection returned earlier.
        Return New ReadOnlyCollection(Of AdaptivePassageStruct)(_passages)
      End Get
    End Property

    Public ReadOnly Property Items As ReadOnlyCollection(Of AdaptiveItemStruct) Implements IItemPool.Items
      Get
        Return New ReadOnlyCollection(Of AdaptiveItemStruct)(_items)
      End Get
    End Property

    Public ReadOnly Property Item(index As Integer) As AdaptiveItemStruct
      Get
        ' Indexes the list directly, so an index outside 0 to Count - 1 throws the list's
        ' out-of-range exception.
        Return _items(index)
      End Get
    End Property


    Public ReadOnly Property MaximumPassageEntryPoint As Logit Implements IItemPool.MaximumPassageEntryPoint
      Get
        Return _maximumPassageEntryPoint
      End Get
    End Property

    Public ReadOnly Property MinimumPassageEntryPoint As Logit Implements IItemPool.MinimumPassageEntryPoint
      Get
        Return _minimumPassageEntryPoint
      End Get
    End Property

    Public Property AdjustedMaximumDifficulty As Logit Implements IItemPool.AdjustedMaximumDifficulty

      Set(value As Logit)
        ' Rejecting Nothing and meaningless values here keeps the bound usable by
        ' AdjustProficiency, whose comparisons need a real logit.
        If value Is Nothing Then Throw New Exception("value")
        If value.IsMeaningless Then Throw New Exception("value cannot be meaningless.")
        _adjustedMaximumDifficulty = value
      End Set

      Get
        Return _adjustedMaximumDifficulty
      End Get
    End Property


    Public Property AdjustedMinimumDifficulty As Logit Implements IItemPool.AdjustedMinimumDifficulty

      Set(value As Logit)
        If value Is Nothing Then Throw New Exception("value")
        If value.IsMeaningless Then Throw New Exception("value cannot be meaningless.")
        _adjustedMinimumDifficulty = value
      End Set

      Get
        Return _adjustedMinimumDifficulty
      End Get
    End Property


    Public Property UnitId As Integer Implements IItemPool.UnitId

    Public Property UICulture As Globalization.CultureInfo Implements IItemPool.UICulture


    ''' <summary>
    ''' Returns string that describes this pool.
    ''' </summary>
    Public Overrides Function ToString() As String
      ' Produces text such as "AdaptiveContentBuildId=7, UICulture=en-US, UnitId=3,
      ' IsContentViewer=False (ItemCount=10, PassageCount=2)".
      Dim description = New StringBuilder()
      description.Append("AdaptiveContentBuildId=")
      description.Append(BuildId)
      description.Append(", UICulture=")
      description.Append(If(UICulture IsNot Nothing, UICulture.Name, "(default)"))
      description.Append(", UnitId=")
      description.Append(UnitId)
      description.Append(", IsContentViewer=")
      description.Append(IsContentViewer)
      description.Append(" (ItemCount=")
      description.Append(_items.Count)
      description.Append(", PassageCount=")
      description.Append(_passages.Count)
      description.Append(")")
      Return description.ToString()
    End Function

    ''' <summary>
    ''' Used to retrieve a passage by id. Returns Nothing when the requested passage isn't found.
    ''' </summary>
    Public Function GetPassage(passageId As Long) As AdaptivePassageStruct Implements IItemPool.GetPassage
      ' Linear scan that returns the first passage with a matching id, or the type's default when
      ' none matches.
      Return _passages.Where(Function(passage) passage.Id = passageId).FirstOrDefault()
    End Function

    ''' <summary>
    ''' this function retrieve the item
    ''' </summary>
    Public Function RetrieveItem(itemId As Long) As AdaptiveItemStruct Implements IItemPool.RetrieveItem
      Return _items.Where(Function(item) item.Id = itemId).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Add the collection of items.
    ''' </summary>
    Public Sub AddItems(itemsToBeAdded As ICollection(Of AdaptiveItemStruct))
      ' An empty collection is ignored, which leaves the build id as it was.
      If itemsToBeAdded.Count > 0 Then
        _items.AddRange(itemsToBeAdded)
        ' The check runs over the whole list after the append. Items from builds 7, 7, 9 in one
        ' batch throw, and so does a batch from build 9 added to a pool that already holds build
        ' 7.
        If Not SetAdaptiveContentBuildNumber() Then Throw New Exception("Cannot add items from more than one build to the same item pool.")
      End If
    End Sub


    Public Sub AddPassages(passagesToBeAdded As ICollection(Of AdaptivePassageStruct))
      ' A Nothing argument is skipped silently, and the entry points keep their old values.
      If passagesToBeAdded IsNot Nothing Then
        _passages.AddRange(passagesToBeAdded)

        ' Set the maximum and minimum entry points.
        Dim entryPoints = _passages.Select(Function(adaptivePassage) adaptivePassage.EntryPoint)
        ' Stays false only when no passages are held at all; then both entry points remain
        ' Nothing.
        If entryPoints.Count > 0 Then
          ' Min and Max order by the logits' IComparable value. For example, entry points -1.2,
          ' 0.5 and 2.0 give a minimum of -1.2 and a maximum of 2.0.
          _minimumPassageEntryPoint = entryPoints.Min()
          _maximumPassageEntryPoint = entryPoints.Max()
        End If
      End If
    End Sub

    ''' <summary>
    ''' Set the adaptive content build identification number for this pool.
    ''' </summary>
    ''' <returns>True when all items of the pool are from the same adaptive content build.</returns>
    Private Function SetAdaptiveContentBuildNumber() As Boolean
      ' The distinct query is deferred, so it is run once for FirstOrDefault and again for Count.
      Dim uniqueAdaptiveContentBuildIds = _items.Select(Function(item) item.AdaptiveContentBuildId).Distinct()
      ' Takes the first distinct build in list order, which is the first item's build. With builds
      ' 7, 7, 9, _buildId becomes 7 and the function returns False.
      _buildId = uniqueAdaptiveContentBuildIds.FirstOrDefault()
      Return uniqueAdaptiveContentBuildIds.Count() = 1
    End Function

    Public Function AdjustProficiency(searchProficiency As Logit) As Logit Implements IItemPool.AdjustProficiency
      ' Clamps into [AdjustedMinimumDifficulty, AdjustedMaximumDifficulty]. With bounds -3.0 and
      ' 3.0, an input of 4.2 returns the stored maximum object, -5.0 returns the minimum, and -0.5
      ' is returned unchanged.
      If searchProficiency > AdjustedMaximumDifficulty Then
        Trace.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "Adjusted search proficiency downward from {0:F6} to maximum item pool difficulty of {1:F6}", searchProficiency, AdjustedMaximumDifficulty))
        Return AdjustedMaximumDifficulty
      End If
      If searchProficiency < AdjustedMinimumDifficulty Then
        Trace.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "Adjusted search proficiency upward from {0:F6} to minimum item pool difficulty of {1:F6}", searchProficiency, AdjustedMinimumDifficulty))
        Return AdjustedMinimumDifficulty
      End If
      Trace.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "The search proficiency ({0:F6}) is within the adjusted minimum ({1:F6}) and maximum ({2:F6}) item pool difficulties.", searchProficiency, AdjustedMinimumDifficulty, AdjustedMaximumDifficulty))
      Return searchProficiency
    End Function

#Region " Caching "

    Public ReadOnly Property CacheId As String
      Get
        ' Combines the runtime type's full name with Id, so two pools of the same type with the
        ' same Id share one cache key.
        Return $"{Me.GetType().FullName}:{Id}"
      End Get
    End Property

    Public ReadOnly Property IsCacheable As Boolean
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property CacheLife As Integer
      Get
        Return 43200
      End Get
    End Property

    Public Sub PrepareForCache()
    End Sub

#End Region

    Public Sub CopyTo(objectToCopyTo As Object)
      ' The target must be an ItemPool and must hold no items yet, because assigning
      ' IsContentViewer on a pool with items throws. Items and passages are appended to anything
      ' the target already holds.
      CType(objectToCopyTo, ItemPool)._adjustedMaximumDifficulty = _adjustedMaximumDifficulty
      CType(objectToCopyTo, ItemPool)._adjustedMinimumDifficulty = _adjustedMinimumDifficulty
      CType(objectToCopyTo, ItemPool).IsContentViewer = IsContentViewer
      CType(objectToCopyTo, ItemPool).UICulture = UICulture
      CType(objectToCopyTo, ItemPool).UnitId = UnitId
      CType(objectToCopyTo, ItemPool).AddItems(Items)
      CType(objectToCopyTo, ItemPool).AddPassages(Passages)
    End Sub

    Public Function Clone() As Object
      ' The initializer sets IsContentViewer before AddItems, which is the order the setter needs.
      ' Id and StartingAbility are not carried over.
      Dim pool = New ItemPool() With {
        ._adjustedMaximumDifficulty = _adjustedMaximumDifficulty,
        ._adjustedMinimumDifficulty = _adjustedMinimumDifficulty,
        .IsContentViewer = IsContentViewer,
        .UICulture = UICulture,
        .UnitId = UnitId
      }
      ' The clone's build id and entry points are recomputed by these Add calls rather than
      ' copied, and a source with no items leaves the clone's build id at 0.
      pool.AddItems(Items)
      pool.AddPassages(Passages)
      Return pool
    End Function

  End Class

End Namespace
