' Picks the norm period or periods that cover a test's start and end dates, leaving the coverage
' test to each period's IsInRange. Find expects at most one covering period and throws on overlap.
' FindAll accepts overlap and returns every match. Both reject an end date earlier than the start,
' but they throw different exception types.
Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace Renvivik

    <System.Runtime.InteropServices.ComVisible(False)>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    Public Class NormPeriodCollection
        Inherits Collection(Of NormPeriod)

        Public Function Find(ByVal testStartAt As Date, ByVal testEndAt As Date) As NormPeriod
            ' Equal start and end dates pass this check.
            If testEndAt < testStartAt Then
                Throw New Exception(
                        String.Format("testEndAt Parameter {0} {1}",
                                      testEndAt.ToString(),
                                      String.Format(CultureInfo.InvariantCulture,
                                                    "Must be greater than or equal to ""{0}"".",
                                                    testStartAt)
                                      )
                        )
            End If
            ' The query is deferred, so it is run again for the count, for the two ids in the
            ' error message and for the final FirstOrDefault.
            Dim matches = (From normPeriod In Me Where normPeriod.IsInRange(testStartAt, testEndAt) Select normPeriod)
            ' Overlapping periods are treated as a data error: two or more matches throw and name
            ' the first two ids, one match is returned, and no match gives Nothing.
            If matches.Count > 1 Then
                Throw New Exception(
                        String.Format(CultureInfo.InvariantCulture,
                                    "Found more than one norm period for a test that started at {0} and ended at {1}. Norm period {2} was detected first, but {3} also matches.",
                                    testStartAt.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                                    testEndAt.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                                    matches.Skip(0).Take(1).First().Id,
                                    matches.Skip(1).Take(1).First().Id
                                    )
                    )
            End If
            Return matches.FirstOrDefault
        End Function

        ''' <summary>
        ''' Finds All Norm periods that the test start and end date are between it start and end periods.
        ''' </summary>
        ''' <param name="testStartAt">Test Start date</param>
        ''' <param name="testEndAt">Test End date</param>
        ''' <returns>List(of NormPeriod)</returns>
        Public Function FindAll(ByVal testStartAt As Date, ByVal testEndAt As Date) As List(Of NormPeriod)

            If testEndAt < testStartAt Then
                Throw New ArgumentOutOfRangeException("testEndAt",
                                testEndAt,
                                String.Format(CultureInfo.InvariantCulture,
                                            "Must be greater than or equal to ""{0}"".",
                                            testStartAt)
                )
            End If

            Dim matches = (From normPeriod In Me Where normPeriod.IsInRange(testStartAt, testEndAt) Select normPeriod)

            ' No match yields Nothing rather than an empty list, so callers must check for it;
            ' NormPercentileCollection.FindLatest returns Nothing when it is handed Nothing.
            If matches.Any() Then
                Return matches.ToList()
            Else
                Return Nothing
            End If

        End Function

    End Class

End Namespace
