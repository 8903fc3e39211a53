Imports ITS.TagParsing
Imports Xunit

''' <summary>
''' Content HTML through ITS.TagParsing.TagParser with the engine's own handlers, wired as Build
''' does (ParseFrame, ScrambleText).
''' </summary>
Public Class TagParsingTests

    ''' <summary>
    ''' The expected string shows each rewrite: the html tag gains lang="en" from Language ENU, the
    ''' frameset tag is upper-cased with a VELTADORFramesetAction call appended to its onload, both
    ''' frame sources become veltador.aspx URLs, and the conditional element is dropped with its
    ''' text.
    ''' </summary>
    <Fact>
    Public Sub FrameTagHandlerRewritesTheFramesetAndLeavesOtherMarkupAlone()
        Dim handler As New FrameTagHandler With {
            .UserAgent = "Mozilla/5.0 (X11; Linux x86_64)",
            .Language = "ENU",
            .QueryStringData = "q1",
            .URID = "C1\F1",
            .PassageURID = "P1"}
        Dim parser As New TagParser()
        parser.TagHandler = handler
        ' The input mixes quoted, single-quoted and bare attribute values, a '>' in title text and
        ' a frame tag inside a comment, none of which may be rewritten as a tag.
        parser.ParseData =
            "<HTML><head><title>A > B</title></head>" &
            "<frameset rows=""50%,*"" onload='init()'>" &
            "<!-- <frame src=""its://old""> -->" &
            "<frame name=""item"" src=""its://ITSElementDisplay"">" &
            "<frame name=passage src=""%PASSAGE%"" noresize>" &
            "<conditional condition=""x"">hidden</conditional>" &
            "</frameset></HTML>"
        parser.Start()

        Assert.Equal(
            "<HTML lang=""en""><head><title>A > B</title></head>" &
            "<FRAMESET rows=""50%,*"" onload='init();if( typeof VELTADORFramesetAction == ""function"" ) VELTADORFramesetAction();'>" &
            "<!-- <frame src=""its://old""> -->" &
            "<frame name=""item"" src=""veltador.aspx?cmd=item&data=q1"">" &
            "<frame name=passage src=""veltador.aspx?cmd=display&data=q1&language=ENU&urid=P1"" noresize>" &
            "</frameset></HTML>",
            handler.ParsedFrame)
    End Sub

    ''' <summary>
    ''' Only text between tags is scrambled; the class attribute, script body and comment all hold
    ''' matching characters and must come back unchanged.
    ''' </summary>
    <Fact>
    Public Sub ScrambleTagHandlerScramblesOnlyTheVisibleText()
        Const head As String = "<html><body class='x y'>"
        Const tail As String = "<script type=""text/javascript"">if (a<b) { s = ""Ab 9""; }</script><!-- Ab 9 --></body></html>"
        Dim handler As New ScrambleTagHandler()
        Dim parser As New TagParser()
        parser.TagHandler = handler
        parser.ParseData = head & "Ab 9" & tail
        parser.Start()

        Dim result As String = handler.ScrambledHtml
        Assert.StartsWith(head, result)
        Assert.EndsWith(tail, result)
        Dim text As String = result.Substring(head.Length, result.Length - head.Length - tail.Length)
        Assert.Equal(4, text.Length)
        ' For "Ab 9" each letter becomes a different one of the same case and the digit a
        ' different digit, while the space is kept.
        Assert.True(Char.IsUpper(text(0)) AndAlso text(0) <> "A"c, text)
        Assert.True(Char.IsLower(text(1)) AndAlso text(1) <> "b"c, text)
        Assert.Equal(" "c, text(2))
        Assert.True(Char.IsDigit(text(3)) AndAlso text(3) <> "9"c, text)
    End Sub

End Class
