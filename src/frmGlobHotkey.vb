''' <summary>
''' Runs hidden and watches the whole keyboard for one hotkey given on the command line, reporting
''' each hit through Visual Basic registry settings under APP_REG_NAME. Load reads the --a modifier
''' names, the --c key text and the --n number, loads an optional language table, clears the close
''' flag and only then installs the global hooks. Each key-down goes through ParseKeyStrokes, which
''' turns the key code into text through the language tables or built-in tables. It then uppercases
''' that text, strips braces and compares it and the modifier bits with the command-line values. A
''' timer polls the close flag to remove the hooks and close.
''' </summary>
Public Class frmGlobHotkey
    ' parameters for global hotkeys are always only supplied via command-line
    '  then the keys will be stored into these module variables
    Private svMOdCommandLineAttributes As String
    ''' <summary>
    ''' Raw key text from --c, uppercased by ParseKeyStrokes on each keystroke and compared with the
    ''' normalised code, e.g. "f5" matches a code that ends up as "F5".
    ''' </summary>
    Private svMOdCommandLineCode As String
    ''' <summary>
    ''' Text used wherever a key resolves to a double quote; the language file's QuotationMark= line
    ''' replaces it.
    ''' </summary>
    Private svMOdQuotationMark As String = """"

    ' CAUTION: do not change the name below, because then this application can't communicate with manager goHOT
    Public Const APP_REG_NAME As String = "MouseAndKeyRecorder"

    ' variables for reading in the language overrides
    Private bMOdAllHooksEnabled As Boolean
    ''' <summary>
    ''' True only when the language file exists, every line splits cleanly and a QuotationMark= line
    ''' was found; it selects which branch of ParseKeyStrokes builds the key text.
    ''' </summary>
    Private bMOdKeyboardLanguageChosen As Boolean
    ''' <summary>
    ''' Modifier prefix of the current keystroke in "+^%" notation; a table match that consumes the
    ''' modifier clears it.
    ''' </summary>
    Private MOdPreChar As String
    ''' <summary>
    ''' Rows are virtual key codes 0..256: column 0 is non-empty once the file has set the row,
    ''' column 1 holds the key text and column 2 holds "TRUE" (case-insensitive) when the key text
    ''' is a named key.
    ''' </summary>
    Public arrMOdKeyArray(256, 2) As String
    ''' <summary>
    ''' Rows 1..lngMOdShiftAltCounter hold modifier translations: column 1 is the base text, column
    ''' 2 the replacement and column 3 the modifier prefix as GetModifiersAsText writes it.
    ''' </summary>
    Public arrMOdCharArray(256, 3) As String
    ''' <summary>
    ''' Number of filled rows in arrMOdCharArray; row 0 is never filled because the counter is
    ''' raised before each write.
    ''' </summary>
    Private lngMOdShiftAltCounter As Integer

    ' variables for parse of single keystroke
    Private nMOdCommandLineAttributes As Integer  ' 1=shift, 2=ctrl, 4=alt

    ''' <summary>
    ''' Stays 0 when --n is missing or not numeric; it is written back as text on every hotkey
    ''' match.
    ''' </summary>
    Private nMOdHotKeyNumber As Integer = 0  ' could be received via commandline and should be sent back to manager

    ''' <summary>
    ''' Key-down events from these hooks arrive in globalHooks_KeyDown only while the hooks are
    ''' installed.
    ''' </summary>
    Public WithEvents MOdglobalHooks As New GlobalHook

    Private Sub frmGlobHotkey_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' the main window should stay hidden, because all setting changes will be done by goHOT!
        Me.Visible = False
        Me.ShowInTaskbar = False
        Me.Hide()

        Dim tmpCommands() As String
        Dim tmpCommand As String
        Dim tmpCnt As Integer
        Dim tmpUbound As Integer
        Dim tmpHotKeyNumber As String

        ' 1st check the command-line parameters and set any returnkeys
        tmpCommand = Environment.CommandLine
        ' Quotes are removed first so that an argument such as --a "shift ctrl" reaches the parser
        ' as plain text.
        tmpCommand = tmpCommand.Replace("""", "")
        ' Element 0 holds the program path and anything before the first "--", so the loop starts
        ' at 1. E.g. app.exe --a ctrl --c F5 --n 3 gives "a ctrl ", "c F5 " and "n 3".
        tmpCommands = Split(tmpCommand, "--")
        tmpUbound = UBound(tmpCommands)

        ' --help or -h  shows the command-line parameters
        '  no more help is shown here because this part is done by goMOD

        ' parameters for configuration of hotkeys
        ' --a = attributes (shift, ctrl, alt)
        ' --c = keycode
        ' --n = number of the hotkey
        svMOdCommandLineAttributes = ""  ' should not be null -> to avoid error in parse procedure
        svMOdCommandLineCode = ""

        ' Default number text, so the conversion below yields 0 when --n is absent.
        tmpHotKeyNumber = "0"

        nMOdHotKeyNumber = 0
        ' The first character of each segment picks the option and Mid(...,2) drops it before
        ' trimming; a repeated option is overwritten, so the last one wins.
        For tmpCnt = 1 To tmpUbound
            If (tmpCommands(tmpCnt).Substring(0, 1) = "a") Then
                svMOdCommandLineAttributes = Trim(Mid(tmpCommands(tmpCnt), 2))
            End If
            If (tmpCommands(tmpCnt).Substring(0, 1) = "c") Then
                svMOdCommandLineCode = Trim(Mid(tmpCommands(tmpCnt), 2))
            End If
            If (tmpCommands(tmpCnt).Substring(0, 1) = "n") Then
                tmpHotKeyNumber = Trim(Mid(tmpCommands(tmpCnt), 2))
            End If
        Next tmpCnt


        ' On Error because of dirty operator parameters
        On Error Resume Next
        ' A non-numeric --n value raises an error that Resume Next swallows, leaving the 0 set
        ' above.
        nMOdHotKeyNumber = Convert.ToInt32(tmpHotKeyNumber)
        On Error GoTo 0

        ' read language file (it should work, we can also take scancodes)
        ReadLanguageFile()

        ' The close flag is reset before the hooks start; a "1" left in the registry would
        ' otherwise make the timer close the form at once.
        SaveSetting(APP_REG_NAME, "Replay", "GlobalHotKeyClose", "0")

        ' Hooks go in last so that the command-line values and the language tables exist before
        ' the first key event arrives.
        WindowsHooksEnable()
    End Sub

    ' to set and release old and new global hooks
    Public Sub WindowsHooksEnable()
        ' Installs the keyboard hooks and records that they are active; WindowsHooksDisable undoes
        ' both, and the timer calls it before closing.
        MOdglobalHooks.InstallHooks()
        bMOdAllHooksEnabled = True
    End Sub
    Public Sub WindowsHooksDisable()
        MOdglobalHooks.RemoveHooks()
        bMOdAllHooksEnabled = False
    End Sub

    Private Sub globalHooks_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MOdglobalHooks.KeyDown
        ' Keys.Shift, Keys.Control and Keys.Alt are &H10000, &H20000 and &H40000, so shifting
        ' right by 16 gives the 1/2/4 bits that ParseKeyStrokes expects, e.g. Ctrl+Shift gives
        ' &H30000 >> 16 = 3.
        Dim tmpModifiers As Integer = e.Modifiers >> 16
        Dim tmpHandled As Boolean = False

        ' The keystate is always 0 on this path, so the NumPadEnter case in ParseKeyStrokes never
        ' applies to events from the hooks.
        Call ParseKeyStrokes(e.KeyCode, CShort(tmpModifiers), 0, tmpHandled)

        ' Only a keystroke that matched the configured hotkey is marked handled; all other keys
        ' are left untouched.
        If (tmpHandled) Then
            e.Handled = True
        End If
    End Sub

    ' parameters p_KeyCode..p_keystate are from standard windows hook, p_bKeystrokeUsed returns whether the keystroke was used
    Public Sub ParseKeyStrokes(ByVal p_KeyCode As Integer, ByVal p_Modifier As Short, ByVal p_keystate As Integer, ByRef p_bKeystrokeUsed As Boolean)
        ' Builds a text code for one keystroke, normalises it and compares it with the
        ' command-line hotkey, setting p_bKeystrokeUsed only on an exact match. Plain modifier
        ' keys exit early, and so does Alt+Tab (Tab with modifier 4), so neither can ever trigger.
        Dim tmpKeyCode As Integer
        Dim tmpCode As String
        Dim tmpCRFlag As Boolean

        Dim tmpCnt As Integer

        ' skip the modifying keys
        If ((p_KeyCode = Keys.None) Or (p_KeyCode = Keys.LControlKey) Or (p_KeyCode = Keys.LShiftKey) Or (p_KeyCode = Keys.RShiftKey) Or (p_KeyCode = Keys.LMenu) Or (p_KeyCode = Keys.RMenu)) Then
            ' if the key is a modifier key itself we can skip this procedure
            Exit Sub
        End If

        If ((p_KeyCode = Keys.Tab) And (p_Modifier = 4)) Then
            ' avoid current window change
            ' MO.2.04.SU0
            Exit Sub
        End If

        ' Work on a copy of the key code; ApplyCommonKeys takes it ByRef, yet the numpad and
        ' Windows-key checks further down still read p_KeyCode.
        tmpKeyCode = p_KeyCode
        tmpCRFlag = False

        ' lookup index into current keyboard language
        tmpCode = ""
        ' E.g. Shift+Ctrl (3) gives "+^"; the shift-table search below only matches rows whose
        ' prefix is exactly this text.
        MOdPreChar = GetModifiersAsText(p_Modifier)

        If bMOdKeyboardLanguageChosen Then
            ' The built-in table gives a default first; an entry in the language file for the same
            ' key code then replaces it.
            Call ApplyCommonKeys(tmpKeyCode, tmpCode, tmpCRFlag)

            ' Column 0 is empty for key codes the language file did not list, and those keep the
            ' built-in text.
            If arrMOdKeyArray(tmpKeyCode, 0) <> "" Then
                tmpCode = arrMOdKeyArray(tmpKeyCode, 1)
                If Trim(UCase(arrMOdKeyArray(tmpKeyCode, 2))) = "TRUE" Then
                    tmpCRFlag = True
                End If
            End If

            ' Covers a language entry whose key-text column is empty, falling back to the
            ' lowercase character of the key code.
            If tmpCode = "" Then tmpCode = LCase(Chr(tmpKeyCode))

            ' shift/alt search
            For tmpCnt = 1 To lngMOdShiftAltCounter
                ' A row matches on both base text and modifier prefix, e.g. a row (2, @, +) turns
                ' Shift+2 into "@". The prefix is then cleared and the loop goes on, so a later
                ' row with an empty prefix can match the new text as well.
                If (arrMOdCharArray(tmpCnt, 1) = tmpCode) And (arrMOdCharArray(tmpCnt, 3) = MOdPreChar) Then
                    tmpCode = arrMOdCharArray(tmpCnt, 2)
                    MOdPreChar = ""

                    ' special cases
                    If tmpCode = """" Then tmpCode = svMOdQuotationMark
                End If
            Next tmpCnt

            ' A double quote from the key table itself (not only from a shift row) is also
            ' replaced by the configured quotation text.
            If tmpCode = """" Then tmpCode = svMOdQuotationMark
        Else
            ' separate table for clearer classification
            Call ApplyCommonKeys(tmpKeyCode, tmpCode, tmpCRFlag)

            ' Fixed US-style punctuation for the OEM key codes; keys 186 to 191 end with the CR
            ' flag False.
            Select Case tmpKeyCode
                Case 186
                    tmpCode = ";"
                    tmpCRFlag = False
                Case 187
                    tmpCode = "="
                    tmpCRFlag = False
                Case 188
                    tmpCode = ","
                    tmpCRFlag = False
                Case 189
                    tmpCode = "-"
                    tmpCRFlag = False
                Case 190
                    tmpCode = "."
                    tmpCRFlag = False
                Case 191
                    tmpCode = "/"
                    tmpCRFlag = False
                Case 219
                    tmpCode = "{[}" ' "["
                Case 220
                    tmpCode = "\" '"\"
                Case 221
                    tmpCode = "{]}" ' "]"
                Case 222
                    tmpCode = "'"
                Case 226
                    tmpCode = "\" '"\"
            End Select

            If tmpCode = "" Then tmpCode = LCase(Chr(tmpKeyCode))

            ' special handling for shift combinations
            If MOdPreChar = "+" Then
                If (tmpCode = ".") Then
                    tmpCode = ">"
                    MOdPreChar = ""
                End If

                If (tmpCode = "/") Then
                    tmpCode = "?"
                    MOdPreChar = ""
                End If


                If (tmpCode = ";") Then
                    tmpCode = ":"
                    MOdPreChar = ""
                End If


                ' "{[}" is the braced form of "[", and Shift turns it into "{{}", which the
                ' normalisation below protects as a literal "{".
                If (tmpCode = "{[}") Then ' "[") Then
                    tmpCode = "{{}"
                    MOdPreChar = ""
                End If


                If (tmpCode = "\") Then ' """\""") Then
                    tmpCode = "|"
                    MOdPreChar = ""
                End If


                If (tmpCode = "{]}") Then ' "]") Then
                    tmpCode = "{}}"
                    MOdPreChar = ""
                End If


                If (tmpCode = ",") Then
                    tmpCode = "<"
                    MOdPreChar = ""
                End If


                If (tmpCode = """") Then
                    tmpCode = svMOdQuotationMark
                    MOdPreChar = ""
                End If


                If (tmpCode = "=") Then
                    tmpCode = "{+}"
                    MOdPreChar = ""
                End If


                If (tmpCode = "`") Then
                    tmpCode = "{~}"
                    MOdPreChar = ""
                End If


                If (tmpCode = "-") Then
                    tmpCode = "_"
                    MOdPreChar = ""
                End If


                If (tmpCode = "'") Then
                    tmpCode = svMOdQuotationMark
                    MOdPreChar = ""
                End If


                If (tmpCode = "1") Then
                    tmpCode = "!"
                    MOdPreChar = ""
                End If


                If (tmpCode = "2") Then
                    tmpCode = "@"
                    MOdPreChar = ""
                End If


                If (tmpCode = "3") Then
                    tmpCode = "#"
                    MOdPreChar = ""
                End If


                If (tmpCode = "4") Then
                    tmpCode = "$"
                    MOdPreChar = ""
                End If


                ' The braces keep "%" and "^" from reading as modifier prefixes; they are stripped
                ' again before the comparison.
                If (tmpCode = "5") Then
                    tmpCode = "{%}"
                    MOdPreChar = ""
                    tmpCRFlag = False
                End If


                If (tmpCode = "6") Then
                    tmpCode = "{^}"
                    MOdPreChar = ""
                    tmpCRFlag = False
                End If


                If (tmpCode = "7") Then
                    tmpCode = "&"
                    MOdPreChar = ""
                End If


                If (tmpCode = "8") Then
                    tmpCode = "*"
                    MOdPreChar = ""
                End If


                If (tmpCode = "9") Then
                    tmpCode = "{(}"
                    MOdPreChar = ""
                End If


                If (tmpCode = "0") Then
                    tmpCode = "{)}"
                    MOdPreChar = ""
                End If


                ' Case makes no difference to the match, because tmpCode is uppercased below;
                ' Shift+A and A are told apart only by p_Modifier.
                If (tmpCode = "a") Then
                    tmpCode = "A"
                    MOdPreChar = ""
                End If


                If (tmpCode = "b") Then
                    tmpCode = "B"
                    MOdPreChar = ""
                End If


                If (tmpCode = "c") Then
                    tmpCode = "C"
                    MOdPreChar = ""
                End If


                If (tmpCode = "d") Then
                    tmpCode = "D"
                    MOdPreChar = ""
                End If


                If (tmpCode = "e") Then
                    tmpCode = "E"
                    MOdPreChar = ""
                End If


                If (tmpCode = "f") Then
                    tmpCode = "F"
                    MOdPreChar = ""
                End If


                If (tmpCode = "g") Then
                    tmpCode = "G"
                    MOdPreChar = ""
                End If


                If (tmpCode = "h") Then
                    tmpCode = "H"
                    MOdPreChar = ""
                End If


                If (tmpCode = "i") Then
                    tmpCode = "I"
                    MOdPreChar = ""
                End If


                If (tmpCode = "j") Then
                    tmpCode = "J"
                    MOdPreChar = ""
                End If


                If (tmpCode = "k") Then
                    tmpCode = "K"
                    MOdPreChar = ""
                End If


                If (tmpCode = "l") Then
                    tmpCode = "L"
                    MOdPreChar = ""
                End If


                If (tmpCode = "m") Then
                    tmpCode = "M"
                    MOdPreChar = ""
                End If


                If (tmpCode = "n") Then
                    tmpCode = "N"
                    MOdPreChar = ""
                End If


                If (tmpCode = "o") Then
                    tmpCode = "O"
                    MOdPreChar = ""
                End If


                If (tmpCode = "p") Then
                    tmpCode = "P"
                    MOdPreChar = ""
                End If


                If (tmpCode = "q") Then
                    tmpCode = "Q"
                    MOdPreChar = ""
                End If


                If (tmpCode = "r") Then
                    tmpCode = "R"
                    MOdPreChar = ""
                End If


                If (tmpCode = "s") Then
                    tmpCode = "S"
                    MOdPreChar = ""
                End If


                If (tmpCode = "t") Then
                    tmpCode = "T"
                    MOdPreChar = ""
                End If


                If (tmpCode = "u") Then
                    tmpCode = "U"
                    MOdPreChar = ""
                End If


                If (tmpCode = "v") Then
                    tmpCode = "V"
                    MOdPreChar = ""
                End If


                If (tmpCode = "w") Then
                    tmpCode = "W"
                    MOdPreChar = ""
                End If


                If (tmpCode = "x") Then
                    tmpCode = "X"
                    MOdPreChar = ""
                End If


                If (tmpCode = "y") Then
                    tmpCode = "Y"
                    MOdPreChar = ""
                End If


                If (tmpCode = "z") Then
                    tmpCode = "Z"
                    MOdPreChar = ""
                End If
            End If
        End If
        ' special cases
        ' .. Enter results in KeyCode 13 also with distinct keystates
        ' MO.2.04.SU0 changed modifiers here to keystate
        If ((p_KeyCode = 13) And ((p_keystate = &H100) Or (p_keystate = &H2100))) Then
            ' Only callers that pass a keystate of &H100 or &H2100 get the separate numpad Enter
            ' code; a plain Enter stays {ENTER}.
            tmpCode = "{{NumPadEnter}"
        End If

        ' translate numberic pad etc.
        ' MO.2.04.SU0 changed general handling for windows type key
        Select Case p_KeyCode
            ' Numpad keys are renamed here in both branches, overriding the plain digits from
            ' ApplyCommonKeys. E.g. 101 becomes "{{NumPad5}", and after uppercasing and brace
            ' removal "NUMPAD5", which is what --c must name.
            Case 96
                tmpCode = "{{NumPad0}"
                tmpCRFlag = True
            Case 97
                tmpCode = "{{NumPad1}"
                tmpCRFlag = True
            Case 98
                tmpCode = "{{NumPad2}"
                tmpCRFlag = True
            Case 99
                tmpCode = "{{NumPad3}"
                tmpCRFlag = True
            Case 100
                tmpCode = "{{NumPad4}"
                tmpCRFlag = True
            Case 101
                tmpCode = "{{NumPad5}"
                tmpCRFlag = True
            Case 102
                tmpCode = "{{NumPad6}"
                tmpCRFlag = True
            Case 103
                tmpCode = "{{NumPad7}"
                tmpCRFlag = True
            Case 104
                tmpCode = "{{NumPad8}"
                tmpCRFlag = True
            Case 105
                tmpCode = "{{NumPad9}"
                tmpCRFlag = True
            Case 106
                tmpCode = "{{NumPadAsterisk}"
                tmpCRFlag = True
            Case 107
                tmpCode = "{{NumPadPlus}"
                tmpCRFlag = True
            Case 109
                tmpCode = "{{NumPadMinus}"
                tmpCRFlag = True
            Case 110
                tmpCode = "{{NumPadDot}"
                tmpCRFlag = True
            Case 111
                tmpCode = "{{NumPadSlash}"
                tmpCRFlag = True
        End Select

        ' MO.2.04.SU0 added general handling for windows type key
        If ((p_KeyCode = 91) Or (p_KeyCode = 92)) Then
            ' Both Windows keys (91 and 92) yield the same code, so a hotkey cannot tell left from
            ' right.
            tmpCode = "{{WindowsKey}"
            tmpCRFlag = True
        End If
        ' MO.2.04.SU0 added general handling for drop down type key
        If (p_KeyCode = 93) Then
            tmpCode = "{{WindowsDropDown}"
            tmpCRFlag = True
        End If


        ' the commands are compared completely in uppercase
        svMOdCommandLineAttributes = svMOdCommandLineAttributes.ToUpper
        svMOdCommandLineCode = svMOdCommandLineCode.ToUpper
        ' Uppercasing comes before the placeholder step below, so the mixed-case words "BraceOpen"
        ' and "BraceClose" cannot arise from a key code.
        tmpCode = tmpCode.ToUpper()

        ' deletes keyboard commands
        If (tmpCode = "{{}") Then tmpCode = "BraceOpen"
        If (tmpCode = "{}}") Then tmpCode = "BraceClose"

        ' Removes the SendKeys-style wrapping, e.g. "{F5}" becomes "F5" and "{{NUMPAD0}" becomes
        ' "NUMPAD0".
        tmpCode = tmpCode.Replace("{", "")
        tmpCode = tmpCode.Replace("}", "")

        If (tmpCode = "BraceOpen") Then tmpCode = "{"
        If (tmpCode = "BraceClose") Then tmpCode = "}"

        ' Rebuilt from the attribute text on every keystroke by substring search, so any separator
        ' works: "shift+alt" or "alt shift" both give 1+4=5.
        nMOdCommandLineAttributes = 0
        If (svMOdCommandLineAttributes.IndexOf("SHIFT") <> -1) Then
            nMOdCommandLineAttributes = nMOdCommandLineAttributes + 1
        End If
        If (svMOdCommandLineAttributes.IndexOf("CTRL") <> -1) Then
            nMOdCommandLineAttributes = nMOdCommandLineAttributes + 2
        End If
        If (svMOdCommandLineAttributes.IndexOf("ALT") <> -1) Then
            nMOdCommandLineAttributes = nMOdCommandLineAttributes + 4
        End If

        p_bKeystrokeUsed = False
        ' Modifiers must be equal, not merely included. E.g. with --a ctrl --c F5, Ctrl+F5 matches
        ' (2 and "F5"), but Ctrl+Shift+F5 (3) does not.
        If (nMOdCommandLineAttributes = p_Modifier) And (tmpCode = svMOdCommandLineCode) Then
            ' save the trigger and the number back to manager
            SaveSetting(APP_REG_NAME, "Replay", "GlobalHotKeyTrigger", "1")
            SaveSetting(APP_REG_NAME, "Replay", "GlobalHotkeyNumber", Trim(nMOdHotKeyNumber.ToString))

            p_bKeystrokeUsed = True
        End If
    End Sub


    ''' <summary>
    ''' p_Modifiers is only read.
    ''' </summary>
    Function GetModifiersAsText(ByRef p_Modifiers As Short) As String
        ' Turns the modifier bits into SendKeys prefix characters in a fixed order, 1 to "+", 2 to
        ' "^" and 4 to "%", e.g. 5 gives "+%" and 0 gives "".
        Dim tmpText As String = ""
        Dim bModifierSet As Boolean

        bModifierSet = CBool(p_Modifiers And &H1)
        If bModifierSet Then tmpText = tmpText & "+"

        bModifierSet = CBool(p_Modifiers And &H2)
        If bModifierSet Then tmpText = tmpText & "^"

        bModifierSet = CBool(p_Modifiers And &H4)
        If bModifierSet Then tmpText = tmpText & "%"

        Return tmpText
    End Function

    ''' <summary>
    ''' Sets p_Code for every key code through Case Else, the lowercase character of the code, e.g.
    ''' 65 gives "a". p_CRFlag is set True only for named keys and is never cleared, and p_Number is
    ''' not changed.
    ''' </summary>
    Private Sub ApplyCommonKeys(ByRef p_Number As Integer, ByRef p_Code As String, ByRef p_CRFlag As Boolean)

        ' not overlapping sections with different flags
        Select Case p_Number
            Case 9
                p_Code = "{TAB}"
                p_CRFlag = True
            Case 12
                ' Key code 12 is given the text "5".
                p_Code = "5"
                p_CRFlag = True
            Case 13
                p_Code = "{ENTER}"
                p_CRFlag = True
            Case 19
                p_Code = "{BREAK}"
                p_CRFlag = True
            Case 27
                p_Code = "{ESC}"
                p_CRFlag = True
            Case 37
                p_Code = "{LEFT}"
                p_CRFlag = True
            Case 38
                p_Code = "{UP}"
                p_CRFlag = True
            Case 39
                p_Code = "{RIGHT}"
                p_CRFlag = True
            Case 40
                p_Code = "{DOWN}"
                p_CRFlag = True
            Case 33
                p_Code = "{PGUP}"
                p_CRFlag = True
            Case 34
                p_Code = "{PGDN}"
                p_CRFlag = True
            Case 35
                p_Code = "{END}"
                p_CRFlag = True
            Case 36
                p_Code = "{HOME}"
                p_CRFlag = True
            Case 45
                p_Code = "{INSERT}"
                p_CRFlag = True
            Case 46
                p_Code = "{DELETE}"
                p_CRFlag = True
            Case 96
                ' The numpad codes get plain digits and operators here; ParseKeyStrokes later
                ' replaces codes 96 to 111 with NumPad names.
                p_Code = "0"
            Case 97
                p_Code = "1"
            Case 98
                p_Code = "2"
            Case 99
                p_Code = "3"
            Case 100
                p_Code = "4"
            Case 101
                p_Code = "5"
            Case 102
                p_Code = "6"
            Case 103
                p_Code = "7"
            Case 104
                p_Code = "8"
            Case 105
                p_Code = "9"
            Case &H6E ' 110
                p_Code = "." ' "NB."
            Case &H6B ' 107
                p_Code = "{+}"
            Case 109
                p_Code = "-" ' "MB"
            Case 106
                p_Code = "*" ' "TS"
            Case 111
                p_Code = "/" ' "DS"
            Case 112
                p_Code = "{F1}"
                p_CRFlag = True
            Case 113
                p_Code = "{F2}"
                p_CRFlag = True
            Case 114
                p_Code = "{F3}"
                p_CRFlag = True
            Case 115
                p_Code = "{F4}"
                p_CRFlag = True
            Case 116
                p_Code = "{F5}"
                p_CRFlag = True
            Case 117
                p_Code = "{F6}"
                p_CRFlag = True
            Case 118
                p_Code = "{F7}"
                p_CRFlag = True
            Case 119
                p_Code = "{F8}"
                p_CRFlag = True
            Case 120
                p_Code = "{F9}"
                p_CRFlag = True
            Case 121
                p_Code = "{F10}"
                p_CRFlag = True
            Case 122
                p_Code = "{F11}"
                p_CRFlag = True
            Case 123
                p_Code = "{F12}"
                p_CRFlag = True
            Case 145
                p_Code = "{SCROLLLOCK}"
                p_CRFlag = True
            Case &HBA ' 186
                p_Code = ";"
            Case &HBB ' 187
                p_Code = "="
            Case &HBC ' 188
                p_Code = ","
            Case &HBD ' 189
                p_Code = "-"
            Case &HBE ' 190
                p_Code = "."
            Case &HBF ' 191
                p_Code = "/"
            Case &HDB ' 219
                p_Code = "{[}" '"["
            Case &HDC ' 220
                p_Code = "\" '"\"
            Case &HDD ' 221
                p_Code = "{]}" '"]"
            Case &HDE ' 222
                p_Code = "'"
            Case &HE2 ' 226
                p_Code = "\" '"\"
            Case Else
                p_Code = LCase(Chr(p_Number))
        End Select
    End Sub

    ' read in of language file
    Private Function ReadLanguageFile() As Boolean
        Dim tmpFilename As String
        ' When no LangFile setting exists, the lookup returns "" and the path ends in the NLS
        ' folder itself, so the existence check fails and the built-in tables are used.
        tmpFilename = My.Application.Info.DirectoryPath & "\NLS\" & AppGetSettingString("Language", "LangFile")
        If (Not FileExist(tmpFilename)) Then
            ' in this case the language file is not there !!!
            bMOdKeyboardLanguageChosen = False
        Else
            bMOdKeyboardLanguageChosen = True
            i_ReadLanguageFile(tmpFilename)
        End If
        ' Returns the flag as it stands after parsing, which i_ReadLanguageFile can still set back
        ' to False; Load ignores the value.
        ReadLanguageFile = bMOdKeyboardLanguageChosen
    End Function


    ' read language file
    Private Sub i_ReadLanguageFile(ByRef p_Filename As String)
        ' Reads the file line by line. A line containing KeyAssignments or ShiftAltAssignments
        ' switches the section, a QuotationMark= line sets the quote text and a Language= line is
        ' skipped. Every other line is split by LngSeperateLine and stored in the table of the
        ' current section.
        Dim bKeyAssignments As Boolean
        Dim bShiftAltAssignments As Boolean

        Dim nCnt As Short
        Dim nFileNumber As Short

        Dim tmpOne As String
        Dim tmpTwo As String
        Dim tmpThree As String
        Dim tmpSingleLine As String

        ' clear out the list of names
        For nCnt = 0 To UBound(arrMOdKeyArray, 1)
            arrMOdKeyArray(nCnt, 0) = ""
            arrMOdKeyArray(nCnt, 1) = ""
        Next nCnt
        For nCnt = 0 To UBound(arrMOdCharArray, 1)
            arrMOdCharArray(nCnt, 0) = ""
            arrMOdCharArray(nCnt, 1) = ""
            arrMOdCharArray(nCnt, 2) = ""
        Next nCnt

        ' try to open the language file
        nFileNumber = FreeFile()
        tmpOne = ""
        tmpTwo = ""
        tmpThree = ""

        ' A file that cannot be opened, or a line that cannot be stored, jumps to ExitWithFail.
        On Error GoTo ExitWithFail
        FileOpen(nFileNumber, p_Filename, OpenMode.Input)

        ' and read in the data
        svMOdQuotationMark = ""
        lngMOdShiftAltCounter = 0

        Do While Not EOF(nFileNumber)
            tmpSingleLine = LineInput(nFileNumber)

            ' QuotationMark= (could be ') has to be first, because Quotation = is also allowed
            If InStr(tmpSingleLine, "QuotationMark=") <> 0 Then
                svMOdQuotationMark = Mid(tmpSingleLine, 15)
                GoTo LoopL
            End If
            If InStr(tmpSingleLine, "Language=") <> 0 Then
                GoTo LoopL
            End If
            If InStr(tmpSingleLine, "KeyAssignments") <> 0 Then
                bKeyAssignments = True
                bShiftAltAssignments = False
                GoTo LoopL
            End If
            If InStr(tmpSingleLine, "ShiftAltAssignments") <> 0 Then
                bKeyAssignments = False
                bShiftAltAssignments = True
                GoTo LoopL
            End If

            ' An empty line, or one that fails to split, leaves earlier parts unchanged, so the
            ' previous line's values are stored again.
            LngSeperateLine(tmpSingleLine, tmpOne, tmpTwo, tmpThree)

            If bKeyAssignments Then
                ' The first part is decimal key-code text converted implicitly into the row index,
                ' e.g. "65=a,FALSE" fills row 65; a non-numeric part or one above 256 raises an
                ' error that jumps to ExitWithFail.
                arrMOdKeyArray(tmpOne, 1) = tmpTwo
                arrMOdKeyArray(tmpOne, 2) = tmpThree
                arrMOdKeyArray(tmpOne, 0) = "KeyAssignments" ' just a flag that it is initialized
            ElseIf bShiftAltAssignments Then
                ' Rows are appended starting at 1; entries beyond row 256 raise an error and end
                ' in ExitWithFail.
                lngMOdShiftAltCounter = lngMOdShiftAltCounter + 1
                arrMOdCharArray(lngMOdShiftAltCounter, 1) = tmpOne
                arrMOdCharArray(lngMOdShiftAltCounter, 2) = tmpTwo
                arrMOdCharArray(lngMOdShiftAltCounter, 3) = tmpThree
                arrMOdCharArray(lngMOdShiftAltCounter, 0) = "ShiftAltAssignments" ' just a flag that it is initialized
            Else
                Debug.Assert(True, "")
            End If
LoopL:
        Loop
        On Error GoTo 0
        ' added because of missing quotationmark (standard language file could be changed)
        If (svMOdQuotationMark = "") Then
            bMOdKeyboardLanguageChosen = False
            svMOdQuotationMark = "å" ' not translatable :-) and dirty enough
        End If

        FileClose(nFileNumber)
        Exit Sub

        ' On error reset all language values to standard (return to the last value)
ExitWithFail:
        ' Arrays may be partly filled at this point, but with the flag False ParseKeyStrokes never
        ' reads them.
        bMOdKeyboardLanguageChosen = False
        FileClose(nFileNumber)
    End Sub

    ''' <summary>
    ''' Reads a value of this application's Visual Basic registry settings; GetSetting returns
    ''' p_Default when the key is absent, and any error yields "".
    ''' </summary>
    Function AppGetSettingString(ByRef p_Section As String, ByRef p_Key As String, Optional ByRef p_Default As String = "") As String
        On Error GoTo ErrR
        AppGetSettingString = GetSetting(APP_REG_NAME, p_Section, p_Key, p_Default)
        On Error GoTo 0
        Exit Function
ErrR:
        ' if something becomes wrong in GetSetting after having read it just return ""
        ' (raises only if someone deleted the registry contents after starting this)
        AppGetSettingString = ""
    End Function

    ' added because rewriting from vbs
    Public Function FileExist(ByRef filename As String) As Boolean
        ' IO.File.Exists gives False for a directory, an empty path or an inaccessible path, and
        ' the handler also turns any error into False.
        On Error GoTo Err

        FileExist = IO.File.Exists(filename)
        On Error GoTo 0
        Exit Function
Err:
        FileExist = False
        On Error GoTo 0
        Exit Function
    End Function

    ' splits a line of the language file
    Private Sub LngSeperateLine(ByRef p_Text As String, ByRef r_Part1 As String, ByRef r_Part2 As String, ByRef r_Part3 As String)
        ' Splits "part1=part2,part3" at the first "=" and at the first "," after it, so part 3
        ' keeps any further commas. E.g. "188=_comma_,FALSE" gives "188", "," and "FALSE". The
        ' _comma_ and _equal_ tokens allow the delimiter characters as values.
        Dim nPos As Integer
        Dim nPos2 As Integer

        If p_Text <> "" Then
            nPos = InStr(p_Text, "=")
            ' A missing "=", a missing "," or an empty third part turns the language tables off
            ' but does not stop reading; outputs not yet assigned keep their earlier values.
            If nPos = 0 Then
                bMOdKeyboardLanguageChosen = False
                Exit Sub
            Else
                r_Part1 = Mid(p_Text, 1, nPos - 1)
            End If

            nPos2 = InStr(nPos + 1, p_Text, ",")
            If nPos2 = 0 Then
                bMOdKeyboardLanguageChosen = False
                Exit Sub
            Else
                r_Part2 = Mid(p_Text, nPos + 1, nPos2 - nPos - 1)
            End If

            r_Part3 = Mid(p_Text, nPos2 + 1)
            If r_Part3 = "" Then
                bMOdKeyboardLanguageChosen = False
                Exit Sub
            End If

            ' optional commas/equalsigns
            If LCase(r_Part1) = "_comma_" Then r_Part1 = ","
            If LCase(r_Part2) = "_comma_" Then r_Part2 = ","
            If LCase(r_Part3) = "_comma_" Then r_Part3 = ","
            If LCase(r_Part1) = "_equal_" Then r_Part1 = "="
            If LCase(r_Part2) = "_equal_" Then r_Part2 = "="
            If LCase(r_Part3) = "_equal_" Then r_Part3 = "="
        End If
    End Sub

    ' managed start/stop
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Polls the close flag that Load reset to "0". When it reads "1", the hooks are removed
        ' before Close so that none remain once the form is gone.
        Dim tmpString As String
        tmpString = AppGetSettingString("Replay", "GlobalHotKeyClose", "0")
        If (tmpString = "1") Then
            WindowsHooksDisable()
            Call Close()
        End If
    End Sub
End Class
