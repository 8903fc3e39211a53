''' <summary>
''' Carries a window's handle, title and class for hook events; ToString joins all three into one
''' bracketed line.
''' </summary>
Public Class WindowHookEventArgs
    Public Handle As IntPtr = IntPtr.Zero
    Public WindowTitle As String = Nothing
    Public WindowClass As String = Nothing

    Public Overrides Function ToString() As String
        Return String.Format("[WindowHookEventArgs|Title:{0}|Class:{1}|Handle:{2}]", WindowTitle, WindowClass, Handle)
    End Function
End Class
