Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' The shared MOS members the engine calls between tasks.
''' </summary>
<Collection("Office machine")>
Public Class MOSSharedTests
    Public Sub New(machine As OfficeMachine)
    End Sub

    Private Shared Function VideoFolder() As String
        Using shellFolders As RegistryKey = Registry.CurrentUser.OpenSubKey(OfficeMachine.UserShellFolders)
            Return CStr(shellFolders.GetValue("My Video", "", RegistryValueOptions.DoNotExpandEnvironmentNames))
        End Using
    End Function

    <Fact>
    Public Sub ResourcesFallBackToTheDefaultWhenStorageHasNone()
        Dim storage As New ExamStorage()
        storage.Strings("OfficeUI/TransitionMessage") = "Please wait"
        storage.Media("OfficeUI/TransitionLogo") = {1, 2, 3}

        Assert.Equal("Please wait", MOS.GetResourceString(storage, "OfficeUI/TransitionMessage", "ENU", ""))
        Assert.Equal("none", MOS.GetResourceString(storage, "OfficeUI/Missing", "ENU", "none"))
        Assert.Equal(New Byte() {1, 2, 3}, MOS.GetResourceMedia(storage, "OfficeUI/TransitionLogo", "ENU", Nothing))
        Assert.Null(MOS.GetResourceMedia(storage, "OfficeUI/Missing", "ENU", Nothing))
    End Sub

    ''' <summary>
    ''' A session that ended without closing its application leaves the folders redirected; the
    ''' engine's ForceRegistryRestore at the next start puts them back.
    ''' </summary>
    <Fact>
    Public Sub ForceRegistryRestorePutsBackFoldersOfAnUnfinishedSession()
        Dim storage As New ExamStorage() With {.ResultsLocation = Environment.CurrentDirectory & "\"}
        Dim excel As New Excel(storage, "Exam", "Form", "ENU", "S1", False, False, 1, Nothing, Function(p) 600, False, Date.Now, False)
        Assert.Equal(MOS._myVideoDirectory, VideoFolder())

        MOS.ForceRegistryRestore()

        Assert.Equal(Environment.ExpandEnvironmentVariables(OfficeMachine.ProfileFolders("My Video")), VideoFolder())
        Assert.Equal(0, MOS._totalSetupsCalled)
        Assert.Equal("", Interaction.GetSetting("MOS", "User Shell Folders", "My Video", ""))
    End Sub

    ''' <summary>
    ''' The machine-wide common Documents folder of an unfinished session is put back too, from
    ''' the settings that outlive the process that redirected it.
    ''' </summary>
    <Fact>
    Public Sub ForceRegistryRestorePutsBackTheCommonDocumentsFolderOfAnUnfinishedSession()
        Const CommonUserShellFolders As String = "Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders"
        Using shellFolders As RegistryKey = Registry.LocalMachine.CreateSubKey(CommonUserShellFolders)
            shellFolders.SetValue("Common Documents", "%USERPROFILE%\Public Documents", RegistryValueKind.ExpandString)
        End Using
        Dim excel As New Excel(New ExamStorage() With {.ResultsLocation = Environment.CurrentDirectory & "\"}, "Exam", "Form", "ENU", "S1", False, False, 1, Nothing, Function(p) 600, False, Date.Now, False)
        ' The engine's next start is a new process, which knows the originals only from the settings.
        MOS._oldUserCommonDocumentsDirectory = Nothing

        MOS.ForceRegistryRestore()

        Using shellFolders As RegistryKey = Registry.LocalMachine.OpenSubKey(CommonUserShellFolders)
            Assert.Equal(Environment.ExpandEnvironmentVariables("%USERPROFILE%\Public Documents"), shellFolders.GetValue("Common Documents"))
        End Using
    End Sub

    ''' <summary>
    ''' A Documents folder left on the substituted drive goes back under the profile, in the
    ''' %USERPROFILE% form that the User Shell Folders value expands.
    ''' </summary>
    <Fact>
    Public Sub RestoreDocumentRegistryMovesADocumentsFolderOnTheDriveBackUnderTheProfile()
        Using shellFolders As RegistryKey = Registry.CurrentUser.OpenSubKey(OfficeMachine.UserShellFolders, True)
            shellFolders.SetValue("Personal", $"Q:{IO.Path.DirectorySeparatorChar}Documents", RegistryValueKind.ExpandString)
        End Using

        MOS.SetupDocumentRegistry(New ExamStorage(), "ENU", "S1", Nothing, 1, "Exam", "Form", "excel.exe", Nothing, False)
        MOS.RestoreDocumentRegistry(Nothing, "ENU", "S1", 1, "Exam", "Form")

        Using shellFolders As RegistryKey = Registry.CurrentUser.OpenSubKey(OfficeMachine.UserShellFolders)
            Assert.Equal(Environment.ExpandEnvironmentVariables($"%USERPROFILE%{IO.Path.DirectorySeparatorChar}Documents"), shellFolders.GetValue("Personal"))
        End Using
    End Sub

    ''' <summary>
    ''' An Office call that fails because the application is busy is tried again; once its time
    ''' is spent the engine is told to hide the transition screen, once, and the call gets one
    ''' more spell.
    ''' </summary>
    <Fact>
    Public Sub TryUntilSuccessRetriesBusyCallsAndHidesTheTransitionScreen()
        Dim calls As New List(Of String)
        Dim attempts As Integer = 0
        MOS.EngineCallback = Sub(args) calls.Add(CStr(args(0)))

        MOS.TryUntilSuccess(Sub()
                                attempts += 1
                                If attempts < 3 Then Throw New COMException("Busy", &H800A03EC)
                            End Sub, 1000)

        Assert.Equal(3, attempts)
        Assert.Equal({"HideTransitionScreen"}, calls)
        Assert.Null(MOS.EngineCallback)
    End Sub

End Class
