' Provides Boolean helper functions for scoring scripts through COM. One counts true values among
' up to fifty optional arguments; the other two compare a comma-separated list of numeric answers
' against a range specification such as "1-3,7". answerDoesNotExceed checks that every answer lies
' inside the ranges, while answerFills checks that every number in the ranges appears in the
' answer. Each function logs any exception as a warning and rethrows it wrapped in a new exception
' whose message is the function name.
Imports System.Runtime.InteropServices

<ComVisible(True), ClassInterface(ClassInterfaceType.None)>
Public Class ScriptedScoringGlobal
    ''' <summary>
    ''' Returns True as soon as the count of true arguments reaches minimumNumberTrue. Arguments are
    ''' scanned in order and scanning stops at the first one left as Nothing, so minTrue(2, True,
    ''' False, True) is True while minTrue(2, True, Nothing, True) is False. Values go through
    ''' Convert.ToBoolean, so nonzero numbers count as true and a string other than True or False
    ''' throws.
    ''' </summary>
    Public Function minTrue(minimumNumberTrue As Integer, Optional ByVal boolVal1 As Object = Nothing, Optional ByVal boolVal2 As Object = Nothing, Optional ByVal boolVal3 As Object = Nothing, Optional ByVal boolVal4 As Object = Nothing, Optional ByVal boolVal5 As Object = Nothing, Optional ByVal boolVal6 As Object = Nothing, Optional ByVal boolVal7 As Object = Nothing, Optional ByVal boolVal8 As Object = Nothing, Optional ByVal boolVal9 As Object = Nothing, Optional ByVal boolVal10 As Object = Nothing, Optional ByVal boolVal11 As Object = Nothing, Optional ByVal boolVal12 As Object = Nothing, Optional ByVal boolVal13 As Object = Nothing, Optional ByVal boolVal14 As Object = Nothing, Optional ByVal boolVal15 As Object = Nothing, Optional ByVal boolVal16 As Object = Nothing, Optional ByVal boolVal17 As Object = Nothing, Optional ByVal boolVal18 As Object = Nothing, Optional ByVal boolVal19 As Object = Nothing, Optional ByVal boolVal20 As Object = Nothing, Optional ByVal boolVal21 As Object = Nothing, Optional ByVal boolVal22 As Object = Nothing, Optional ByVal boolVal23 As Object = Nothing, Optional ByVal boolVal24 As Object = Nothing, Optional ByVal boolVal25 As Object = Nothing, Optional ByVal boolVal26 As Object = Nothing, Optional ByVal boolVal27 As Object = Nothing, Optional ByVal boolVal28 As Object = Nothing, Optional ByVal boolVal29 As Object = Nothing, Optional ByVal boolVal30 As Object = Nothing, Optional ByVal boolVal31 As Object = Nothing, Optional ByVal boolVal32 As Object = Nothing, Optional ByVal boolVal33 As Object = Nothing, Optional ByVal boolVal34 As Object = Nothing, Optional ByVal boolVal35 As Object = Nothing, Optional ByVal boolVal36 As Object = Nothing, Optional ByVal boolVal37 As Object = Nothing, Optional ByVal boolVal38 As Object = Nothing, Optional ByVal boolVal39 As Object = Nothing, Optional ByVal boolVal40 As Object = Nothing, Optional ByVal boolVal41 As Object = Nothing, Optional ByVal boolVal42 As Object = Nothing, Optional ByVal boolVal43 As Object = Nothing, Optional ByVal boolVal44 As Object = Nothing, Optional ByVal boolVal45 As Object = Nothing, Optional ByVal boolVal46 As Object = Nothing, Optional ByVal boolVal47 As Object = Nothing, Optional ByVal boolVal48 As Object = Nothing, Optional ByVal boolVal49 As Object = Nothing, Optional ByVal boolVal50 As Object = Nothing) As Boolean
        Dim intCount As Integer = 0
        Try
            Dim objArray() As Object = {boolVal1, boolVal2, boolVal3, boolVal4, boolVal5, boolVal6, boolVal7, boolVal8, boolVal9, boolVal10, boolVal11, boolVal12, boolVal13, boolVal14, boolVal15, boolVal16, boolVal17, boolVal18, boolVal19, boolVal20, boolVal21, boolVal22, boolVal23, boolVal24, boolVal25, boolVal26, boolVal27, boolVal28, boolVal29, boolVal30, boolVal31, boolVal32, boolVal33, boolVal34, boolVal35, boolVal36, boolVal37, boolVal38, boolVal39, boolVal40, boolVal41, boolVal42, boolVal43, boolVal44, boolVal45, boolVal46, boolVal47, boolVal48, boolVal49, boolVal50}

            If objArray.Length > 0 Then
                For intIndex As Integer = 0 To objArray.GetUpperBound(0)
                    If objArray(intIndex) Is Nothing Then
                        Exit For
                    End If
                    If Convert.ToBoolean(objArray(intIndex)) Then
                        intCount += 1
                        ' Checked only after a true value is counted, so a minimum of 0 or less
                        ' still needs at least one true argument before True is returned.
                        If intCount >= minimumNumberTrue Then
                            Return True
                        End If
                    End If
                Next intIndex
            End If

            ' Reached when the arguments run out, or hit Nothing, before enough true values were
            ' counted.
            minTrue = False

        Catch ex As Exception
            Utility.LogException("minTrue", ex, EventLogEntryType.Warning, 1001, ".")
            ' The original exception is kept as the InnerException after being logged.
            Throw New Exception("minTrue", ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the set of allowed values from the range and returns False if any answer entry falls
    ''' outside it. With range "1-3,7" the allowed values are 1, 2, 3 and 7, so answer "2,7" is True
    ''' and "2,4" is False.
    ''' </summary>
    Public Function answerDoesNotExceed(answer As String, range As String) As Boolean
        Dim arrAnswer() As String = Nothing
        Dim intIndex, intLength As Integer
        Dim arrRange() As String = Nothing
        Dim intIndexRange, intLengthRange As Integer
        Dim arrValid() As Integer = Nothing
        Dim intValidCount As Integer = -1
        Dim intNextValidCount As Integer = -1
        Dim arrRangeSplit() As String = Nothing

        Try

            ' If the answer or range is null or empty, then return a false
            If String.IsNullOrEmpty(answer) OrElse String.IsNullOrEmpty(range) Then
                ' An empty answer counts as a failure here, whereas answerFills checks the range
                ' first.
                Return False
            End If

            ' Decode the answer
            arrAnswer = answer.Split(",".ToCharArray)

            ' Decode the original range
            arrRange = range.Split(",".ToCharArray)
            intLengthRange = arrRange.GetUpperBound(0)
            intLength = arrAnswer.GetUpperBound(0)

            ' Put the range in an array
            If intLengthRange >= 0 Then
                For intIndexRange = 0 To intLengthRange
                    arrRangeSplit = arrRange(intIndexRange).Split("-".ToCharArray)

                    ' These defaults put high below low, so a segment that is not numeric adds no
                    ' values.
                    Dim intLow = 0
                    Dim intHigh = -1

                    ' If this is a range, process it
                    If arrRangeSplit.GetUpperBound(0) >= 1 AndAlso Utility.IsStringNumeric(arrRangeSplit(0), Nothing) AndAlso Utility.IsStringNumeric(arrRangeSplit(1), Nothing) Then
                        intLow = Convert.ToInt32(arrRangeSplit(0))
                        intHigh = Convert.ToInt32(arrRangeSplit(1))

                    ElseIf arrRangeSplit.GetUpperBound(0) >= 0 AndAlso Utility.IsStringNumeric(arrRangeSplit(0), Nothing) Then

                        intLow = Convert.ToInt32(arrRangeSplit(0))
                        intHigh = intLow

                    End If

                    ' If we have a range, then process it
                    If (intHigh >= intLow) Then

                        ' intValidCount holds the last valid index and starts at -1, so after
                        ' "1-3" it is 2 and the array has three slots; after "7" it becomes 3 and
                        ' the array grows to four.
                        intValidCount += (intHigh - intLow + 1)

                        ReDim Preserve arrValid(intValidCount)

                        For intRangeIndex As Integer = intLow To intHigh
                            intNextValidCount += 1
                            arrValid(intNextValidCount) = intRangeIndex
                        Next

                    End If

                Next intIndexRange

            End If

            ' If the answer is not listed within
            ' the range then return a false
            If intLength >= 0 Then

                ' Sorted because ranges may be listed in any order and BinarySearch needs
                ' ascending order. If no segment parsed, arrValid is still Nothing and this call
                ' throws, which the Catch logs and rethrows.
                Array.Sort(arrValid)

                For intIndex = 0 To intLength
                    ' Each answer entry must parse as an integer; an entry that does not makes
                    ' Convert.ToInt32 throw into the Catch.
                    If Array.BinarySearch(arrValid, Convert.ToInt32(arrAnswer(intIndex))) < 0 Then
                        Return False
                    End If

                Next intIndex

            End If

            Return True

        Catch ex As Exception
            Utility.LogException("answerDoesNotExceed", ex, EventLogEntryType.Warning, 1001, ".")
            Throw New Exception("answerDoesNotExceed", ex)
        End Try
    End Function


    ''' <summary>
    ''' Returns True when every number covered by the range appears among the answer entries, so
    ''' extra answers do not matter. With range "1-3", answer "3, 1,2" is True and "1,3" is False
    ''' because 2 is missing.
    ''' </summary>
    Public Function answerFills(answer As String, range As String) As Boolean
        Dim arrAnswer() As String = Nothing
        Dim intIndex, intLength As Integer
        Dim arrRange() As String = Nothing
        Dim intIndexRange, intLengthRange As Integer
        Dim arrRangeSplit() As String = Nothing

        Try

            ' If the range is null or empty, then return true, because any answer
            ' will fill nothing
            If String.IsNullOrEmpty(range) Then
                ' Checked before the answer, so an empty range gives True even for an empty
                ' answer.
                Return True
            End If

            ' If the answer is null or empty, then return false because nothing
            ' will not fill anything
            If String.IsNullOrEmpty(answer) Then
                Return False
            End If

            ' Decode the answer
            arrAnswer = answer.Replace(" ", "").Split(",".ToCharArray)

            ' Decode the original.
            arrRange = range.Split(",".ToCharArray)
            intLength = arrAnswer.GetUpperBound(0)
            intLengthRange = arrRange.GetUpperBound(0)

            ' Check every value of the range against the answer
            If intLengthRange >= 0 AndAlso intLength >= 0 Then
                ' The answer has its spaces removed and its entries sorted as strings, so
                ' BinarySearch can look up CStr of each range value. The match is textual, so an
                ' entry such as "02" does not count as 2.
                Array.Sort(arrAnswer)

                For intIndexRange = 0 To intLengthRange
                    arrRangeSplit = arrRange(intIndexRange).Split("-".ToCharArray)

                    ' As in answerDoesNotExceed, an unparsable segment leaves high below low, and
                    ' the loop below runs zero times.
                    Dim intLow = 0
                    Dim intHigh = -1

                    ' If this is a range, process it
                    If arrRangeSplit.GetUpperBound(0) >= 1 AndAlso Utility.IsStringNumeric(arrRangeSplit(0), Nothing) AndAlso Utility.IsStringNumeric(arrRangeSplit(1), Nothing) Then
                        intLow = Convert.ToInt32(arrRangeSplit(0))
                        intHigh = Convert.ToInt32(arrRangeSplit(1))

                    ElseIf arrRangeSplit.GetUpperBound(0) >= 0 AndAlso Utility.IsStringNumeric(arrRangeSplit(0), Nothing) Then

                        intLow = Convert.ToInt32(arrRangeSplit(0))
                        intHigh = intLow

                    End If

                    For intRangeIndex As Integer = intLow To intHigh
                        If Array.BinarySearch(arrAnswer, CStr(intRangeIndex)) < 0 Then
                            ' The first range value missing from the answer ends the check.
                            Return False
                        End If
                    Next

                Next intIndexRange

            End If

            Return True

        Catch ex As Exception
            Utility.LogException("answerFills", ex, EventLogEntryType.Warning, 1001, ".")
            Throw New Exception("answerFills", ex)
        End Try
    End Function

End Class
