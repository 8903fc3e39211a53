' Stand-in for OBVOTIX.WinAPI: Windows' user32, dwmapi and kernel32 calls cannot be had here, so
' each member does with Windows Forms what it can. A window handle is the handle of a control of
' this process; any other handle is not a window (IsWindow False, queries empty, messages dropped).
' A window's class name is its control's type name.
Imports System.Text

Namespace OBVOTIX.WinAPI

    Public Module WinAPI

        Public Const WM_CLOSE As UInteger = &H10
        Public Const WM_KEYDOWN As UInteger = &H100
        Public Const WM_KEYUP As UInteger = &H101
        Public Const VK_ESCAPE As Integer = &H1B

        Private Const WS_VISIBLE As Long = &H10000000
        Private Const WS_DISABLED As Long = &H8000000
        Private Const WS_MAXIMIZE As Long = &H1000000

        Public Enum Keys
            Escape = 27
        End Enum

        Public Enum ShowWindowCommands
            Hide = 0
            Normal = 1
            ShowMinimized = 2
            Maximize = 3
            ShowMaximized = 3
            ShowNoActivate = 4
            Show = 5
            Minimize = 6
            ShowMinNoActive = 7
            ShowNA = 8
            Restore = 9
            ShowDefault = 10
            ForceMinimize = 11
        End Enum

        Public Enum DialogBoxCommandID
            IDOK = 1
            IDCANCEL = 2
            IDABORT = 3
            IDRETRY = 4
            IDIGNORE = 5
            IDYES = 6
            IDNO = 7
            IDCLOSE = 8
            IDHELP = 9
            IDTRYAGAIN = 10
            IDCONTINUE = 11
        End Enum

        Public Enum DWMWINDOWATTRIBUTE
            Cloaked = 14
        End Enum

        Public Enum WindowLongFlags
            GWL_EXSTYLE = -20
            GWL_STYLE = -16
        End Enum

        Public Structure WINDOWPLACEMENT
            Public length As Integer
            Public flags As Integer
            Public showCmd As ShowWindowCommands
            Public rcNormalPosition As Drawing.Rectangle
        End Structure

        Public Structure OsVersionInfoEx
            Public OSVersionInfoSize As Integer
            Public MajorVersion As Integer
            Public MinorVersion As Integer
            Public BuildNumber As Integer
            Public PlatformId As Integer
            Public CSDVersion As String
            Public ServicePackMajor As UShort
            Public ServicePackMinor As UShort
            Public SuiteMask As UShort
            Public ProductType As Byte
            Public Reserved As Byte
        End Structure

        Private Function Find(hWnd As IntPtr) As Control
            If hWnd = IntPtr.Zero Then Return Nothing
            Dim window As Control = Control.FromHandle(hWnd)
            If window Is Nothing OrElse window.IsDisposed Then Return Nothing
            Return window
        End Function

        ''' <summary>Runs action on the window's thread: queued when post is True, else waited for.</summary>
        Private Function OnWindow(hWnd As IntPtr, action As Action(Of Control), post As Boolean) As Boolean
            Dim window As Control = Find(hWnd)
            If window Is Nothing Then Return False
            If Not window.InvokeRequired Then
                action(window)
            ElseIf post Then
                window.BeginInvoke(action, window)
            Else
                window.Invoke(action, window)
            End If
            Return True
        End Function

        ''' <summary>
        ''' WM_CLOSE closes a form as a posted WM_CLOSE does (no user's close); key messages reach
        ''' the control's key events; any other message goes to the control's WndProc.
        ''' </summary>
        Private Sub Deliver(window As Control, msg As UInteger, wParam As IntPtr, lParam As IntPtr)
            Select Case msg
                Case WM_CLOSE
                    If TypeOf window Is Form Then CloseForm(DirectCast(window, Form))
                Case WM_KEYDOWN, WM_KEYUP
                    ' Key messages reach the control with lParam zero, so the lParam the caller
                    ' passed is dropped; Windows hands the window the lParam as given.
                    Dim message As Message = Message.Create(window.Handle, CInt(msg), wParam, IntPtr.Zero)
                    window.PreProcessMessage(message)
                Case Else
                    CallWndProc(window, CInt(msg), wParam, lParam)
            End Select
        End Sub

        Private ReadOnly WndProcMethod As Reflection.MethodInfo = GetType(Control).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

        Private Sub CallWndProc(window As Control, msg As Integer, wParam As IntPtr, lParam As IntPtr)
            WndProcMethod.Invoke(window, New Object() {Message.Create(window.Handle, msg, wParam, lParam)})
        End Sub

        ''' <summary>
        ''' The form's closing events see CloseReason.None, as for a WM_CLOSE posted on Windows
        ''' (Mono's Close() reports every close as UserClosing).
        ''' </summary>
        Private Sub CloseForm(form As Form)
            Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            Dim fireClosing As Reflection.MethodInfo = GetType(Form).GetMethod("FireClosingEvents", flags)
            Dim suppressClosing As Reflection.FieldInfo = GetType(Form).GetField("suppress_closing_events", flags)
            If fireClosing Is Nothing OrElse suppressClosing Is Nothing Then
                form.Close()
            ElseIf Not CBool(fireClosing.Invoke(form, New Object() {CloseReason.None, False})) Then
                suppressClosing.SetValue(form, True)
                form.Close()
            End If
        End Sub

        Public Function PostMessage(hWnd As IntPtr, Msg As UInteger, wParam As IntPtr, lParam As IntPtr) As Boolean
            ' On the window's own thread the message is handled before PostMessage returns, unlike
            ' Windows, which always queues a posted message and returns at once.
            Return OnWindow(hWnd, Sub(w) Deliver(w, Msg, wParam, lParam), True)
        End Function

        Public Function SendMessage(hWnd As IntPtr, Msg As UInteger, wParam As IntPtr, lParam As IntPtr) As IntPtr
            OnWindow(hWnd, Sub(w) Deliver(w, Msg, wParam, lParam), False)
            ' Always zero, whatever handling the message got; Windows returns the window
            ' procedure's result.
            Return IntPtr.Zero
        End Function

        ''' <summary>Every window here belongs to this process and its message loop.</summary>
        Public Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
            If Find(hWnd) Is Nothing Then
                lpdwProcessId = 0
                Return 0
            End If
            lpdwProcessId = Diagnostics.Process.GetCurrentProcess().Id
            ' The thread id is that of the calling thread, not of the thread that made the window,
            ' which is what Windows gives.
            Return Threading.Thread.CurrentThread.ManagedThreadId
        End Function

        Public Function AttachThreadInput(idAttach As Integer, idAttachTo As Integer, fAttach As Boolean) As Boolean
            ' Only idAttachTo is checked and nothing is attached; idAttach and fAttach are
            ' ignored, whereas Windows joins or detaches the two threads' input states.
            Return idAttachTo <> 0
        End Function

        Public Function AttachThreadInput(idAttach As UInteger, idAttachTo As UInteger, fAttach As Boolean) As Boolean
            Return idAttachTo <> 0UI
        End Function

        Public Function SetForegroundWindow(hWnd As IntPtr) As Boolean
            Return OnWindow(hWnd, Sub(w) w.FindForm()?.Activate(), True)
        End Function

        ''' <summary>Presses (keyDown True) the virtual key in the active form of this process.</summary>
        Public Sub SendKeysA(key As Short, keyDown As Boolean)
            If Not keyDown OrElse Form.ActiveForm Is Nothing Then Return
            Dim keyName As String = If(key = VK_ESCAPE, "{ESC}", ChrW(key).ToString())
            Form.ActiveForm.BeginInvoke(Sub() SendKeys.Send(keyName))
        End Sub

        Public Function IsWindow(hWnd As IntPtr) As Boolean
            Return Find(hWnd) IsNot Nothing
        End Function

        Public Function IsWindowVisible(hWnd As IntPtr) As Boolean
            Dim window As Control = Find(hWnd)
            Return window IsNot Nothing AndAlso window.Visible
        End Function

        Public Function IsWindowEnabled(hWnd As IntPtr) As Boolean
            Dim window As Control = Find(hWnd)
            Return window IsNot Nothing AndAlso window.Enabled
        End Function

        ''' <summary>The desktop is the screen itself, not a control: IntPtr.Zero.</summary>
        Public Function GetDesktopWindow() As IntPtr
            ' Windows returns a real handle for the desktop window, never zero.
            Return IntPtr.Zero
        End Function

        Public Function ShowWindow(hWnd As IntPtr, nCmdShow As ShowWindowCommands) As Boolean
            ' The result only tells whether the window was found; Windows' ShowWindow returns
            ' whether the window was visible before the call.
            Return OnWindow(hWnd, Sub(w)
                                      Dim form As Form = TryCast(w, Form)
                                      Select Case nCmdShow
                                          Case ShowWindowCommands.Hide
                                              w.Hide()
                                              Return
                                          Case ShowWindowCommands.ShowMaximized
                                              If form IsNot Nothing Then form.WindowState = FormWindowState.Maximized
                                          Case ShowWindowCommands.ShowMinimized, ShowWindowCommands.Minimize, ShowWindowCommands.ForceMinimize
                                              If form IsNot Nothing Then form.WindowState = FormWindowState.Minimized
                                          Case ShowWindowCommands.Normal, ShowWindowCommands.Restore
                                              If form IsNot Nothing Then form.WindowState = FormWindowState.Normal
                                      End Select
                                      w.Show()
                                  End Sub, False)
        End Function

        ''' <summary>Moves and sizes the window, in screen coordinates for a top-level one.</summary>
        Public Sub MoveSizeWindow(hWndParent As IntPtr, hWnd As IntPtr, x As Integer, y As Integer, width As Integer, height As Integer)
            OnWindow(hWnd, Sub(w)
                               Dim form As Form = TryCast(w, Form)
                               If form IsNot Nothing Then form.WindowState = FormWindowState.Normal
                               w.Bounds = New Drawing.Rectangle(x, y, width, height)
                           End Sub, False)
        End Sub

        Public Function GetWindowPlacementData(hWnd As IntPtr) As WINDOWPLACEMENT
            Dim placement As New WINDOWPLACEMENT With {.showCmd = ShowWindowCommands.Hide}
            Dim window As Control = Find(hWnd)
            If window Is Nothing Then Return placement
            placement.rcNormalPosition = window.Bounds
            Dim form As Form = TryCast(window, Form)
            If Not window.Visible Then
                placement.showCmd = ShowWindowCommands.Hide
            ElseIf form IsNot Nothing AndAlso form.WindowState = FormWindowState.Maximized Then
                placement.showCmd = ShowWindowCommands.ShowMaximized
            ElseIf form IsNot Nothing AndAlso form.WindowState = FormWindowState.Minimized Then
                placement.showCmd = ShowWindowCommands.ShowMinimized
            Else
                placement.showCmd = ShowWindowCommands.Normal
            End If
            Return placement
        End Function

        Private Function Children(window As Control) As IEnumerable(Of Control)
            Dim found As New List(Of Control)
            If window Is Nothing Then Return found
            For Each child As Control In window.Controls
                found.Add(child)
                found.AddRange(Children(child))
            Next
            Return found
        End Function

        Private Function Matches(window As Control, className As String, windowTitle As String) As Boolean
            Return (String.IsNullOrEmpty(className) OrElse window.GetType().Name.Equals(className, StringComparison.OrdinalIgnoreCase)) AndAlso
                (String.IsNullOrEmpty(windowTitle) OrElse window.Text = windowTitle)
        End Function

        Public Function GetChildWindows(hWndParent As IntPtr) As List(Of IntPtr)
            Return Children(Find(hWndParent)).Select(Function(c) c.Handle).ToList()
        End Function

        Public Function FindDirectChildWindow(hWndParent As IntPtr, className As String, windowTitle As String) As IntPtr
            Dim parent As Control = Find(hWndParent)
            If parent Is Nothing Then Return IntPtr.Zero
            Dim child As Control = parent.Controls.Cast(Of Control)().FirstOrDefault(Function(c) Matches(c, className, windowTitle))
            Return If(child Is Nothing, IntPtr.Zero, child.Handle)
        End Function

        Public Function FindChildWindow(hWndParent As IntPtr, className As String, windowTitle As String) As IntPtr
            Dim child As Control = Children(Find(hWndParent)).FirstOrDefault(Function(c) Matches(c, className, windowTitle))
            Return If(child Is Nothing, IntPtr.Zero, child.Handle)
        End Function

        Public Function FindAllChildrenWithClass(hWndParent As IntPtr, className As String, recursive As Boolean) As List(Of IntPtr)
            Dim parent As Control = Find(hWndParent)
            Dim candidates As IEnumerable(Of Control) = If(recursive, Children(parent), If(parent Is Nothing, New List(Of Control), parent.Controls.Cast(Of Control)()))
            Return candidates.Where(Function(c) Matches(c, className, Nothing)).Select(Function(c) c.Handle).ToList()
        End Function

        Public Function GetClassName(hWnd As IntPtr, lpClassName As StringBuilder, nMaxCount As Integer) As Integer
            Dim window As Control = Find(hWnd)
            If window Is Nothing OrElse nMaxCount <= 0 Then Return 0
            Dim name As String = window.GetType().Name
            If name.Length > nMaxCount - 1 Then name = name.Substring(0, nMaxCount - 1)
            lpClassName.Clear().Append(name)
            Return name.Length
        End Function

        ''' <summary>The form's button for that result; 0 gives the form's default (accept) button.</summary>
        Public Function GetDlgItem(hDlg As IntPtr, nIDDlgItem As DialogBoxCommandID) As IntPtr
            Dim form As Form = TryCast(Find(hDlg), Form)
            If form Is Nothing Then Return IntPtr.Zero
            Dim button As Control = Nothing
            If nIDDlgItem = 0 Then
                button = TryCast(form.AcceptButton, Control)
            Else
                button = Children(form).OfType(Of Button)().FirstOrDefault(Function(b) CInt(b.DialogResult) = DialogResultOf(nIDDlgItem))
            End If
            Return If(button Is Nothing, IntPtr.Zero, button.Handle)
        End Function

        Private Function DialogResultOf(id As DialogBoxCommandID) As Integer
            Select Case id
                Case DialogBoxCommandID.IDOK : Return DialogResult.OK
                Case DialogBoxCommandID.IDCANCEL, DialogBoxCommandID.IDCLOSE : Return DialogResult.Cancel
                Case DialogBoxCommandID.IDABORT : Return DialogResult.Abort
                Case DialogBoxCommandID.IDRETRY, DialogBoxCommandID.IDTRYAGAIN : Return DialogResult.Retry
                Case DialogBoxCommandID.IDIGNORE, DialogBoxCommandID.IDCONTINUE : Return DialogResult.Ignore
                Case DialogBoxCommandID.IDYES : Return DialogResult.Yes
                Case DialogBoxCommandID.IDNO : Return DialogResult.No
            End Select
            Return -1
        End Function

        ''' <summary>No window is cloaked here; the call succeeds (0) for a window.</summary>
        Public Function DwmGetWindowAttribute(hWnd As IntPtr, dwAttribute As DWMWINDOWATTRIBUTE, ByRef pvAttribute As Boolean, cbAttribute As Integer) As Integer
            pvAttribute = False
            Return If(Find(hWnd) Is Nothing, &H80070006, 0)
        End Function

        Public Function GetWindowLongPtr(hWnd As IntPtr, nIndex As WindowLongFlags) As IntPtr
            Dim window As Control = Find(hWnd)
            ' Only GWL_STYLE answers, and only with the visible, disabled and maximized bits;
            ' Windows returns the full style, and the extended style for GWL_EXSTYLE, which gives
            ' zero here.
            If window Is Nothing OrElse nIndex <> WindowLongFlags.GWL_STYLE Then Return IntPtr.Zero
            Dim style As Long = 0
            If window.Visible Then style = style Or WS_VISIBLE
            If Not window.Enabled Then style = style Or WS_DISABLED
            Dim form As Form = TryCast(window, Form)
            If form IsNot Nothing AndAlso form.WindowState = FormWindowState.Maximized Then style = style Or WS_MAXIMIZE
            Return New IntPtr(style)
        End Function

        ''' <summary>Keeps three condition bits for each type bit, as Windows does.</summary>
        Public Function VerSetConditionMask(conditionMask As ULong, typeMask As UInteger, condition As Byte) As ULong
            Return conditionMask Or (CULng(condition And 7) << (VerSetConditionMaskIndex(typeMask) * 3))
        End Function

        ''' <summary>
        ''' Compares osvi with this system: the version from Environment.OSVersion, no service pack,
        ''' no suites, a workstation (product type 1). Major, minor and service pack compare as one
        ''' version, under the condition of the first of them asked for.
        ''' </summary>
        Public Function VerifyVersionInfo(ByRef osvi As OsVersionInfoEx, typeMask As UInteger, conditionMask As ULong) As Boolean
            Dim condition = Function(bit As UInteger) CInt((conditionMask >> (VerSetConditionMaskIndex(bit) * 3)) And 7UL)
            Dim system As Version = Environment.OSVersion.Version
            Dim result As Boolean = True
            If (typeMask And (2UI Or 1UI Or 32UI)) <> 0 Then
                Dim bit As UInteger = If((typeMask And 2UI) <> 0, 2UI, If((typeMask And 1UI) <> 0, 1UI, 32UI))
                Dim asked As New Version(If((typeMask And 2UI) <> 0, osvi.MajorVersion, system.Major), If((typeMask And 1UI) <> 0, osvi.MinorVersion, system.Minor), If((typeMask And 32UI) <> 0, CInt(osvi.ServicePackMajor), 0))
                result = result AndAlso Compare(New Version(system.Major, system.Minor, 0).CompareTo(asked), condition(bit))
            End If
            If (typeMask And 64UI) <> 0 Then result = result AndAlso If(condition(64UI) = 7, False, osvi.SuiteMask = 0)
            If (typeMask And 128UI) <> 0 Then result = result AndAlso Compare(1.CompareTo(CInt(osvi.ProductType)), condition(128UI))
            Return result
        End Function

        Private Function VerSetConditionMaskIndex(bit As UInteger) As Integer
            Dim index As Integer = 0
            While bit > 1UI
                bit >>= 1
                index += 1
            End While
            Return index
        End Function

        Private Function Compare(order As Integer, condition As Integer) As Boolean
            Select Case condition
                Case 1 : Return order = 0
                Case 2 : Return order > 0
                Case 3 : Return order >= 0
                Case 4 : Return order < 0
                Case 5 : Return order <= 0
            End Select
            Return False
        End Function

        ' The exam window's calls (part 014): hot keys, redraws, the docked application bar.

        Public Enum WindowsMessages
            WM_SIZE = &H5
            WM_MOUSEACTIVATE = &H21
            WM_DISPLAYCHANGE = &H7E
            WM_NCHITTEST = &H84
            WM_NCLBUTTONDOWN = &HA1
            WM_NCLBUTTONDBLCLK = &HA3
            WM_SIZING = &H214
            WM_HOTKEY = &H312
        End Enum

        <Flags>
        Public Enum RedrawWindowFlags As UInteger
            Invalidate = &H1
            AllChildren = &H80
            UpdateNow = &H100
        End Enum

        <Flags>
        Public Enum SetWindowPosFlags As UInteger
            SWP_NOSIZE = &H1
            SWP_NOMOVE = &H2
            SWP_NOACTIVATE = &H10
        End Enum

        Public Enum ABMsg
            ABM_NEW = 0
            ABM_REMOVE = 1
            ABM_QUERYPOS = 2
            ABM_SETPOS = 3
        End Enum

        Public Enum ABEdge
            ABE_LEFT = 0
            ABE_TOP = 1
            ABE_RIGHT = 2
            ABE_BOTTOM = 3
        End Enum

        Public Structure RECT
            Public Left As Integer
            Public Top As Integer
            Public Right As Integer
            Public Bottom As Integer
        End Structure

        Public Structure APPBARDATA
            Public cbSize As Integer
            Public hWnd As IntPtr
            Public uCallbackMessage As Integer
            Public uEdge As Integer
            Public rc As RECT
            Public lParam As IntPtr
        End Structure

        Public ReadOnly HWND_TOP As IntPtr = IntPtr.Zero

        Private ReadOnly HotKeys As New List(Of KeyValuePair(Of Form, System.Windows.Forms.Keys))
        Private ReadOnly WindowMessages As New List(Of String)
        Private HotKeyFilter As HotKeyMessageFilter

        ''' <summary>
        ''' The key (with its modifiers) pressed in any window of this process reaches the form as
        ''' WM_HOTKEY, lParam holding the modifiers (Alt 1, Control 2, Shift 4) and the virtual key.
        ''' </summary>
        Public Function RegisterHotKey(form As Form, key As System.Windows.Forms.Keys) As Boolean
            SyncLock HotKeys
                If HotKeyFilter Is Nothing Then
                    HotKeyFilter = New HotKeyMessageFilter()
                    Application.AddMessageFilter(HotKeyFilter)
                End If
                HotKeys.Add(New KeyValuePair(Of Form, System.Windows.Forms.Keys)(form, key))
            End SyncLock
            ' Always True, even for a key already registered; Windows fails when the same key
            ' combination is already registered.
            Return True
        End Function

        Public Function UnregisterHotKey(form As Form) As Boolean
            SyncLock HotKeys
                Return HotKeys.RemoveAll(Function(h) h.Key Is form) > 0
            End SyncLock
        End Function

        Private Class HotKeyMessageFilter
            Implements IMessageFilter

            Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
                If m.Msg <> CInt(WM_KEYDOWN) AndAlso m.Msg <> &H104 Then Return False
                Dim key As System.Windows.Forms.Keys = CType(m.WParam.ToInt32() And &HFFFF, System.Windows.Forms.Keys) Or Control.ModifierKeys
                Dim target As Form
                SyncLock HotKeys
                    target = HotKeys.Where(Function(h) h.Value = key).Select(Function(h) h.Key).FirstOrDefault()
                End SyncLock
                If target Is Nothing OrElse target.IsDisposed Then Return False
                Dim modifiers As Integer = If((key And System.Windows.Forms.Keys.Alt) <> 0, 1, 0) Or If((key And System.Windows.Forms.Keys.Control) <> 0, 2, 0) Or If((key And System.Windows.Forms.Keys.Shift) <> 0, 4, 0)
                Dim vk As Integer = CInt(key And System.Windows.Forms.Keys.KeyCode)
                ' wParam is zero here; on Windows a WM_HOTKEY's wParam holds the id given at
                ' registration.
                CallWndProc(target, CInt(WindowsMessages.WM_HOTKEY), IntPtr.Zero, New IntPtr((vk << 16) Or modifiers))
                Return True
            End Function
        End Class

        ''' <summary>Numbers each message name from &amp;HC000 on, the same name the same number.</summary>
        Public Function RegisterWindowMessage(lpString As String) As Integer
            SyncLock WindowMessages
                If Not WindowMessages.Contains(lpString) Then WindowMessages.Add(lpString)
                Return &HC000 + WindowMessages.IndexOf(lpString)
            End SyncLock
        End Function

        ''' <summary>
        ''' The shell's application bars: a docked bar's rectangle is kept inside the screen's work
        ''' area; no work area is given up for it here.
        ''' </summary>
        Public Function SHAppBarMessage(dwMessage As Integer, ByRef pData As APPBARDATA) As UInteger
            Select Case CType(dwMessage, ABMsg)
                Case ABMsg.ABM_QUERYPOS, ABMsg.ABM_SETPOS
                    Dim area As Drawing.Rectangle = Screen.PrimaryScreen.WorkingArea
                    pData.rc.Left = Math.Max(pData.rc.Left, area.Left)
                    pData.rc.Right = Math.Min(pData.rc.Right, area.Right)
                    pData.rc.Bottom = Math.Min(pData.rc.Bottom, area.Bottom)
                    pData.rc.Top = Math.Max(pData.rc.Top, area.Top)
            End Select
            Return 1UI
        End Function

        Public Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr, x As Integer, y As Integer, cx As Integer, cy As Integer, uFlags As SetWindowPosFlags) As Boolean
            Return OnWindow(hWnd, Sub(w)
                                      If (uFlags And SetWindowPosFlags.SWP_NOMOVE) = 0 Then w.Location = New Drawing.Point(x, y)
                                      If (uFlags And SetWindowPosFlags.SWP_NOSIZE) = 0 Then w.Size = New Drawing.Size(cx, cy)
                                      ' Any other insert-after handle leaves the z-order
                                      ' untouched, while Windows places the window behind that
                                      ' one.
                                      If hWndInsertAfter = HWND_TOP Then w.BringToFront()
                                  End Sub, False)
        End Function

        Public Function GetActiveWindow() As IntPtr
            Dim active As Form = Form.ActiveForm
            Return If(active Is Nothing, IntPtr.Zero, active.Handle)
        End Function

        Public Function RedrawWindow(hWnd As IntPtr, lprcUpdate As IntPtr, hrgnUpdate As IntPtr, flags As RedrawWindowFlags) As Boolean
            ' lprcUpdate and hrgnUpdate are ignored, so the whole window is invalidated; Windows
            ' limits the redraw to that rectangle or region.
            Return OnWindow(hWnd, Sub(w)
                                      If (flags And RedrawWindowFlags.Invalidate) <> 0 Then w.Invalidate((flags And RedrawWindowFlags.AllChildren) <> 0)
                                      If (flags And RedrawWindowFlags.UpdateNow) <> 0 Then w.Update()
                                  End Sub, False)
        End Function

        Public Function UpdateWindow(hWnd As IntPtr) As Boolean
            Return OnWindow(hWnd, Sub(w) w.Update(), False)
        End Function

        Public Sub ClearClipboard()
            Clipboard.Clear()
        End Sub

        ''' <summary>The work area is the desktop's own here: it cannot be set (False).</summary>
        Public Function SetWorkspace(workArea As RECT) As Boolean
            Return False
        End Function

    End Module

End Namespace
