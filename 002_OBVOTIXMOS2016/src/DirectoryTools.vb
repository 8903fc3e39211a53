' Lists, creates and removes Windows subst drive mappings, and translates a path on a substituted
' drive into the directory behind it. GetRealPath runs subst with no arguments and clears the
' shared _substDrives string at its start. p_OutputDataReceived then appends each output line to
' that string. GetAllDrives calls GetRealPath only to fill the string, then parses it. SubstDrive
' always removes any mapping on the letter before it creates the new one.
Imports System.Diagnostics
Imports System.IO

Public NotInheritable Class DirectoryTools
    ''' <summary>
    ''' Holds the last subst listing, with lines joined by CRLF, such as "S:\: =&gt; C:\WORK"; it is
    ''' empty when no mapping exists.
    ''' </summary>
    Private Shared _substDrives As String

    Private Sub New()
    End Sub

    Public Shared Function GetAllDrives() As DataTable
        Dim drives As DataTable = New DataTable
        drives.Columns.Add("DRIVE")
        drives.Columns.Add("SUBST", GetType(Boolean))
        drives.Columns.Add("DIR")

        Dim lDrives As String() = System.IO.Directory.GetLogicalDrives
        Dim i As Integer
        Dim sItem As String
        For i = 0 To lDrives.Length - 1
            sItem = lDrives(i)
            drives.Rows.Add(sItem.Substring(0, 1), False, "")
        Next

        ' check Substed drives...
        GetRealPath("C:\")
        For Each line In _substDrives.Split({vbCr & vbLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            ' A line "S:\: => C:\WORK" splits on the separator into "S" and "C:\WORK", so d(0)
            ' matches the one-letter DRIVE values added above.
            Dim d As String() = line.Split({":\: => "}, StringSplitOptions.RemoveEmptyEntries)
            If d.Length > 1 Then
                Dim modified As DataRow() = drives.Select("DRIVE = '" & d(0) & "'")
                If modified IsNot Nothing AndAlso modified.Count > 0 Then
                    modified(0)("SUBST") = True
                    modified(0)("DIR") = d(1)
                End If
            End If
        Next

        ' Commits the edits so every row is returned in the Unchanged state.
        drives.AcceptChanges()
        Return drives
    End Function

    Public Shared Function GetRealPath(pathToCheck As String) As String
        _substDrives = ""
        Dim root As String = Path.GetPathRoot(pathToCheck)
        Dim retVal As String = pathToCheck
        Dim process As New Process()
        process.StartInfo = New ProcessStartInfo("subst")
        process.StartInfo.RedirectStandardOutput = True
        AddHandler process.OutputDataReceived, AddressOf p_OutputDataReceived
        process.StartInfo.CreateNoWindow = True
        process.StartInfo.UseShellExecute = False
        process.Start()
        process.BeginOutputReadLine()
        ' The parameterless wait also waits for the redirected output to reach end of stream, so
        ' _substDrives is complete before it is parsed below.
        process.WaitForExit()

        ' are we checking for a substituted drive?
        For Each line In _substDrives.Split({vbCr & vbLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If line.Length > 3 AndAlso line.Substring(0, 3).ToUpperInvariant = root.ToUpperInvariant Then
                ' Skips the 8 characters of "S:\: => ". For example, "s:\a\b.txt" with the line
                ' "S:\: => C:\Work" gives "C:\WORK" + "\a\b.txt"; a path whose root matches no
                ' line comes back unchanged.
                Dim substDir As String = line.Substring(8).ToUpperInvariant
                Dim subPath As String = pathToCheck.Substring(3)
                If Not subPath.StartsWith("\", StringComparison.Ordinal) Then subPath = "\" + subPath
                retVal = substDir + subPath
                Exit For
            End If
        Next

        process.Dispose()
        Return retVal
    End Function

    Public Shared Function IsDriveReal(drive As String) As Boolean
        Dim drives As DataTable = GetAllDrives()
        ' DRIVE holds only the letter, so drive must be passed as "C", not "C:"; a letter that is
        ' not listed gives False.
        Dim rows As DataRow() = drives.Select("SUBST = False AND DRIVE = '" + drive + "'")
        Return rows.Length > 0

    End Function

    Private Shared Sub p_OutputDataReceived(sender As System.Object, e As System.Diagnostics.DataReceivedEventArgs)
        If Not (e.Data Is Nothing) Then
            If _substDrives.Length > 0 Then
                _substDrives += vbCrLf & e.Data
            Else
                _substDrives = e.Data
            End If
        End If
    End Sub

    Public Shared Sub SubstDrive(drive As String, dir As String)
        Dim d As New DirectoryInfo(dir)
        ' subst needs an existing target, so the directory is created first.
        If Not d.Exists Then d.Create()
        UnSubstDrive(drive)
        If Not drive.EndsWith(":", StringComparison.Ordinal) Then drive += ":"
        Dim process As New Process()
        process.StartInfo = New ProcessStartInfo("subst")
        process.StartInfo.CreateNoWindow = True
        process.StartInfo.UseShellExecute = False
        process.StartInfo.Arguments = drive & " " & Chr(34) & d.FullName & Chr(34)
        process.Start()
        process.WaitForExit()
        process.Dispose()
        process = Nothing
    End Sub

    Public Shared Sub UnSubstDrive(drive As String)
        Dim process As New Process()
        process.StartInfo = New ProcessStartInfo("subst")
        process.StartInfo.CreateNoWindow = True
        process.StartInfo.UseShellExecute = False
        ' Trimming and then re-adding the colon makes both "S" and "S:" give "S: /D".
        process.StartInfo.Arguments = drive.TrimEnd(":"c) & ": /D "
        process.Start()
        process.WaitForExit()
        process.Dispose()
        process = Nothing
    End Sub

End Class
