Imports Xunit

''' <summary>
''' PublicUtility's JavaScript encodings (015 and the page builders call them), which run
''' without Microsoft.JScript under Mono.
''' </summary>
Public Class UriEncodingTests

    ''' <summary>
    ''' The component encoder escapes &amp;, /, ?, = and #, the URI encoder keeps them, and escape
    ''' also encodes !'()~ and writes é as %E9 and € as %u20AC instead of UTF-8 bytes.
    ''' </summary>
    <Fact>
    Public Sub EncodingsGiveWhatTheBrowsersFunctionsGive()
        Const text As String = "a b&c/d?e=é!'()*~#€"
        Assert.Equal("a%20b%26c%2Fd%3Fe%3D%C3%A9!'()*~%23%E2%82%AC", PublicUtility.JavascriptEncodeURIComponent(text))
        Assert.Equal("a%20b&c/d?e=%C3%A9!'()*~#%E2%82%AC", PublicUtility.JavascriptEncodeURI(text))
        Assert.Equal("a%20b%26c/d%3Fe%3D%E9%21%27%28%29*%7E%23%u20AC", PublicUtility.JavascriptEscape(text))
        Assert.Equal(text, PublicUtility.JavascriptUnescape(PublicUtility.JavascriptEscape(text)))
        Assert.Equal(text, PublicUtility.JavascriptDecodeURIComponent(PublicUtility.JavascriptEncodeURIComponent(text)))
        ' Nothing gives an empty string, not an exception.
        Assert.Equal("", PublicUtility.JavascriptEncodeURIComponent(Nothing))
    End Sub

End Class
