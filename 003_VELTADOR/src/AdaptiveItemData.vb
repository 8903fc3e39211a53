''' <summary>
''' Holds one adaptive test item's response, parameters and scores, and AdaptiveItemSort lets a
''' non-generic sort order these items by their Sequence.
''' </summary>
Friend Class AdaptiveItemData
    Public Sequence As Integer
    Public Correct As Boolean
    Public Difficulty As Decimal
    Public Discrimination As Decimal
    Public GuessProbability As Decimal
    Public Strand As Long
    Public Score As Decimal
    Public MaxScore As Decimal
    Public TotalSteps As Integer
    Public Steps() As Decimal
End Class

Friend Class AdaptiveItemSort : Implements System.Collections.IComparer

    ''' <summary>
    ''' Both arguments must be AdaptiveItemData; any other type makes CType throw
    ''' InvalidCastException, and Nothing raises NullReferenceException.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        ' Orders items by ascending Sequence. A negative result puts x first; for example, 3 - 7 =
        ' -4.
        Return CType(x, AdaptiveItemData).Sequence - CType(y, AdaptiveItemData).Sequence
    End Function
End Class
