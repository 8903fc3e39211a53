Namespace Renvivik
    ''' <summary>
    ''' The word count of the passage an adaptive item belongs to within a testlet.
    ''' </summary>
    <Serializable>
    Public Structure AdaptiveItemPassageStruct
        Public Property AdaptiveItemId As Long
        Public Property AdaptiveTestletId As Long
        Public Property PassageWordCount As Integer
    End Structure
End Namespace
