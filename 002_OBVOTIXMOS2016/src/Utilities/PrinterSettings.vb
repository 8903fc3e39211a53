Imports Microsoft.Win32

Namespace Utilities

    ''' <summary>
    ''' The user's printers as Windows lists them in the registry: HKCU\...\Windows NT\CurrentVersion
    ''' "Devices" and "PrinterPorts" hold one value per printer ("driver,port"), and "Windows\Device"
    ''' names the default printer ("name,driver,port"). MOSPrinter installs the capture printer
    ''' through these and keeps the old default to put back.
    ''' </summary>
    Public NotInheritable Class PrinterSettings

        Private Const WindowsNTKey As String = "Software\Microsoft\Windows NT\CurrentVersion"

        Private Sub New()
        End Sub

        Public Shared Function GetDefaultPrinter() As String
            Using windowsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(WindowsNTKey & "\Windows")
                Dim device As String = If(windowsKey Is Nothing, Nothing, CStr(windowsKey.GetValue("Device")))
                If String.IsNullOrEmpty(device) Then Return String.Empty
                Return device.Split(","c)(0)
            End Using
        End Function

        ''' <summary>A printer named printerName on driver printerDriver that prints into portFile.</summary>
        Public Shared Sub AddPrinter(ByVal printerName As String, ByVal printerDriver As String, ByVal portFile As String)
            Using devicesKey As RegistryKey = Registry.CurrentUser.CreateSubKey(WindowsNTKey & "\Devices")
                devicesKey.SetValue(printerName, $"{printerDriver},{portFile}")
            End Using
            Using portsKey As RegistryKey = Registry.CurrentUser.CreateSubKey(WindowsNTKey & "\PrinterPorts")
                portsKey.SetValue(printerName, $"{printerDriver},{portFile},15,45")
            End Using
        End Sub

        ''' <summary>Only a printer that is listed (or none, to clear) can become the default.</summary>
        Public Shared Sub SetDefaultPrinter(ByVal printerName As String)
            Dim device As String = String.Empty
            If Not String.IsNullOrEmpty(printerName) Then
                Using devicesKey As RegistryKey = Registry.CurrentUser.CreateSubKey(WindowsNTKey & "\Devices")
                    Dim entry As String = CStr(devicesKey.GetValue(printerName))
                    If entry Is Nothing Then Throw New ArgumentException($"The printer {printerName} is not installed.")
                    device = $"{printerName},{entry}"
                End Using
            End If
            Using windowsKey As RegistryKey = Registry.CurrentUser.CreateSubKey(WindowsNTKey & "\Windows")
                windowsKey.SetValue("Device", device)
            End Using
        End Sub

    End Class

End Namespace
