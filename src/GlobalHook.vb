''' <summary>
''' Global low-level keyboard hook: raises KeyDown for every key pressed anywhere, with the
''' modifiers held (Keys.Shift, Keys.Control, Keys.Alt). Setting e.Handled swallows the key.
''' </summary>
Public Class GlobalHook
    ''' <summary>
    ''' WH_KEYBOARD_LL (13) selects the low-level keyboard hook, which sees keys before any window
    ''' does. WM_SYSKEYDOWN is the key-down message Windows sends while Alt is held.
    ''' </summary>
    Private Const WH_KEYBOARD_LL As Integer = 13
    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_SYSKEYDOWN As Integer = &H104

    ''' <summary>
    ''' Field order and sizes must match the native KBDLLHOOKSTRUCT, because KeyboardProc copies it
    ''' straight from lParam.
    ''' </summary>
    Private Structure KBDLLHOOKSTRUCT
        Public vkCode As Integer
        Public scanCode As Integer
        Public flags As Integer
        Public time As Integer
        Public dwExtraInfo As IntPtr
    End Structure

    Private Delegate Function KeyboardHookProc(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Private Declare Unicode Function SetWindowsHookEx Lib "user32.dll" Alias "SetWindowsHookExW" (ByVal idHook As Integer, ByVal lpfn As KeyboardHookProc, ByVal hMod As IntPtr, ByVal dwThreadId As Integer) As IntPtr
    Private Declare Function UnhookWindowsHookEx Lib "user32.dll" (ByVal hhk As IntPtr) As Boolean
    Private Declare Function CallNextHookEx Lib "user32.dll" (ByVal hhk As IntPtr, ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    Private Declare Function GetKeyState Lib "user32.dll" (ByVal nVirtKey As Integer) As Short

    Public Event KeyDown As KeyEventHandler

    ' the delegate stays referenced here while user32 may call it
    Private MOdHookProc As KeyboardHookProc
    ''' <summary>
    ''' Zero means no hook is installed. InstallHooks tests this, and RemoveHooks sets it back to
    ''' zero so the hook can be installed again.
    ''' </summary>
    Private MOdHookHandle As IntPtr

    Public Sub InstallHooks()
        ' one hook at a time: under Mono the form's Load runs twice
        If MOdHookHandle <> IntPtr.Zero Then Exit Sub
        MOdHookProc = AddressOf KeyboardProc
        ' Thread id 0 together with this assembly's module handle makes the hook global, so it
        ' sees keys sent to every window on the desktop.
        MOdHookHandle = SetWindowsHookEx(WH_KEYBOARD_LL, MOdHookProc, Marshal.GetHINSTANCE(GetType(GlobalHook).Module), 0)
    End Sub

    Public Sub RemoveHooks()
        UnhookWindowsHookEx(MOdHookHandle)
        MOdHookHandle = IntPtr.Zero
    End Sub

    Private Function KeyboardProc(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        ' A negative nCode must go straight to CallNextHookEx. Key-up messages are never reported
        ' and always pass through.
        If (nCode >= 0) And ((wParam.ToInt32() = WM_KEYDOWN) Or (wParam.ToInt32() = WM_SYSKEYDOWN)) Then
            Dim tmpHookStruct As KBDLLHOOKSTRUCT = Marshal.PtrToStructure(lParam, GetType(KBDLLHOOKSTRUCT))
            Dim tmpKeyData As Keys = CType(tmpHookStruct.vkCode, Keys)
            ' GetKeyState sets the high bit, which makes the Short negative, while the key is
            ' down. For example, Ctrl+F5 gives Keys.F5 (&H74) Or Keys.Control (&H20000), which is
            ' &H20074.
            If GetKeyState(Keys.ShiftKey) < 0 Then tmpKeyData = tmpKeyData Or Keys.Shift
            If GetKeyState(Keys.ControlKey) < 0 Then tmpKeyData = tmpKeyData Or Keys.Control
            If GetKeyState(Keys.Menu) < 0 Then tmpKeyData = tmpKeyData Or Keys.Alt

            Dim tmpArgs As New KeyEventArgs(tmpKeyData)
            RaiseEvent KeyDown(Me, tmpArgs)
            ' A nonzero return without calling CallNextHookEx stops the key from reaching later
            ' hooks and the focused window.
            If tmpArgs.Handled Then Return New IntPtr(1)
        End If
        Return CallNextHookEx(MOdHookHandle, nCode, wParam, lParam)
    End Function
End Class
