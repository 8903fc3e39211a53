Imports System.Drawing
Imports System.IO

''' <summary>
''' Text and image resources embedded from the Resources folder, each under its file name
''' without extension (TransformResult, AdaptiveTestXml, NoAvatar ...).
''' </summary>
Public Module Resources

    Public Function GetResource(ByVal name As String) As String
        Using objStream As Stream = OpenResource(name)
            Using objReader As New StreamReader(objStream)
                Return objReader.ReadToEnd()
            End Using
        End Using
    End Function

    Public Function GetResourceImage(ByVal name As String) As Image
        ' Image.FromStream needs its stream for the image's lifetime, so the bytes are copied.
        Using objStream As Stream = OpenResource(name)
            Dim objCopy As New MemoryStream()
            objStream.CopyTo(objCopy)
            objCopy.Position = 0
            Return Image.FromStream(objCopy)
        End Using
    End Function

    Private Function OpenResource(ByVal name As String) As Stream
        Dim objStream As Stream = GetType(Resources).Assembly.GetManifestResourceStream(name)
        If objStream Is Nothing Then
            Throw New ArgumentException("No embedded resource named " & name, "name")
        End If
        Return objStream
    End Function

End Module
