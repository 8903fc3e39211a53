''' <summary>
''' Reports the top-level windows that open and close while an Office application runs, for the
''' dialog detection in MOS. Windows' window hooks cannot be had here, so the windows watched are
''' the open forms of this process (Windows Forms), compared with the last look on each
''' FireWindowThread. One instance is shared until ShutdownInstance.
''' </summary>
Public Class WindowHookNet

    Public Delegate Sub WindowHookDelegate(ByVal sender As Object, ByVal e As WindowHookEventArgs)

    Public Event WindowCreated As WindowHookDelegate
    Public Event WindowDestroyed As WindowHookDelegate

    Private Shared ReadOnly _lock As New Object
    Private Shared _instance As WindowHookNet = Nothing
    Private _knownWindows As New Dictionary(Of IntPtr, WindowHookEventArgs)

    Public Shared ReadOnly Property Instance As WindowHookNet
        Get
            SyncLock _lock
                If _instance Is Nothing Then _instance = New WindowHookNet()
                Return _instance
            End SyncLock
        End Get
    End Property

    Public Shared Sub ShutdownInstance()
        SyncLock _lock
            _instance = Nothing
        End SyncLock
    End Sub

    Public Shared Function GetClassName(ByVal hWnd As IntPtr) As String
        Dim className As New Text.StringBuilder(256)
        WinAPI.GetClassName(hWnd, className, className.Capacity)
        Return className.ToString()
    End Function

    ''' <summary>
    ''' Raises WindowCreated for each form opened since the last call and WindowDestroyed for each
    ''' one gone since.
    ''' </summary>
    Public Sub FireWindowThread()
        Dim currentWindows As New Dictionary(Of IntPtr, WindowHookEventArgs)
        For Each openForm As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If openForm.IsHandleCreated AndAlso Not openForm.IsDisposed Then
                Dim handle As IntPtr = openForm.Handle
                currentWindows(handle) = If(_knownWindows.ContainsKey(handle), _knownWindows(handle), New WindowHookEventArgs With {.Handle = handle, .WindowTitle = openForm.Text, .WindowClass = GetClassName(handle)})
            End If
        Next

        Dim previousWindows As Dictionary(Of IntPtr, WindowHookEventArgs) = _knownWindows
        _knownWindows = currentWindows
        For Each window As KeyValuePair(Of IntPtr, WindowHookEventArgs) In currentWindows
            If Not previousWindows.ContainsKey(window.Key) Then RaiseEvent WindowCreated(Me, window.Value)
        Next
        For Each window As KeyValuePair(Of IntPtr, WindowHookEventArgs) In previousWindows
            If Not currentWindows.ContainsKey(window.Key) Then RaiseEvent WindowDestroyed(Me, window.Value)
        Next
    End Sub

End Class
