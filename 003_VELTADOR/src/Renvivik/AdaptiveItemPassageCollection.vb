Imports System.Runtime.InteropServices
Imports System.Collections.ObjectModel

Namespace Renvivik

''' <summary>
''' Represents a collection of AdaptiveItemPassageStruct
''' </summary>
<Serializable,
ClassInterface(ClassInterfaceType.None)>
Public Class AdaptiveItemPassageCollection
    Inherits Collection(Of AdaptiveItemPassageStruct)

    ''' <summary>
    ''' Returns the passage word count of the item passage list
    ''' </summary>
    ''' <returns>The passage word count of the item passage list if found, 0 otherwise</returns>
    Public Function GetPassageWordCount(adaptiveItemId As Long, adaptiveTestletId As Long) As Integer

        ' Both ids must match. If several items match, the first one's count is returned. If none
        ' match, FirstOrDefault gives Integer's default, 0.
        Return (From item In Items Where item.AdaptiveItemId = adaptiveItemId AndAlso item.AdaptiveTestletId = adaptiveTestletId Select item.PassageWordCount).FirstOrDefault()

    End Function

End Class

End Namespace
