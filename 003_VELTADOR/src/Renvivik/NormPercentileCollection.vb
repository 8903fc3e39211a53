' Groups norm percentile rows by grade level and answers which percentile a scaled score reaches.
' Add builds one list per grade on first use. Both lookups start from that grade's list, filter by
' norm period and area, and keep only rows whose minimum scaled score is at or below the score.
' Find reports a single percentile value and uses 255 as a not-found sentinel. FindLatest tries
' several norm periods, highest id first, and returns the row itself.
Namespace Renvivik

    <System.Runtime.InteropServices.ComVisible(False)>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    Public Class NormPercentileCollection
        Inherits Dictionary(Of GradeLevel, List(Of NormPercentile))

        ''' <summary>
        ''' Sentinel returned by Find when the grade, period or area has no qualifying row, so
        ''' callers compare against it instead of checking for Nothing.
        ''' </summary>
        Public Shared ReadOnly Property PercentileNotFound As Byte
            Get
                Return 255
            End Get
        End Property

        Public Overloads Sub Add(ByVal grade As GradeLevel, ByVal value As NormPercentile)
            If grade Is Nothing Then
                Throw New Exception("Parameter " & NameOf(grade) & " must not be null")
            End If
            If value Is Nothing Then
                Throw New Exception("Parameter item must not be null")
            End If

            ' Rows for a grade accumulate in insertion order and duplicates are kept; FindLatest
            ' depends on that order.
            If Not ContainsKey(grade) Then
                MyBase.Add(grade, New List(Of NormPercentile))
            End If
            Me(grade).Add(value)

        End Sub

        Public Function Find(ByVal normPeriodId As Integer,
                             ByVal areaId As Integer,
                             ByVal gradeLevel As GradeLevel,
                             ByVal scaledScore As ScaledScore) As Byte

            If gradeLevel Is Nothing Then
                Throw New Exception(String.Format("Parameter {0} may not be null.", NameOf(gradeLevel)))
            End If
            If scaledScore Is Nothing Then
                Throw New Exception(String.Format("Parameter {0} may not be null.", NameOf(scaledScore)))
            End If

            If Not ContainsKey(gradeLevel) Then Return PercentileNotFound

            Dim percentile = (From normPercentile In Me(gradeLevel)
                Where normPercentile.NormPeriodId = normPeriodId
                Where normPercentile.AreaId = areaId
                Where normPercentile.MinimumScaledScore <= scaledScore
                            Select percentileValue = normPercentile.Percentile)

            ' Example: rows with minimums 400, 450 and 500 carry percentiles 30, 50 and 70. A
            ' score of 470 qualifies the first two rows, so the highest percentile, 50, is
            ' returned.
            If percentile.Count = 0 Then
                Return PercentileNotFound
            Else
                Return percentile.Max()
            End If

        End Function

        ''' <summary>
        ''' Finds the latest Percentile for the normPeriodList.
        ''' </summary>
        ''' <param name="normPeriodList">The norm periods to search; they are searched by id in descending order.</param>
        ''' <returns>The norm percentile or default value if unable to find one</returns>
        Public Function FindLatest(ByVal normPeriodList As List(Of NormPeriod),
             ByVal areaId As Integer,
             ByVal gradeLevel As GradeLevel,
             ByVal scaledScore As ScaledScore) As NormPercentile

            If gradeLevel Is Nothing Then
                Throw New Exception(String.Format("Parameter {0} may not be null.", NameOf(gradeLevel)))
            End If
            If scaledScore Is Nothing Then
                Throw New Exception(String.Format("Parameter {0} may not be null.", NameOf(scaledScore)))
            End If
            If normPeriodList Is Nothing Then Return Nothing
            If Not ContainsKey(gradeLevel) Then Return Nothing

            ' Sorting into a new list leaves the caller's list untouched. Periods with a higher Id
            ' are tried first, and the first period with any qualifying row ends the search.
            normPeriodList = normPeriodList.OrderByDescending(Function(np) np.Id).ToList

            ' Get and save the percentile
            For Each normPeriod In normPeriodList
                ' Try to get the percentile score.
                Dim percentile = (From normPercentile In Me(gradeLevel)
                        Where normPercentile.NormPeriodId = normPeriod.Id
                        Where normPercentile.AreaId = areaId
                        Where normPercentile.MinimumScaledScore <= scaledScore
                            Select normPercentile)


                ' Takes the last qualifying row in insertion order rather than the highest
                ' percentile as Find does, so the result depends on how rows were added.
                If percentile.Any Then Return percentile.LastOrDefault
            Next

            Return Nothing

        End Function


    End Class

End Namespace
