' Finds the one testing window for a customer that covers a test's dates in a given area. Each
' window's IsInRange decides coverage for the dates and the area, and the customer filter is
' applied here. A reversed date range is rejected before any search.
Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace Renvivik

    <System.Runtime.InteropServices.ComVisible(False)>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    Public Class TestingWindowCollection
        Inherits Collection(Of TestingWindow)

        Public Function Find(ByVal customerId As Integer, ByVal testStartAt As Date,
                             ByVal testEndAt As Date, ByVal areaId As Integer) As TestingWindow
            If testEndAt < testStartAt Then
                Throw New Exception(
                        "testEndAt Parameter " & testEndAt.ToString() & " " &
                        String.Format(CultureInfo.InvariantCulture,
                                      "Must be greater than or equal to ""{0}"".",
                                      testStartAt)
                        )
            End If

            ' The query is deferred, so it is enumerated again for the count, for the ids in the
            ' error message and for the returned value.
            Dim matches = (From testingWindows In Items
                           Where testingWindows.IsInRange(testStartAt, testEndAt, areaId)
                           Where testingWindows.CustomerId = customerId
                           Select testingWindows)

            ' More than one matching window throws and names the first two ids. Exactly one match
            ' is returned, and no match gives Nothing.
            If matches.Count > 1 Then
                Throw New Exception(
                        String.Format(CultureInfo.InvariantCulture,
                                    "Found more than one testing windows for a test that started at {0} and ended at {1}. Testing window {2} was detected first, but {3} also matches.",
                                    testStartAt.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                                    testEndAt.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                                    matches.Skip(0).Take(1).First().Id,
                                    matches.Skip(1).Take(1).First().Id
                                    )
                    )
            End If
            Return matches.FirstOrDefault
        End Function

    End Class

End Namespace
