Imports System.IO
Imports Microsoft.Win32
Imports BRIDATOR.Data.TypeInfo
Imports Xunit

''' <summary>
''' The exam machine the Office drivers expect, set up once for all tests: a Windows profile's
''' shell folders in the registry, subst and regedit on PATH, and a working folder where the
''' substituted drive appears.
''' </summary>
Public Class OfficeMachine
    Implements IDisposable

    Public Const UserShellFolders As String = "Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders"
    Public Shared ReadOnly ProfileFolders As New Dictionary(Of String, String) From {
        {"AppData", "%USERPROFILE%\AppData\Roaming"}, {"Personal", "%USERPROFILE%\Documents"},
        {"My Pictures", "%USERPROFILE%\Pictures"}, {"My Video", "%USERPROFILE%\Videos"}}

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "MOS2016Tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _oldDirectory As String = Environment.CurrentDirectory

    Public Sub New()
        Dim hostPrograms As String = Directory.CreateDirectory(Path.Combine(Root, "bin")).FullName
        For Each program As String In {"subst", "regedit"}
            ' A script that runs the stand-in: Mono runs a .NET program found on PATH through the shell only under its full name.
            File.WriteAllText(Path.Combine(hostPrograms, program), $"#!/bin/sh{vbLf}exec mono ""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, program & ".exe")}"" ""$@""{vbLf}")
            Process.Start("chmod", "+x " & Path.Combine(hostPrograms, program)).WaitForExit()
        Next
        Environment.SetEnvironmentVariable("PATH", hostPrograms & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("USERPROFILE", Directory.CreateDirectory(Path.Combine(Root, "profile")).FullName)
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Root, "work")).FullName

        ' A Windows profile's own folders, and no settings left from an earlier session.
        Registry.CurrentUser.DeleteSubKeyTree("Software\VB and VBA Program Settings\MOS", False)
        Using shellFolders As RegistryKey = Registry.CurrentUser.CreateSubKey(UserShellFolders)
            For Each folder As KeyValuePair(Of String, String) In ProfileFolders
                shellFolders.SetValue(folder.Key, folder.Value, RegistryValueKind.ExpandString)
            Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = _oldDirectory
        Try
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub

End Class

<CollectionDefinition("Office machine")>
Public Class OfficeMachineCollection
    Implements ICollectionFixture(Of OfficeMachine)
End Class

''' <summary>
''' Exam content served from memory in place of the content files: strings and media by urid.
''' </summary>
Public Class ExamStorage
    Inherits VELTADOR.Storage.Storage

    Public ReadOnly Strings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Media As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)

    Private Shared Function Key(urid As String) As String
        Return urid.Replace("\", "/")
    End Function

    Public Overrides Function GetString(urid As String, language As String, ByRef unsecuredCaching As Boolean, forceLanguageOrBlank As Boolean) As String
        If Not Strings.ContainsKey(Key(urid)) Then Throw New FileNotFoundException(urid)
        ResourceType = EnumResourceTypes.rtStringResource
        Return Strings(Key(urid))
    End Function

    Public Overrides Function GetMedia(urid As String, language As String, ByRef unsecuredCaching As Boolean) As Byte()
        If Not Media.ContainsKey(Key(urid)) Then Throw New FileNotFoundException(urid)
        ResourceType = EnumResourceTypes.rtMedia
        Return Media(Key(urid))
    End Function

    Public Overrides Function GetResourceData(urid As String, language As String, ByRef unsecuredCaching As Boolean) As Byte()
        If Strings.ContainsKey(Key(urid)) Then
            ResourceType = EnumResourceTypes.rtStringResource
            Return Text.Encoding.Unicode.GetBytes(Strings(Key(urid)))
        End If
        Return GetMedia(urid, language, unsecuredCaching)
    End Function

End Class
