Imports VELTADOR.Storage
Imports Xunit

''' <summary>
''' Tamper-proof query strings: what BuildQueryStringData and BuildTimeBasedSecurityData
''' write comes back through ParseQueryStringData and ParseTimeBasedData, and nothing else does.
''' </summary>
Public Class SecureQueryStringTests

    ''' <summary>The CMD members BuildTimeBasedSecurityData reads.</summary>
    Public Class Session
        ''' <summary>
        ''' BuildTimeBasedSecurityData is handed this object rather than a CMD, so each default here
        ''' is the value the parse assertions expect back: 42, "Modern" and 1048576.
        ''' </summary>
        Public Property ResultID As Long = 42
        Public Property ProgramID As Long = 7
        Public Property Language As String = "ENU"
        Public Property ValidationGuid As String = "GUID-1"
        Public Property UIStyle As String = "Modern"
        Public Property TestOptions As Long = 1048576
    End Class

    <Fact>
    Public Sub QueryStringDataComesBackAndTamperedDataDoesNot()
        ' The error URL carries '?', '=' and ',' inside the value, so the round trip also checks
        ' that separators within a value do not split it.
        Dim data As String = SecureQueryString.BuildQueryStringData(42, 7, "ENU", "GUID-1", "http://127.0.0.1/media", 5, 3, 8, 1, "http://127.0.0.1/error?a=1,b=2",
                                                                    "Modern", "2", "1", "IE=edge", True, 0, False, 256, 0, 0, "x=1")
        Dim parsed As New SecureQueryString()
        ' The parser is given the URL-decoded text, which is the form the value takes once it is
        ' read back out of a query string.
        parsed.ParseQueryStringData(Web.HttpUtility.UrlDecode(data))
        Assert.Equal(42L, parsed.ResultID)
        Assert.Equal(3L, parsed.FormID)
        Assert.Equal("GUID-1", parsed.ValidationGuid)
        Assert.Equal("http://127.0.0.1/error?a=1,b=2", parsed.ErrorUrl)
        Assert.Equal(256L, parsed.TestOverrides)
        Assert.True(parsed.Scrambled)
        Assert.Equal("x=1", parsed.ExtendableQueryString)

        Dim tampered As String = Web.HttpUtility.UrlDecode(data)
        ' Changing only the first character must fail the check. Every field then reads empty (0
        ' and ""), even though this same instance held the parsed values a moment before.
        tampered = "A" & tampered.Substring(1)
        parsed.ParseQueryStringData(tampered)
        Assert.Equal(0L, parsed.ResultID)
        Assert.Equal("", parsed.ErrorUrl)
    End Sub

    <Fact>
    Public Sub TimeBasedDataHoldsTheSessionUntilItExpires()
        Dim parsed As New SecureQueryString()
        parsed.ParseTimeBasedData(SecureQueryString.BuildTimeBasedSecurityData(New Session(), 8))
        Assert.Equal(42L, parsed.ResultID)
        Assert.Equal("Modern", parsed.UIStyle)
        Assert.Equal(1048576L, parsed.TestOptions)

        ' An expiry of -1 builds data that has already expired. Parsing it clears the values the
        ' previous parse set, instead of keeping them.
        parsed.ParseTimeBasedData(SecureQueryString.BuildTimeBasedSecurityData(New Session(), -1))
        Assert.Equal(0L, parsed.ResultID)
        Assert.Equal("", parsed.UIStyle)
    End Sub

End Class
