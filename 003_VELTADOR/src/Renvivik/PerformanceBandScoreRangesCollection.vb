' Maps a scaled score to a performance band label. Bands are scanned from the highest FromScore
' down, and the first band whose bounds the score meets supplies the label. Collection order
' therefore matters only between bands with equal FromScore, which keep their insertion order. The
' constructor fixes whether the bands are custom, and that decides whether an upper bound is
' checked.
Imports System.Collections.ObjectModel

Namespace Renvivik

    <System.Runtime.InteropServices.ComVisible(False)>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    Public Class PerformanceBandScoreRangesCollection
        Inherits Collection(Of PerformanceBandScoreRanges)


        Public Sub New(ByVal isCustomBands As Boolean)
            _IsCustomBands = isCustomBands
        End Sub

        ''' <summary>
        ''' Determines if this collection is for custom Performance Bands
        ''' </summary>
        Public ReadOnly Property IsCustomBands As Boolean

        Public ReadOnly Property TestingWindowId As Integer?
        Public ReadOnly Property NormPeriodId As Integer?

        Public Function PerformanceBandLabelGet(ByVal scaledScore As Integer, ByVal testStartAt As Date,
                            ByVal testEndAt As Date) As String

            If testEndAt < testStartAt Then
                Throw New Exception(
                        String.Format("testEndAt Parameter {0} {1}",
                                      testEndAt.ToShortDateString(),
                                      String.Format(Globalization.CultureInfo.InvariantCulture,
                                                    "Must be greater than or equal to ""{0}"".",
                                                    testStartAt)
                                      )
                        )
            End If

            For Each performanceBand In Items.OrderByDescending(Function(band) band.FromScore)

                ' Custom bands are open-ended thresholds where only FromScore is tested. With
                ' custom bands at 600, 500 and 400, a score of 550 gets the 500 label. A score of
                ' exactly 500 falls through to the 400 band when the 500 band's OrEqualTo is
                ' false.
                If IsCustomBands Then

                    If performanceBand.OrEqualTo Then
                        If scaledScore >= performanceBand.FromScore Then
                            Return performanceBand.Label
                        End If
                    Else
                        If scaledScore > performanceBand.FromScore Then
                            Return performanceBand.Label
                        End If
                    End If

                Else

                    ' Standard bands test both bounds. OrEqualTo makes both ends inclusive,
                    ' otherwise both ends are exclusive, so a 400 to 500 band without it rejects
                    ' both 400 and 500.
                    If performanceBand.OrEqualTo Then
                        If scaledScore >= performanceBand.FromScore AndAlso
                            scaledScore <= performanceBand.ToScore Then
                            Return performanceBand.Label
                        End If
                    Else
                        If scaledScore > performanceBand.FromScore AndAlso
                            scaledScore < performanceBand.ToScore Then
                            Return performanceBand.Label
                        End If
                    End If
                End If

            Next

            ' An empty string, not Nothing, signals that no band matched.
            Return String.Empty
        End Function


    End Class


End Namespace
