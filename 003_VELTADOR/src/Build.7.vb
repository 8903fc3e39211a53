' Flattens an item XML document to text for tag parsing, and collects annotation records keyed by
' urid in a shared collection that is created on first use, adding element ids over repeated
' calls.
Imports BRIDATOR.BrowserInformation
Imports System.Web
Imports BRIDATOR.Utilities
Imports Microsoft.ApplicationServer.Caching
Imports BRIDATOR.Data

''' <summary>
'''     Partial Class include all functionality for the process of Topic page(s) (HTML or XML) 
''' </summary>
Partial Public Class Build

#Region "Item XML"
    Private Sub ProcessItemXML(ByRef strOutputXML As String, ByRef objItemXML As Xml.XmlDocument)
        ' The extra parentheses pass the root element's text by value, so the markup itself never
        ' reaches the parser.
        ParseTagsForXML((objItemXML.DocumentElement.InnerText), strOutputXML)
	End Sub
#End Region

#Region "Annotations"
    Private Sub AddAnnotationPageData(urid As String, elementId As String, flags As Integer)
        Dim annotation As AnnotationData

        ' A zero flag records nothing, not even the urid.
        If flags = 0 Then
            Return
        End If

        If mcolAnnontationData Is Nothing Then

            mcolAnnontationData = New Collection
        End If
        annotation = Nothing

        If Not mcolAnnontationData.Contains(urid) Then

            annotation = New AnnotationData
            ReDim annotation.ElementIds(0)
            annotation.ElementIds(0) = elementId

            mcolAnnontationData.Add(annotation, urid)

        Else
            annotation = mcolAnnontationData(urid)
            ' A Nothing id resets the list to one Nothing entry, and after that the check below
            ' stops any further ids from being added.
            If elementId Is Nothing Then
                ReDim annotation.ElementIds(0)
                annotation.ElementIds(0) = Nothing
            Else
                If annotation.ElementIds(0) IsNot Nothing Then
                    ' Example: with ids {"a"}, adding "b" gives count 1, which resizes the array
                    ' to {"a","b"}.
                    Dim count As Integer = UBound(annotation.ElementIds) + 1
                    ReDim Preserve annotation.ElementIds(count)
                    annotation.ElementIds(count) = elementId
                End If
            End If

        End If
        ' Flags take the value from the latest call and are not combined with earlier ones.
        annotation.Urid = urid
        annotation.Flags = flags

    End Sub

#End Region


End Class
