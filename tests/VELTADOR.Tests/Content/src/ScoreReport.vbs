' Server-side script of the score report page (HTMLSCRIPT SRC="its://SAMPLE/ScoreReport").
Function GetHTML(p)
  GetHTML = "<p id=""score"">" & ScriptVariables.Report("!!!").RawScore & " / " & ScriptVariables.Report("!!!").RawMaxScore & "</p>" & _
            "<p id=""essays"">" & ScriptVariables.EssayReport("").Count & "</p>" & _
            "<p id=""external"">" & ScriptVariables.ExternalReport("").Count & "</p>"
End Function
