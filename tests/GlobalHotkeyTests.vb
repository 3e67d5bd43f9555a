''' <summary>
''' Starts the built GlobalHotkey.exe under Mono the way its manager does, presses keys on the
''' X display with xdotool and reads and writes the program settings that the manager uses.
''' The tests share one display and one settings store, so they run one at a time.
''' </summary>
Public Class GlobalHotkeyTests
    Implements IDisposable

    ''' <summary>
    ''' This is the application name under which SaveSetting and GetSetting store values. The
    ''' program under test reads and writes the same store.
    ''' </summary>
    Private Const APP_REG_NAME As String = "MouseAndKeyRecorder"
    Private MOdProcess As Process

    ' A "1" left in GlobalHotKeyClose tells when Load has run: Load resets it to "0".
    Private Sub StartProgram(ByVal p_Arguments As String, Optional ByVal p_LangFile As String = "")
        ' Each start resets the trigger and the number to "0", so a value seen later can only come
        ' from this run. The close flag is set to "1" for the wait below.
        SaveSetting(APP_REG_NAME, "Language", "LangFile", p_LangFile)
        SaveSetting(APP_REG_NAME, "Replay", "GlobalHotKeyTrigger", "0")
        SaveSetting(APP_REG_NAME, "Replay", "GlobalHotkeyNumber", "0")
        SaveSetting(APP_REG_NAME, "Replay", "GlobalHotKeyClose", "1")
        Dim tmpExe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GlobalHotkey.exe")
        MOdProcess = Process.Start(New ProcessStartInfo("mono", """" & tmpExe & """ " & p_Arguments) With {.UseShellExecute = False})
        ' Load clears the close flag within 20 seconds, or the test fails. The extra second then
        ' passes before any keys are sent.
        Assert.True(WaitFor("GlobalHotKeyClose", "0", 20000), "the program did not start")
        Threading.Thread.Sleep(1000)
    End Sub

    Private Sub StopProgram()
        SaveSetting(APP_REG_NAME, "Replay", "GlobalHotKeyClose", "1")
        ' Writing "1" asks the program to close. It is killed if it has not exited after 5
        ' seconds.
        If Not MOdProcess.WaitForExit(5000) Then MOdProcess.Kill()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit disposes the class after each test, so a program still running is stopped even
        ' when an assert failed.
        If MOdProcess IsNot Nothing AndAlso Not MOdProcess.HasExited Then StopProgram()
    End Sub

    Private Shared Sub PressKeys(ByVal p_Keys As String)
        ' xdotool sends a press and release for each combination. Waiting for it to exit ensures
        ' the keys were sent before polling starts.
        Process.Start(New ProcessStartInfo("xdotool", "key " & p_Keys) With {.UseShellExecute = False}).WaitForExit()
    End Sub

    Private Shared Function WaitFor(ByVal p_Key As String, ByVal p_Value As String, Optional ByVal p_Milliseconds As Integer = 5000) As Boolean
        Dim tmpWatch As Stopwatch = Stopwatch.StartNew()
        ' The setting is polled every 100 ms. A 1500 ms limit gives about 15 checks before False
        ' is returned.
        Do Until GetSetting(APP_REG_NAME, "Replay", p_Key) = p_Value
            If tmpWatch.ElapsedMilliseconds > p_Milliseconds Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    <Fact>
    Public Sub LeftoverCloseRequestIsClearedAndANewOneEndsTheProgram()
        ' The close flag is "1" when the program starts. Running after 1.5 seconds shows Load
        ' ignored that leftover request.
        StartProgram("--a ctrl --c F5 --n 3")
        Threading.Thread.Sleep(1500)
        Assert.False(MOdProcess.HasExited)

        SaveSetting(APP_REG_NAME, "Replay", "GlobalHotKeyClose", "1")
        Assert.True(MOdProcess.WaitForExit(5000))
    End Sub

    <Fact>
    Public Sub CtrlF5IsReportedWithItsNumberOnlyWhenTheModifiersMatchExactly()
        StartProgram("--a ctrl --c F5 --n 3")
        ' The extra Shift must not match the ctrl hotkey, so both the trigger and the number stay
        ' "0".
        PressKeys("ctrl+shift+F5")
        Assert.False(WaitFor("GlobalHotKeyTrigger", "1", 1500))
        Assert.Equal("0", GetSetting(APP_REG_NAME, "Replay", "GlobalHotkeyNumber"))

        PressKeys("ctrl+F5")
        Assert.True(WaitFor("GlobalHotKeyTrigger", "1"))
        Assert.Equal("3", GetSetting(APP_REG_NAME, "Replay", "GlobalHotkeyNumber"))
    End Sub

    <Fact>
    Public Sub ANumberThatIsNotANumberIsReportedAsZero()
        StartProgram("--a ctrl --c F5 --n x")
        ' The preset "9" shows that the non-numeric "x" is actually written out as "0".
        SaveSetting(APP_REG_NAME, "Replay", "GlobalHotkeyNumber", "9")
        PressKeys("ctrl+F5")
        Assert.True(WaitFor("GlobalHotKeyTrigger", "1"))
        Assert.Equal("0", GetSetting(APP_REG_NAME, "Replay", "GlobalHotkeyNumber"))
    End Sub

    <Fact>
    Public Sub TheLanguageFileReassignsKeysAndShiftedDigits()
        ' With German.lng, a hotkey on z fires for the y key and not for z.
        StartProgram("--c z --n 4", "German.lng")
        PressKeys("z")
        Assert.False(WaitFor("GlobalHotKeyTrigger", "1", 1500))
        PressKeys("y")
        Assert.True(WaitFor("GlobalHotKeyTrigger", "1"))
        StopProgram()

        StartProgram("--a shift --c / --n 5", "German.lng")
        ' With German.lng, "/" is reached as Shift+7.
        PressKeys("shift+7")
        Assert.True(WaitFor("GlobalHotKeyTrigger", "1"))
        StopProgram()

        ' A line that cannot be stored, here an empty line right after the header, gives the US layout.
        IO.File.WriteAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NLS", "Broken.lng"), "[KeyAssignments]" & vbLf & vbLf & "89=z,FALSE" & vbLf)
        StartProgram("--c y --n 6", "Broken.lng")
        PressKeys("y")
        Assert.True(WaitFor("GlobalHotKeyTrigger", "1"))
    End Sub

    <Fact>
    Public Sub ShiftQuoteWithoutLanguageFileLeavesTheHotkeyWorking()
        ' Without a language file, "!" is Shift+1.
        StartProgram("--a shift --c ! --n 1")
        PressKeys("shift+1")
        Assert.True(WaitFor("GlobalHotKeyTrigger", "1"))

        ' The trigger is reset so that only a second firing, after Shift+apostrophe, makes it "1"
        ' again.
        SaveSetting(APP_REG_NAME, "Replay", "GlobalHotKeyTrigger", "0")
        PressKeys("shift+apostrophe")
        PressKeys("shift+1")
        Assert.True(WaitFor("GlobalHotKeyTrigger", "1"))
        Assert.False(MOdProcess.HasExited)
    End Sub
End Class
