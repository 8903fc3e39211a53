''' <summary>
''' Constants of the ITS content format.
''' </summary>
Friend NotInheritable Class ITSConst
    ''' <summary>Prefix of a link to a resource in the content (its://container/resource).</summary>
    Public Const ITSProtocol As String = "its://"

    Private Sub New()
    End Sub
End Class
