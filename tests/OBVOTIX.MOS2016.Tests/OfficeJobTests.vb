Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Each Office task end to end through its driver and the Office stand-in: the exam document is
''' copied and opened in the live application, the task's Initialize script prepares it, the
''' scoring script scores the document's state, a candidate's change lowers the score, a reset
''' restores the document, and closing ends the application's process. The drivers run in
''' read-only (review) mode: the exam mode also packs the documents into a zip whose password is
''' a placeholder that cannot be decoded.
''' </summary>
<Collection("Office machine")>
Public Class OfficeJobTests
    Private ReadOnly _callbacks As New List(Of String)

    Public Sub New(machine As OfficeMachine)
    End Sub

    Private Sub EngineCallback(args() As Object)
        SyncLock _callbacks
            _callbacks.Add(String.Join("|", args))
        End SyncLock
    End Sub

    Private Shared Function ItemXml(fileName As String) As String
        Return $"<item Project=""P{Guid.NewGuid():N}""><document urid=""Exam/{fileName}"" filename=""{fileName}"" show=""true""/></item>"
    End Function

    Private Shared Function Task(fileName As String, document As String) As ExamStorage
        Dim storage As New ExamStorage()
        storage.Media($"Exam/{fileName}") = Text.Encoding.UTF8.GetBytes(document)
        storage.ResultsLocation = Directory.CreateDirectory(Path.Combine(Environment.CurrentDirectory, "results" & Guid.NewGuid().ToString("N"))).FullName & "\"
        Return storage
    End Function

    ''' <summary>
    ''' Initialize marks the task ready; Score gives a point when it is ready and the document
    ''' holds the expected content; Spoil is the candidate's wrong change.
    ''' </summary>
    Private Shared Function Script(content As String, spoil As String) As String
        Return String.Join(vbCrLf,
            "Function Initialize()",
            "  ScriptVariables.Variables(""Ready"") = ""yes""",
            "End Function",
            "Function Score()",
            $"  If ScriptVariables.Variables(""Ready"") = ""yes"" And {content} Then ScriptVariables.Award 1, ""Task""",
            "End Function",
            "Function Spoil()",
            $"  {spoil}",
            "End Function")
    End Function

    Private Shared Function Points(office As IOfficeApplication, scoringScript As String) As Double
        Return JObject.Parse(office.RunScoreScript(scoringScript, "Exam")).Value(Of Double)("Score")
    End Function

    ''' <summary>
    ''' The task as the engine drives it: set up, initialize, score, the candidate's change,
    ''' reset, score again, close.
    ''' </summary>
    Private Sub RunTask(office As IOfficeApplication, processName As String, fileName As String, scoringScript As String, close As Action)
        Dim variables As New Dictionary(Of String, String)
        Dim item As New Xml.XmlDocument()
        item.LoadXml(ItemXml(fileName))
        Try
            office.InitializeTerminateScript = scoringScript
            office.InitializeScripting(variables)
            office.RunPreLoadScript("Exam")
            office.SetupDocuments(item)
            Assert.Equal(MOS.RecoveryLevels.NoRestart, MOS.RecoveryLevel)
            Assert.NotEmpty(Process.GetProcessesByName(processName))
            Assert.True(File.Exists(Path.Combine(MOS._myDocumentsDirectory, fileName)))
            office.RunInitializeScript("Exam")
            Assert.Equal(1.0, Points(office, scoringScript))

            office.RunScript(scoringScript, "Spoil", "Exam")
            Assert.Equal(0.0, Points(office, scoringScript))
            office.TerminateScripting()

            Dim resetVariables As New Dictionary(Of String, String)
            office.ResetApplication(scoringScript, "Exam", item.OuterXml, 0, resetVariables, True)
            office.InitializeScripting(resetVariables)
            Assert.Equal(1.0, Points(office, scoringScript))
            office.TerminateScripting()
        Finally
            close()
        End Try
        Assert.Empty(Process.GetProcessesByName(processName))
        Assert.Equal(0, MOS._totalSetupsCalled)
    End Sub

    <Fact>
    Public Sub ExcelTaskScoresTheWorkbook()
        Dim storage = Task("Budget.xlsx", "[Sheet1]" & vbLf & "A1=40" & vbLf & "A2=2" & vbLf)
        Dim excel As New Excel(storage, "Exam", "Form", "ENU", "S1", False, False, 1, AddressOf EngineCallback, Function(p) 600, True, Date.Now, False)
        Const Sheet As String = "ScriptVariables.Application.Workbooks(1).Worksheets(1)"
        RunTask(excel, "EXCEL", "Budget.xlsx", Script($"{Sheet}.Range(""A1"").Value + {Sheet}.Range(""A2"").Value = 42", $"{Sheet}.Range(""A1"").Value = 0"), AddressOf excel.CloseExcel)
    End Sub

    ''' <summary>
    ''' Points awarded twice to one category add up there, as they do in the score.
    ''' </summary>
    <Fact>
    Public Sub ScoreAddsUpTheAwardsOfOneCategory()
        Dim excel As New Excel(Task("Budget.xlsx", ""), "Exam", "Form", "ENU", "S1", False, False, 1, AddressOf EngineCallback, Function(p) 600, True, Date.Now, False)
        Try
            excel.InitializeScripting(New Dictionary(Of String, String))
            Dim score As JObject = JObject.Parse(excel.RunScoreScript(String.Join(vbCrLf, "Function Score()", "  ScriptVariables.Award 1, ""Task""", "  ScriptVariables.Award 2, ""Task""", "End Function"), "Exam"))
            Assert.Equal(3.0, score("Score").Value(Of Double)())
            Assert.Equal(3.0, score("Categories").Value(Of Double)("Task"))
        Finally
            excel.CloseExcel()
        End Try
    End Sub

    <Fact>
    Public Sub WordTaskScoresTheDocument()
        Dim storage = Task("Letter.docx", "[Body]" & vbLf & "Dear Sir," & vbLf & "Regards" & vbLf)
        Dim word As New Word(storage, "Exam", "Form", "ENU", "S1", False, False, 1, AddressOf EngineCallback, Function(p) 600, True, Date.Now, False)
        Const Paragraphs As String = "ScriptVariables.Application.Documents(1).Paragraphs"
        RunTask(word, "WINWORD", "Letter.docx", Script($"{Paragraphs}(1).Range.Text = ""Dear Sir,"" And {Paragraphs}.Count = 2", $"{Paragraphs}(1).Range.Text = ""Hi"""), AddressOf word.CloseWord)
    End Sub

    <Fact>
    Public Sub PowerPointTaskScoresThePresentation()
        Dim storage = Task("Deck.pptx", "[Slide1]" & vbLf & "Quarterly Results" & vbLf)
        Dim powerPoint As New PowerPoint(storage, "Exam", "Form", "ENU", "S1", False, False, 1, AddressOf EngineCallback, Function(p) 600, True, Date.Now, False)
        Const Title As String = "ScriptVariables.Application.Presentations(1).Slides(1).Shapes(1).TextFrame.TextRange.Text"
        RunTask(powerPoint, "POWERPNT", "Deck.pptx", Script($"{Title} = ""Quarterly Results""", $"{Title} = """""), AddressOf powerPoint.ClosePowerPoint)
    End Sub

    <Fact>
    Public Sub AccessTaskScoresTheDatabase()
        Dim storage = Task("Sales.accdb", "[Orders]" & vbLf & "Id" & vbTab & "Amount" & vbLf & "1" & vbTab & "40" & vbLf)
        Dim access As New Access(storage, "Exam", "Form", "ENU", "S1", False, False, 1, AddressOf EngineCallback, Function(p) 600, True, Date.Now, False)
        Const Amount As String = "ScriptVariables.Application.CurrentDb().OpenRecordset(""Orders"").Fields(""Amount"").Value"
        RunTask(access, "MSACCESS", "Sales.accdb", Script($"{Amount} = ""40""", $"{Amount} = ""0"""), AddressOf access.CloseAccess)
    End Sub

    <Fact>
    Public Sub OutlookTaskScoresTheMailItem()
        Dim storage = Task("Invite.msg", "#Subject=Meeting" & vbLf & "#To=team" & vbLf & "[Body]" & vbLf & "Agenda" & vbLf)
        Dim outlook As New Outlook(storage, "Exam", "Form", "ENU", "S1", False, False, 1, AddressOf EngineCallback, Function(p) 600, True, Date.Now, False)
        Const Subject As String = "ScriptVariables.Application.Inspectors(1).CurrentItem.Subject"
        RunTask(outlook, "OUTLOOK", "Invite.msg", Script($"{Subject} = ""Meeting""", $"{Subject} = ""x"""), AddressOf outlook.CloseOutlook)
    End Sub

End Class
