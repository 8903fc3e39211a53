' Orders item answers for an IComparer-based sort, comparing them as 64-bit integers when both
' convert to numeric strings and as strings otherwise.
Imports BRIDATOR.Data.ITSTable
Imports System.Web.Caching
Imports ITS.DocumentRendering
Imports ITS.TagParser
Imports System.Web
Imports System.Text

''' <summary>
''' Class used for sorting item answers
''' </summary>
Friend Class ItemAnswerSort
    Implements IComparer
    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        Dim strx As String = System.Convert.ToString(x)
        Dim stry As String = System.Convert.ToString(y)
        Dim Tmp As Integer
        ' The numeric path keeps "9" before "10", where a plain string comparison would put "10"
        ' first.
        If Utility.IsStringNumeric(strx, Nothing) AndAlso Utility.IsStringNumeric(stry, Nothing) Then
            Dim intx As Int64 = System.Convert.ToInt64(strx)
            Dim inty As Int64 = System.Convert.ToInt64(stry)
            Tmp = intx.CompareTo(inty)
        Else
            Tmp = strx.CompareTo(stry)
        End If
        Return Tmp
    End Function
End Class
