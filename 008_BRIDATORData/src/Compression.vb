''' <summary>
''' Compresses and decompresses data with the method a container header or
''' caller names. "GZip" goes to BRIDATOR.Compression.GZip; "PKWare" (DCL
''' implode) has no implementation here and throws NotSupportedException.
''' </summary>
Public Module Compression

    Public Function Compress(ByVal data As Byte(), ByVal method As String) As Byte()
        Select Case If(method, "").Trim().ToLowerInvariant()
            Case "", "none"
                Return data
            Case "gzip"
                Return BRIDATOR.Compression.GZip.Compress(data)
            Case Else
                Throw New NotSupportedException("Compression method not supported: " & method)
        End Select
    End Function

    Public Function Decompress(ByVal data As Byte(), ByVal method As String) As Byte()
        Select Case If(method, "").Trim().ToLowerInvariant()
            Case "", "none"
                Return data
            Case "gzip"
                Return BRIDATOR.Compression.GZip.Decompress(data)
            Case Else
                Throw New NotSupportedException("Compression method not supported: " & method)
        End Select
    End Function

End Module
