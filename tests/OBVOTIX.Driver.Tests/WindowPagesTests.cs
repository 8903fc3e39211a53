/*
 * Requests the program's own pages as the exam page's script does: posting a comment, fetching
 * translations, and recording a start error. It then checks where each result ends up, in the
 * console's results or the run's .starts file. A second test shows that a request for an unknown
 * asset returns a page whose onload reports the error, and that reporting it ends the exam.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;
using OBVOTIX.ITS;
using VELTADOR.Storage;
using Xunit;

namespace OBVOTIX.Driver.Tests
{
    /// <summary>The program's own pages under http://itslocal/, asked for as the exam page's script does.</summary>
    [Collection("OBVOTIX.Driver")]
    public class WindowPagesTests
    {
        [Fact]
        public void CommentsTranslationsAndStartErrors()
        {
            using (ExamWindow exam = new ExamWindow())
            {
                // A posted comment is acknowledged with "0"; its text is checked later in Q1's
                // results.
                Assert.Equal("0", exam.Request("VELTADORComment.aspx?data={data}", "ItemName=Q1&PublishingKey=1&Comment=" + Uri.EscapeDataString("The second option is unclear.")));

                string script = exam.Request("VELTADORTranslations.aspx?type=navigation&language=DEU");
                // The German text for Next comes back as a decodeURIComponent call.
                Assert.Contains("var vTextNext = decodeURIComponent(\"Weiter\");", script);
                // A navigation request does not include the loading text.
                Assert.DoesNotContain("vTextLoading", script);

                // The error posted as the page would store it, with its code, line, script URL and
                // message.
                string startError = "{\"errorCode\":1204,\"errorLine\":12,\"errorUrl\":\"http://itslocal/scripts/item.js\",\"errorMsg\":\"veltador is not defined\"}";
                Assert.Equal("0", exam.Request("VELTADORUpdateError.aspx?data={data}", "StoredError=" + Uri.EscapeDataString(startError)));
                // Start records go to a file named after the candidate exam id in the engine's
                // result folder, read back through the secure reader.
                XmlDocument starts = VELTADORUtility.GetSecureResultXmlFile(Path.Combine(Engine.resultLocation, exam.CandidateExamID + ".starts"));
                // The last Start element is the one this request wrote.
                XmlElement start = (XmlElement)starts.DocumentElement.SelectNodes("Start").Cast<XmlNode>().Last();
                Assert.Equal("1204", start.GetAttribute("StartErrorCode"));
                Assert.Equal("veltador is not defined", start.GetAttribute("ErrorMessage"));

                exam.External.CloseBrowser();
                Assert.True(exam.WaitForEnd(60));
                var scored = exam.Console.Received.Last(r => r.Key == "CurrentExam/Results").Value["ResultObj"]["Items"];
                Assert.Equal("The second option is unclear.", (string)scored.Single(i => (string)i["ItemID"] == "Q1")["Comments"]);
                // Q2 got no comment and reports an empty string, not a missing value.
                Assert.Equal("", (string)scored.Single(i => (string)i["ItemID"] == "Q2")["Comments"]);
            }
        }

        [Fact]
        public void AnUnknownAssetAnswersWithAPageThatReportsTheErrorAndEndsTheExam()
        {
            using (ExamWindow exam = new ExamWindow())
            {
                // An unknown script path returns an error page rather than failing the request.
                string page = exam.Request("scripts/nosuch-1.0.js");
                Match call = Regex.Match(page, "onload=\"external.HandleError\\(decodeURIComponent\\('([^']*)'\\)\\);\"");
                Assert.True(call.Success, page);

                // The page's onload, as its script runs it.
                exam.External.HandleError(Uri.UnescapeDataString(call.Groups[1].Value));
                Assert.True(exam.WaitForEnd(60));
                Assert.Contains(exam.Console.Received.ToArray(), r => r.Key == "CurrentExam/Results");
                // The first DriverLog message carries the Navigation error that ended the run.
                Assert.Contains("Navigation: System.NullReferenceException", (string)exam.Console.Received.First(r => r.Key == "DriverLog").Value["ResultObj"]);
            }
        }
    }
}
