Imports ITS.Scripting
Imports Xunit

''' <summary>
''' The script host as the engine uses it: scoring keys in VBScript over ScriptedScoringGlobal
''' (Item.IsMinMaxCorrect), and JScript functions over the objects handed in (Navigator's
''' terminateGroup/selectNext, TagHandler's GetHTML).
''' </summary>
Public Class ScriptHostTests

    <Fact>
    Public Sub VBScriptScoringKeyCallsTheScoringGlobal()
        ' SetGlobalItem makes the ScriptedScoringGlobal instance reachable from script under the
        ' name ScoringScriptGlobal.
        Using engine As New ScriptEngine("vbscript")
            engine.SetGlobalItem("ScoringScriptGlobal", New ScriptedScoringGlobal())

            Assert.True(DirectCast(engine.Eval("7.5 >= 0 And 7.5 <= 10"), Boolean))
            ' The conditions are 7 = 7 (True), 1 > 2 (False) and 3 >= 3 (True), which gives two
            ' True values against the first argument 2, and the call returns True.
            Assert.True(DirectCast(engine.Eval("ScoringScriptGlobal.MinTrue(2, 7 = 7, 1 > 2, 3 >= 3)"), Boolean))
            ' The lower-case name resolves because VBScript names are not case-sensitive; the
            ' answer "1,3" against "1-3" returns False.
            Assert.False(DirectCast(engine.Eval("scoringscriptglobal.answerFills(""1,3"", ""1-3"")"), Boolean))
        End Using
    End Sub

    <Fact>
    Public Sub JScriptFunctionReachesHostMembersWithoutRegardToCase()
        Using engine As New ScriptEngine("javascript")
            engine.SetGlobalItem("ScoringScriptGlobal", New ScriptedScoringGlobal())
            ' JScript itself is case-sensitive, so reaching answerdoesnotexceed shows that the
            ' host resolves member names without regard to case.
            Dim script As ParsedScript = engine.Parse(
                "function terminateGroup(x) { return ScoringScriptGlobal.answerdoesnotexceed('2,7', '1-3,7'); }" & vbLf &
                "function GetHTML(p) { return '<b>' + p.toUpperCase() + '</b>'; }")

            Assert.True(DirectCast(script.CallMethod("terminateGroup", New Object() {""}), Boolean))
            ' CallMethod accepts either an object array or a single argument.
            Assert.Equal("<b>ABC</b>", DirectCast(script.CallMethod("GetHTML", "abc"), String))
        End Using
    End Sub

    ''' <summary>
    ''' An item scoring script reaches its Item through ItemScriptVariables; the Item's named
    ''' members win over its default Properties(name), as under Active Scripting.
    ''' </summary>
    <Fact>
    Public Sub ItemScoringScriptReadsTheItemThroughItemScriptVariables()
        Dim test As New Xml.XmlDocument()
        test.LoadXml("<Result><Props><Item Key=""K1"" Name=""Q3"" OT=""4"" ItemType=""InputText""/></Props></Result>")
        Dim result As New Xml.XmlDocument()
        result.LoadXml("<Result Language=""ENU""><Props><Item Key=""K1"" OT=""4"" ans=""blue""/></Props></Result>")
        Dim item As New Item With {.XMLResult = result}
        ' The test element and the result element share Key K1; the name Q3 comes from the test
        ' element and the answer "blue" from the result element.
        item.ItemElement = DirectCast(test.DocumentElement.FirstChild.FirstChild, Xml.XmlElement)
        item.ResultItemElement = DirectCast(result.DocumentElement.FirstChild.FirstChild, Xml.XmlElement)

        Using engine As New ScriptEngine("javascript")
            ' The Item is handed in behind a WeakReference, so the script reaches it through
            ' Target.
            engine.SetGlobalItem("ItemScriptVariables", New ItemScriptVariables With {.VELTADORItemObject = New WeakReference(item)})
            Dim script As ParsedScript = engine.Parse(
                "function scoreItem() { var i = ItemScriptVariables.VELTADORItemObject.Target; return i.ItemID + '=' + i.answer; }")

            Assert.Equal("Q3=blue", DirectCast(script.CallMethod("scoreItem"), String))
        End Using
    End Sub

    <Theory>
    <InlineData("javascript", "var a = 1;" & vbLf & "undefinedThing.call();")>
    <InlineData("javascript", "var a = 1;" & vbLf & "function F( {")>
    <InlineData("vbscript", "Function F()" & vbLf & "  F = ScoringScriptGlobal.NoSuchMember" & vbLf & "End Function")>
    Public Sub ScriptErrorsComeBackAsScriptExceptionWithTheirLine(language As String, code As String)
        Using engine As New ScriptEngine(language)
            engine.SetGlobalItem("ScoringScriptGlobal", New ScriptedScoringGlobal())
            ' The lambda holds Parse as well as CallMethod, because the syntax-error case fails
            ' during Parse, while the other two cases fail only when F runs.
            Dim ex As ScriptException = Assert.Throws(Of ScriptException)(
                Sub()
                    Dim script As ParsedScript = engine.Parse(code)
                    script.CallMethod("F")
                End Sub)

            ' All three scripts fail on their second line, and Line is reported counting from 1.
            Assert.Equal(2, ex.Line)
            ' Text must be exactly the source of the failing line, taken from the code split on
            ' line feeds.
            Assert.Equal(code.Split(ControlChars.Lf)(1), ex.Text)
            Assert.False(String.IsNullOrEmpty(ex.Description))
        End Using
    End Sub

End Class
