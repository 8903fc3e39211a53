Imports System.Collections.Generic

Namespace Renvivik
    <Serializable()>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    Public Class ItemHistoryCollection
        Inherits Stack(Of Long)

        ''' <summary>
        ''' Recomputed on every read by walking every pushed value, so cost grows with stack size;
        ''' an empty stack returns 0.
        ''' </summary>
        Public ReadOnly Property Sum As Long
            Get
                ' ToArray copies newest first, an order that cannot change the total.
                Dim values As Long() = ToArray()
                Dim total As Long = 0
                For Each value As Long In values
                    ' Pushing 5 then 7 gives 12.
                    total += value
                Next

                Return total
            End Get
        End Property

        ''' <summary>
        ''' Add pushes, so enumeration and Pop yield the newest item first.
        ''' </summary>
        Public Overloads Sub Add(ByVal item As Long)
            Push(item)
        End Sub

    End Class
End Namespace
