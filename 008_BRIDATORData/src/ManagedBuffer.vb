''' <summary>
''' A byte buffer with a read/write position, as the BufferManagement
''' functions (OpenBuffer, Put*/Get*, SeekBuffer) use it.
''' </summary>
Public Class ManagedBuffer
    Public Buffer() As Byte
    Public lngNextPos As Integer
End Class
