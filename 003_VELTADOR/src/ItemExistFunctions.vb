' Checks whether a drive, file or folder path exists on this machine. ItemExist trims the path and
' drops one trailing backslash. It then requires the path's first letter to appear in the joined
' list of logical drive roots from GetDriveString, and asks TypeOfDrive for a recognised drive
' type. Only then does it answer from File.Exists or Directory.Exists.
Imports System.IO
Imports System.Runtime.InteropServices
Imports BRIDATOR.Utilities

Imports System.Runtime.CompilerServices

Module ItemExistFunctions
#Region "I-Spaces to Load"
    ''' <summary>
    ''' GetDriveType return codes that TypeOfDrive accepts as real drives; any other code is
    ''' reported as 0, meaning no usable drive.
    ''' </summary>
    Private Const DRV_FIXED1 As Short = 1
    Private Const DRV_REMOVABLE As Short = 2
    Private Const DRV_FIXED2 As Short = 3 'this may not be returned in all cases
    Private Const DRV_NETWORK As Short = 4
    Private Const DRV_CDROM As Short = 5
    Private Const DRV_RAMDISK As Short = 6

    Private Structure FILETIME
        Public dwLowDateTime As Integer
        Public dwHighDateTime As Integer
    End Structure

    Public Sub Test()
        Dim sTestPath As String
        sTestPath = "c:\autoexec.bat"

        ItemExist(sTestPath)


    End Sub

    Private Declare Function GetDriveType Lib "kernel32" Alias "GetDriveTypeA" (ByVal nDrive As String) As Integer

    ''' <summary>
    ''' ByRef, so the caller's string is rewritten to the upper-case letter plus colon (e.g. "d\x"
    ''' becomes "D:") before the Win32 call.
    ''' </summary>
    Private Function TypeOfDrive(ByRef sDriveLtr As String) As Integer
        Dim ntype As Integer

        If sDriveLtr.Trim.Length = 0 Then
            Return 0
        End If

        sDriveLtr = sDriveLtr.Substring(0, 1).ToUpperInvariant

        sDriveLtr = sDriveLtr & ":"
        ntype = GetDriveType(sDriveLtr)


        Select Case ntype
            Case DRV_FIXED1, DRV_REMOVABLE, DRV_FIXED2, DRV_NETWORK, DRV_CDROM, DRV_RAMDISK
                Return ntype
        End Select

        Return 0

    End Function

    ''' <summary>
    ''' Expects a non-blank path, because the last-character check indexes the trimmed string.
    ''' </summary>
    Public Function ItemExist(ByRef sSearchItem As String) As Boolean
        Dim nType As Integer
        Dim sItem As String

        sItem = sSearchItem.Trim
        If sItem.Chars(sItem.Length - 1) = "\"c Then
            'This eliminates the back slash at the end
            sItem = sItem.Substring(0, sItem.Length - 1)
        End If
        Dim sDrive As String = sItem.Substring(0, 1).ToLowerInvariant

        If GetDriveString.ToLowerInvariant.IndexOf(sDrive, StringComparison.Ordinal) = -1 Then
            'this drive not located
            Return False
        End If

        nType = TypeOfDrive(sDrive)
        If nType = 0 Then
            Return False
        ElseIf sItem.Length < 4 AndAlso nType <= DRV_RAMDISK AndAlso sItem.Length = 2 Then
            Return True
        ElseIf File.Exists(sItem) OrElse Directory.Exists(sItem) Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Function GetDriveString() As String
        Return String.Join(Utility.NullChar.ToString(), Directory.GetLogicalDrives())
    End Function

#End Region

End Module
