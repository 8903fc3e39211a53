using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using Newtonsoft.Json.Linq;
using Xunit;

namespace OBVOTIX.Driver.Tests
{
    /// <summary>An Office task as the page drives it through `external`: 002's Excel driver on the Office stand-in.</summary>
    [Collection("OBVOTIX.Driver")]
    public class WindowOfficeTests
    {
        private static bool HookedReadOnly(ExamWindow exam) =>
            exam.OnWindow(() => (bool)typeof(BrowserForm).GetField("_isAppReadOnly", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(exam.Form));

        [Fact]
        public void AnExcelTaskIsSetUpScoredResetAndClosed()
        {
            // Initialize reads the workbook; Terminate tells a reset from the task's end.
            string script = string.Join("\r\n",
                "Function Initialize()",
                "  ScriptVariables.Variables(\"File\") = ScriptVariables.Application.Workbooks(1).FullName",
                "  ScriptVariables.Variables(\"Total\") = ScriptVariables.Application.Workbooks(1).Worksheets(1).Range(\"A1\").Value + ScriptVariables.Application.Workbooks(1).Worksheets(1).Range(\"A2\").Value",
                "End Function",
                "Function Terminate()",
                "  If ScriptVariables.IsReset Then",
                "    ScriptVariables.Variables(\"Ended\") = \"reset\"",
                "  Else",
                "    ScriptVariables.Variables(\"Ended\") = \"closed\"",
                "  End If",
                "End Function");
            // The review (read-only) mode: the exam mode also packs the documents into a zip whose password is a placeholder.
            const string item = "<item Project=\"PBudget\" ReadOnly=\"1\"><document urid=\"SAMPLE/Budget.xlsx\" filename=\"Budget.xlsx\" show=\"true\"/></item>";
            const string task = "{\"application\":\"Excel2016\",\"total\":1,\"scripts\":[{\"script\":\"Function Score()\\r\\nEnd Function\",\"container\":\"SAMPLE\"}]}";
            // The exam machine the Office drivers expect, as 002's own tests set it up.
            using (new OBVOTIX.MOS2016.Tests.OfficeMachine())
            {
                using (ExamWindow exam = new ExamWindow())
                {
                    exam.External.SetupLiveApplication("Excel2016", item, script, "SAMPLE");
                    Assert.NotEmpty(Process.GetProcessesByName("EXCEL"));
                    JObject variables = JObject.Parse(exam.External.GetChangedVariables());
                    Assert.Equal("42", (string)variables["Total"]);
                    Assert.True(HookedReadOnly(exam));

                    // Read-only: the scoring scripts do not run, the task comes back without scores.
                    Assert.Null(JObject.Parse(exam.External.ScoreLiveApplication(task))["scripts"][0]["score"]);

                    // The candidate's change is undone: the reset writes the exam's document again.
                    File.WriteAllText((string)variables["File"], "[Sheet1]\nA1=0\nA2=2\n");
                    exam.External.ResetLiveApplication();
                    variables = JObject.Parse(exam.External.GetChangedVariables());
                    Assert.Equal("reset", (string)variables["Ended"]);
                    Assert.Equal("42", (string)variables["Total"]);
                    Assert.True(HookedReadOnly(exam));

                    exam.External.CloseLiveApplicationDocuments(task);
                    Assert.Equal("closed", (string)JObject.Parse(exam.External.GetChangedVariables())["Ended"]);
                    Assert.False(HookedReadOnly(exam));
                }
                // Closing the exam window closes the application.
                Assert.Empty(Process.GetProcessesByName("EXCEL"));
            }
        }
    }
}
