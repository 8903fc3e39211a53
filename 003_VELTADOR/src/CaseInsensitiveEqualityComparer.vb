''' <summary>
''' Lets hashed collections treat keys that differ only in letter case as one key. Equals and
''' GetHashCode must fold case alike, or equal keys land in different buckets.
''' </summary>
Public Class CaseInsensitiveEqualityComparer : Implements System.Collections.IEqualityComparer

    ' A CaseInsensitiveComparer compares two objects.
    Dim myComparer As System.Collections.CaseInsensitiveComparer
    Dim myCompareInfo As System.Globalization.CompareInfo

    ' Initializes a new instance of the CaseInsensitiveEqualityComparer class
    ' using CultureInfo.InvariantCulture.
    Public Sub New()
        ' Initialize a CaseInsensitiveComparer using CultureInfo.InvariantCulture.
        Me.myComparer = System.Collections.CaseInsensitiveComparer.DefaultInvariant
        Me.myCompareInfo = System.Globalization.CultureInfo.InvariantCulture.CompareInfo
    End Sub

    Public Sub New(ByVal myCulture As Globalization.CultureInfo)
        Me.myComparer = New CaseInsensitiveComparer(myCulture)
        Me.myCompareInfo = myCulture.CompareInfo

    End Sub

    ' Determines whether the strings are equal, ignoring case.
    Public Shadows Function Equals(ByVal x As Object, ByVal y As Object) As Boolean _
       Implements System.Collections.IEqualityComparer.Equals

        If Me.myComparer.Compare(x, y) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function


    ' Returns a hash code for the object's text, ignoring case.
    Public Overloads Function GetHashCode(ByVal obj As Object) As Integer _
       Implements System.Collections.IEqualityComparer.GetHashCode

        ' Strings hash by the comparer culture's sort key, ignoring case, so "Key" and "KEY"
        ' hash alike. obj must not be Nothing.
        Dim s As String = TryCast(obj, String)
        If s IsNot Nothing Then
            Return Me.myCompareInfo.GetSortKey(s, System.Globalization.CompareOptions.IgnoreCase).GetHashCode()
        End If
        Return obj.ToString.ToLowerInvariant.GetHashCode()
    End Function

End Class
