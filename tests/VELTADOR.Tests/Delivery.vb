Imports System.Collections.Specialized
Imports System.IO
Imports System.Text.RegularExpressions
Imports VELTADOR.Storage
Imports Xunit

''' <summary>
''' Test helper: one candidate's delivery of the sample exam (Content/SAMPLE.res, form
''' SAMPLE/FORMA) in files mode (results in database mode when given a connection string), with CMD set up as 015's ITSSchemeHandlerFactory does it
''' (VELTADORStart, VELTADORPage, VELTADORMedia) and Navigator as 015's Engine.ScoreExam does it.
''' Each instance works in its own temporary folder.
''' </summary>
Friend Class Delivery
    Implements IDisposable

    Public Const ProgramID As Long = 211
    Public Const FormID As Long = 1
    Public ReadOnly ResultID As Long
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "veltador-" & Guid.NewGuid().ToString("N"))

    Private Shared mlngNextResult As Long = 1000

    ''' <summary>CMD.ResultIsComplete after the last Start (015 then drops the local cache URL).</summary>
    Public StartedComplete As Boolean

    ''' <summary>The URID of the form Start delivers.</summary>
    Private ReadOnly mstrFormUrid As String

    ''' <summary>Results in the database of this connection string (database mode) when given.</summary>
    Private ReadOnly mstrDatabase As String

    ''' <summary>Marks the storage CMD is handed as an adaptive simulation's, as a host running one does.</summary>
    Public AdaptiveSimulation As Boolean

    Public Sub New(Optional formUrid As String = "SAMPLE/FORMA", Optional database As String = Nothing)
        mstrFormUrid = formUrid
        mstrDatabase = database
        ResultID = Threading.Interlocked.Increment(mlngNextResult)
        For Each name As String In {"Content", "Results", "Support"}
            Directory.CreateDirectory(Path.Combine(Folder, name))
        Next
        File.Copy(Path.Combine(ContentFolder, "SAMPLE.res"), Path.Combine(Folder, "Content", "SAMPLE.res"))
        File.Copy(Path.Combine(ContentFolder, "DefaultUserInterface.res"), Path.Combine(Folder, "Support", "DefaultUserInterface.res"))
    End Sub

    Public Shared ReadOnly Property ContentFolder As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Content")
        End Get
    End Property

    Public ReadOnly Property ResultsFolder As String
        Get
            Return Path.Combine(Folder, "Results")
        End Get
    End Property

    Private Function NewCmd() As CMD
        Dim command As New CMD With {
            .ProgramID = ProgramID,
            .FormID = FormID,
            .ResourceLocation = Path.Combine(Folder, "Content"),
            .ResourceType = IStorage.EnumStorageLocation.slFiles,
            .ResultLocation = If(mstrDatabase, ResultsFolder),
            .ResultType = If(mstrDatabase Is Nothing, IStorage.EnumStorageLocation.slFiles, IStorage.EnumStorageLocation.slDatabase),
            .SupportPath = Path.Combine(Folder, "Support"),
            .CachingSecurity = IStorage.EnumCachingSecurity.SecureBrowser,
            .ContainerPassword = "",
            .CompletedRestartInstruction = Navigator.EnumRestartInstruction.Ignore,
            .CompletedRestartDisableTiming = True}
        If AdaptiveSimulation Then command.Storage.IsAdaptiveSimulation = True
        Return command
    End Function

    ''' <summary>VELTADORStart.aspx: a new result (restart = False) or the same one again.</summary>
    Public Function Start(Optional restart As Boolean = False) As String
        Dim command As CMD = NewCmd()
        command.IsStart = True
        command.ResultMethodID = 1
        command.XMLInformation = "<?xml version='1.0'?><DeliveryOptions Version=""3""><TimeFactor>1</TimeFactor><EventID>1</EventID>" &
            "<ExternalCenterID>1</ExternalCenterID><Overrides>0</Overrides><Options>0</Options><CandidateID>0</CandidateID>" &
            "<Language>ENU</Language><FormID>1</FormID><URID>" & mstrFormUrid & "</URID></DeliveryOptions>"
        command.ValidationGuid = Guid.NewGuid().ToString()
        command.ResultID = If(restart, ResultID, 0)
        ' In database mode the database gives the new result its id.
        If mstrDatabase Is Nothing Then command.LocalResultID = ResultID
        Assert.Equal(1L, command.ProcessRequest("START"))
        StartedComplete = command.ResultIsComplete
        Return KeepData(command.StringData)
    End Function

    ' The secure data token of the last page (its vQueryStringData), which the page sends with
    ' the next command as VELTADOR.aspx?data=...
    Private mstrData As String

    Private Function KeepData(html As String) As String
        Dim found As Match = Regex.Match(If(html, ""), "vQueryStringData = (?:decodeURIComponent\(')?""?([^'"";)]+)")
        If found.Success Then mstrData = Uri.UnescapeDataString(found.Groups(1).Value)
        Return html
    End Function

    ''' <summary>VELTADOR.aspx?CMD=...: a command with the fields the page posts.</summary>
    Public Function Send(commandName As String, currentItem As String, Optional fields As NameValueCollection = Nothing, Optional target As String = Nothing) As String
        Dim form As New NameValueCollection From {{"CurrentItems", currentItem}, {"TimeSpentOnObject", "1000"}}
        If fields IsNot Nothing Then form.Add(fields)
        Dim command As CMD = NewCmd()
        command.FormVars = form
        command.Language = "ENU"
        command.ResultID = ResultID
        command.Target = target
        ' As 015's VELTADORPage: the session GUID comes from the page's data token.
        Dim data As New SecureQueryString()
        data.ParseQueryStringData(mstrData)
        command.ValidationGuid = data.ValidationGuid
        command.ProcessRequest(commandName)
        Return KeepData(command.StringData)
    End Function

    ''' <summary>VELTADORMedia.aspx: the bytes and type of a media resource.</summary>
    Public Function Media(urid As String, ByRef contentType As String) As Byte()
        Dim command As CMD = NewCmd()
        command.ResultID = ResultID
        command.Language = "ENU"
        command.URID = urid
        command.ProcessMediaRequest()
        contentType = command.ContentType
        Return command.BinaryData
    End Function

    ''' <summary>The saved result, through Navigator as 015's Engine.ScoreExam opens it.</summary>
    Public Function OpenNavigator() As Navigator
        Dim storageObject As IStorage = New Storage.Storage()
        storageObject.ProgramID = ProgramID
        storageObject.ResourcesLocation = Path.Combine(Folder, "Content")
        storageObject.ResourcesType = IStorage.EnumStorageLocation.slFiles
        storageObject.ResultsLocation = ResultsFolder
        storageObject.ResultsType = IStorage.EnumStorageLocation.slFiles
        storageObject.SupportPath = Path.Combine(Folder, "Support")
        storageObject.CachingSecurity = IStorage.EnumCachingSecurity.High
        storageObject.MaintainCompressionMethod = True
        Dim nav As New Navigator()
        nav.StorageObject = storageObject
        nav.ProgramID = ProgramID
        nav.FormID = FormID
        nav.ResultID = ResultID
        Return nav
    End Function

    Public Shared Function Answer(index As Integer, value As String, Optional maxSelected As Integer = 1) As NameValueCollection
        Return New NameValueCollection From {{"R" & index, value}, {"MaxSelectionAllowed", maxSelected.ToString()}}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub

End Class
