' ReSharper disable once CheckNamespace
''' <summary>
''' Plain data holder for an exhibit. Each property stays Nothing until it is assigned.
''' </summary>
Public Class Exhibit
    Public Property Urid() As String

    Public Property Name() As String

    Public Property AltText() As String

End Class
