Option Explicit On
Option Infer Off
Option Strict On

Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace Renvivik
    ''' <summary>
    ''' Serves as a base structure for ContentPoolStruct and ContentPool.
    ''' Represents a set of items.
    ''' </summary>
    <ComVisible(False)>
    Public Interface IItemPool
        Property Id() As Integer
        Property IsContentViewer() As Boolean

        ''' <summary>
        ''' Indicates whether this pool contains passages.
        ''' </summary>
        ''' <value>True if this pool contains passages.</value>
        ReadOnly Property HasPassages() As Boolean

        ReadOnly Property BuildId() As Long

        ''' <summary>
        ''' Used to get the Passages collection.
        ''' </summary>
        ''' <returns>Returns the Passages.</returns>
        ReadOnly Property Passages() As ReadOnlyCollection(Of AdaptivePassageStruct)

        ''' <summary>
        ''' Used to get the Items collection.
        ''' </summary>
        ''' <returns>Returns the Items.</returns>
        ReadOnly Property Items() As ReadOnlyCollection(Of AdaptiveItemStruct)
        ''' <summary>
        ''' The entry point bounds are read-only, while the adjusted difficulty bounds below can be
        ''' set.
        ''' </summary>
        ReadOnly Property MaximumPassageEntryPoint() As Logit
        ReadOnly Property MinimumPassageEntryPoint() As Logit

        Property AdjustedMaximumDifficulty() As Logit
        Property AdjustedMinimumDifficulty() As Logit

        Property UnitId() As Integer

        Property UICulture() As CultureInfo

        ''' <summary>
        ''' Nothing means no starting ability is set, so check HasValue before reading Value, which
        ''' otherwise throws InvalidOperationException.
        ''' </summary>
        Property StartingAbility() As Nullable(Of Decimal)

        ''' <summary>
        ''' Passage and item ids are Long, while the pool Id is an Integer.
        ''' </summary>
        Function GetPassage(ByVal passageId As Long) As AdaptivePassageStruct
        Function RetrieveItem(ByVal itemId As Long) As AdaptiveItemStruct

        ''' <summary>
        ''' Takes and returns a Logit, the same type as ISessionState.SearchProficiency.
        ''' </summary>
        Function AdjustProficiency(ByVal searchProficiency As Logit) As Logit
    End Interface
End Namespace
