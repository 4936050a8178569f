Imports System.Runtime.InteropServices
Imports LastControl

''' <summary>LastTextBox のテスト。フォーム上の実物に WM_CHAR、キー、フォーカスを送る。</summary>
Public Class LastTextBoxTests
    Implements IDisposable

    ''' <summary>
    ''' Edit-control message that returns the address of the installed word-break procedure, or zero
    ''' when the default one is in use.
    ''' </summary>
    Private Const EM_GETWORDBREAKPROC As Integer = &HD1
    ''' <summary>
    ''' Two UTF-16 units, so Select and SelectionStart positions step over it as 2 while the tests
    ''' expect it counted as one character.
    ''' </summary>
    Private Const SURROGATE As String = "𠮷"    'サロゲートペア (4バイト)
    Private Const SJIS2004 As String = "㐂"     'Shift_JIS 外の文字 (2バイト)

    ''' <summary>
    ''' Matches the EditWordBreakProc signature, so the pointer returned by EM_GETWORDBREAKPROC can
    ''' be called from the test.
    ''' </summary>
    Private Delegate Function BreakWordWrap(ByVal lpch As IntPtr, ByVal ichCurrent As Int32, ByVal cch As Int32, ByVal code As Int32) As Int32

    <DllImport("user32", EntryPoint:="SendMessageW", ExactSpelling:=True)>
    Private Shared Function SendMessageW(ByVal hWnd As IntPtr, ByVal msgId As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own form, box and
    ''' neighbours with default settings.
    ''' </summary>
    Private ReadOnly mfrmHost As New Form()
    Private ReadOnly mtxtBefore As New TextBox()
    ''' <summary>
    ''' The box sits between two plain TextBoxes, so the tests can see Enter move focus forward to
    ''' mtxtAfter and Shift+Enter move it back to mtxtBefore.
    ''' </summary>
    Private ReadOnly mtxtBox As New TestLastTextBox()
    Private ReadOnly mtxtAfter As New TextBox()

    Public Sub New()
        mfrmHost.Controls.AddRange(New Control() {mtxtBefore, mtxtBox, mtxtAfter})
        ' The form is shown so handles exist and Focus really moves focus.
        mfrmHost.Show()
        ' Focus starts outside the box, so a later mtxtBox.Focus() raises its Enter and GotFocus,
        ' and focusing mtxtAfter raises its Leave.
        mtxtBefore.Focus()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mfrmHost.Dispose()
    End Sub

    <Fact>
    Public Sub TypingStopsAtMaxByteLength()
        ' Trace: a (1 byte) plus あ (2) gives 3, b gives 4, and c would make 5, so it is refused.
        mtxtBox.MaxByteLength = 4
        mtxtBox.TypeText("aあbc")
        Assert.Equal("aあb", mtxtBox.Text)

        ' Selecting あ frees its 2 bytes: い brings the total back to 4, and the 4-byte pair would
        ' make 8, so the paste keeps only い.
        mtxtBox.Select(1, 1)
        mtxtBox.PasteText("い" & SURROGATE)
        Assert.Equal("aいb", mtxtBox.Text)
    End Sub

    <Fact>
    Public Sub SelectionFreesItsBytesAndASurrogatePairIsTakenOrRefusedWhole()
        ' Trace: a, あ and い give 5 bytes, う would give 7, and the pair would give 9. The pair
        ' arrives as two WM_CHAR units, and the high half alone must not slip in.
        mtxtBox.MaxByteLength = 6
        mtxtBox.TypeText("aあいう" & SURROGATE)
        Assert.Equal("aあい", mtxtBox.Text)

        ' Replacing い frees 2 bytes (3 left), so う fits for 5.
        mtxtBox.Select(2, 1)
        mtxtBox.TypeText("う")
        Assert.Equal("aあう", mtxtBox.Text)

        ' Replacing あう frees 4 bytes (1 left), so both halves of the 4-byte pair are taken for 5.
        mtxtBox.Select(1, 2)
        mtxtBox.TypeText(SURROGATE)
        Assert.Equal("a" & SURROGATE, mtxtBox.Text)
    End Sub

    <Fact>
    Public Sub MaxLengthAndMaxByteLengthTurnEachOtherOff()
        mtxtBox.MaxByteLength = 4
        mtxtBox.MaxLength = 10
        Assert.Equal(0, mtxtBox.MaxByteLength)
        ' Four あ make 8 bytes, over the old byte limit but within 10 characters, which shows the
        ' byte limit really is off.
        mtxtBox.TypeText("ああああ")
        Assert.Equal("ああああ", mtxtBox.Text)

        mtxtBox.MaxByteLength = 2
        Assert.Equal(0, mtxtBox.MaxLength)
    End Sub

    <Fact>
    Public Sub TypedAndSetTextIsConvertedAndTheLimitCountsTheConvertedWidth()
        ' a is widened to ａ (2 bytes), and b widened would need 4 bytes in total against the limit
        ' of 3, so it is refused.
        mtxtBox.ChangeCharaSize = LastTextBox.Change.ToWide
        mtxtBox.MaxByteLength = 3
        mtxtBox.TypeText("ab")
        Assert.Equal("ａ", mtxtBox.Text)

        mtxtBox.ChangeCharaSize = LastTextBox.Change.ToHalf
        ' Assigning Text is converted too, including the full-width space.
        mtxtBox.Text = "ＸＹ　１"
        Assert.Equal("XY 1", mtxtBox.Text)
    End Sub

    <Fact>
    Public Sub EnterFollowsMotionPressEnter()
        mtxtBox.Multiline = True
        ' False means ProcessCmdKey left Enter unhandled, so normal key processing would go on.
        Assert.False(mtxtBox.PressKey(Keys.Enter))

        mtxtBox.MotionPressEnter = LastTextBox.Motion.NoMotion
        ' NoMotion consumes Enter, and no line break is inserted.
        Assert.True(mtxtBox.PressKey(Keys.Enter))
        Assert.Equal("", mtxtBox.Text)

        mtxtBox.MotionPressEnter = LastTextBox.Motion.NextFocus
        mtxtBox.Text = "ab"
        mtxtBox.SelectionStart = 1
        ' Ctrl+Enter still inserts a line break under NextFocus: with the caret at 1 in ab, CRLF
        ' goes between a and b, and the caret moves past both characters to 3.
        mtxtBox.PressKey(Keys.Control Or Keys.Enter)
        Assert.Equal("a" & vbCrLf & "b", mtxtBox.Text)
        Assert.Equal(3, mtxtBox.SelectionStart)

        mtxtBox.Focus()
        mtxtBox.PressKey(Keys.Enter)
        Assert.Same(mtxtAfter, mfrmHost.ActiveControl)
        mtxtBox.Focus()
        mtxtBox.PressKey(Keys.Shift Or Keys.Enter)
        Assert.Same(mtxtBefore, mfrmHost.ActiveControl)
    End Sub

    <Fact>
    Public Sub CtrlASelectsAll()
        mtxtBox.Text = "abc"
        ' True shows the box handles Ctrl+A itself.
        Assert.True(mtxtBox.PressKey(Keys.Control Or Keys.A))
        Assert.Equal(3, mtxtBox.SelectionLength)
    End Sub

    <Fact>
    Public Sub BackspaceRemovesBothHalvesOfASurrogatePair()
        mtxtBox.Text = "a" & SURROGATE
        ' Position 3 is after both halves of the pair, which occupy units 1 and 2.
        mtxtBox.SelectionStart = 3
        Assert.True(mtxtBox.PressKey(Keys.Back))
        Assert.Equal("a", mtxtBox.Text)
        ' With no pair before the caret, Backspace is left to normal processing. That processing
        ' is not run here, so the a stays.
        Assert.False(mtxtBox.PressKey(Keys.Back))

        mtxtBox.Text = "a" & SURROGATE & "b"
        mtxtBox.Select(3, 1)
        ' With a selection (b), Backspace is not taken over even though a pair lies nearby.
        Assert.False(mtxtBox.PressKey(Keys.Back))
        Assert.Equal("a" & SURROGATE & "b", mtxtBox.Text)
    End Sub

    <Fact>
    Public Sub PermitSurrogateAndPermitSJIS2004RefuseTheirCharacters()
        ' Only the pair is refused; the SJIS2004 character is still allowed while PermitSJIS2004
        ' keeps its value.
        mtxtBox.PermitSurrogate = False
        mtxtBox.TypeText("a" & SURROGATE & SJIS2004)
        Assert.Equal("a" & SJIS2004, mtxtBox.Text)

        mtxtBox.PermitSurrogate = True
        mtxtBox.PermitSJIS2004 = False
        ' The SJIS2004 character is now refused while the pair is accepted, and the earlier text
        ' is kept.
        mtxtBox.TypeText(SJIS2004 & SURROGATE)
        Assert.Equal("a" & SJIS2004 & SURROGATE, mtxtBox.Text)
    End Sub

    <Fact>
    Public Sub PlaceholderIsShownOnLeaveAndClearedOnFocus()
        Dim fntDefault As New Font(FontFamily.GenericSerif, 14, FontStyle.Bold)
        mtxtBox.DefaultValue = "none"
        mtxtBox.DefaultValueDraw = True
        mtxtBox.DefaultValueForeColor = Color.Red
        mtxtBox.DefaultValueBackColor = Color.Yellow
        mtxtBox.DefaultValueFont = fntDefault
        mtxtBox.Focus()
        ' Leaving an empty box puts the placeholder into Text, applies its back colour, and makes
        ' OnPaint use its fore colour and font. IsInputed still reports nothing typed.
        mtxtAfter.Focus()
        Assert.Equal("none", mtxtBox.Text)
        Assert.False(mtxtBox.IsInputed)
        Assert.Equal(Color.Yellow, mtxtBox.BackColor)
        Assert.True(mtxtBox.PaintsTextWith(Color.Red, fntDefault))

        ' Entering the box clears the placeholder and restores the saved back colour.
        mtxtBox.Focus()
        Assert.Equal("", mtxtBox.Text)
        Assert.NotEqual(Color.Yellow, mtxtBox.BackColor)

        ' The placeholder also goes through the width conversion, giving ｎｏｎｅ, and is still not
        ' counted as input.
        mtxtBox.ChangeCharaSize = LastTextBox.Change.ToWide
        mtxtAfter.Focus()
        Assert.Equal("ｎｏｎｅ", mtxtBox.Text)
        Assert.False(mtxtBox.IsInputed)
        mtxtBox.Focus()
        Assert.Equal("", mtxtBox.Text)
    End Sub

    <Fact>
    Public Sub DefaultValueValidKeepsThePlaceholderAsInput()
        mtxtBox.DefaultValue = "none"
        ' With DefaultValueValid the placeholder counts as input and is not cleared on focus.
        mtxtBox.DefaultValueValid = True
        mtxtBox.Focus()
        mtxtAfter.Focus()
        Assert.True(mtxtBox.IsInputed)
        mtxtBox.Focus()
        Assert.Equal("none", mtxtBox.Text)
    End Sub

    <Fact>
    Public Sub DisabledLookIsSetAndTheSavedLookComesBack()
        Dim fntDisabled As New Font(FontFamily.GenericSerif, 14, FontStyle.Italic)
        mtxtBox.BackColor = Color.LightBlue
        mtxtBox.Text = "off"
        mtxtBox.UnEnabledDraw = True
        mtxtBox.UnEnabledForeColor = Color.Blue
        mtxtBox.UnEnabledBackColor = Color.Gray
        mtxtBox.UnEnabledFont = fntDisabled

        mtxtBox.Enabled = False
        ' Disabling applies the UnEnabled colours and font, and re-enabling restores the BackColor
        ' set beforehand.
        Assert.Equal(Color.Gray, mtxtBox.BackColor)
        Assert.True(mtxtBox.PaintsTextWith(Color.Blue, fntDisabled))

        mtxtBox.Enabled = True
        Assert.Equal(Color.LightBlue, mtxtBox.BackColor)
    End Sub

    <Fact>
    Public Sub SelectGotFocusSelectsAll()
        mtxtBox.Text = "abc"
        mtxtBox.SelectGotFocus = True
        mtxtBox.Focus()
        Assert.Equal(3, mtxtBox.SelectionLength)
    End Sub

    <Fact>
    Public Sub NotWordWrapInstallsANonBreakingProcedureWhileFocused()
        mtxtBox.Multiline = True
        mtxtBox.NotWordWrap = True
        mtxtBox.Focus()
        ' The procedure is installed only while the box has focus.
        Dim ptrProc As IntPtr = SendMessageW(mtxtBox.Handle, EM_GETWORDBREAKPROC, IntPtr.Zero, IntPtr.Zero)
        Assert.NotEqual(IntPtr.Zero, ptrProc)
        Dim edProc As [Delegate] = Marshal.GetDelegateForFunctionPointer(ptrProc, GetType(BreakWordWrap))
        ' With code 0 and position 5 the procedure returns 5, the position it was given.
        Assert.Equal(5, edProc.DynamicInvoke(IntPtr.Zero, 5, 10, 0))

        mtxtAfter.Focus()
        ' Leaving removes the procedure again.
        Assert.Equal(IntPtr.Zero, SendMessageW(mtxtBox.Handle, EM_GETWORDBREAKPROC, IntPtr.Zero, IntPtr.Zero))
    End Sub

    <Theory>
    <InlineData(LastTextBox.DelSpace.NotDelete, " 　a b　 ")>
    <InlineData(LastTextBox.DelSpace.TrimHalf, "　a b　")>
    <InlineData(LastTextBox.DelSpace.TrimWide, " 　a b　 ")>
    <InlineData(LastTextBox.DelSpace.TrimAll, "a b")>
    <InlineData(LastTextBox.DelSpace.DeleteHalf, "　ab　")>
    <InlineData(LastTextBox.DelSpace.DeleteWide, " a b ")>
    <InlineData(LastTextBox.DelSpace.DeleteAll, "ab")>
    Public Sub DeleteSpaceTextFollowsDelSpaceMethod(ByVal enmMethod As LastTextBox.DelSpace, ByVal strExpected As String)
        ' Text holds a half-width and a full-width space at each end, and one half-width space
        ' inside. Trim modes strip only the ends, while Delete modes also drop the inner space.
        ' TrimHalf stops at the full-width spaces, which stay.
        mtxtBox.Text = " 　a b　 "
        mtxtBox.DelSpaceMethod = enmMethod
        Assert.Equal(strExpected, mtxtBox.DeleteSpaceText)
        ' DeleteSpaceText is only computed and does not change Text.
        Assert.Equal(" 　a b　 ", mtxtBox.Text)
    End Sub

    <Fact>
    Public Sub TextFiguresCountElementsBytesAndSpecialCharacters()
        mtxtBox.Text = "aあ" & SURROGATE
        ' Elements, not UTF-16 units, so the pair counts as one: 3 characters. Bytes are 1 + 2 + 4
        ' = 7, and adding the SJIS2004 character gives 9.
        Assert.Equal(3L, mtxtBox.GetCharCount)
        Assert.Equal(7L, mtxtBox.GetByteLength)
        Assert.True(mtxtBox.ExistSurrogate)
        Assert.False(mtxtBox.ExistSJIS2004)
        Assert.True(mtxtBox.ExistEither)
        Assert.False(mtxtBox.ExistBoth)

        mtxtBox.Text &= SJIS2004
        Assert.Equal(9L, mtxtBox.GetByteLength)
        Assert.True(mtxtBox.ExistBoth)
    End Sub

    <Fact>
    Public Sub TypingReportsSpecialCharactersByPosition()
        mtxtBox.TypeText("a" & SURROGATE & SJIS2004 & "b")
        Assert.Equal(1, mtxtBox.GetSurrogateCharCount)
        ' Positions count from 1 with the pair as one character: a is 1, the pair 2 and the
        ' SJIS2004 character 3. GetSpecialChar lists both kinds in that order.
        Assert.Equal(2, mtxtBox.GetSurrogateChar(0).Position)
        Assert.Equal(SURROGATE, mtxtBox.GetSurrogateChar(0).SpecialChar)
        Assert.Equal(1, mtxtBox.GetSJIS2004CharCount)
        Assert.Equal(3, mtxtBox.GetSJIS2004Char(0).Position)
        Assert.Equal(2, mtxtBox.GetSpecialCharCount)
        Assert.Equal(SURROGATE, mtxtBox.GetSpecialChar(0).SpecialChar)
        Assert.Equal(SJIS2004, mtxtBox.GetSpecialChar(1).SpecialChar)

        ' Assigning Text rebuilds both lists from the new text.
        mtxtBox.Text = SJIS2004
        Assert.Equal(0, mtxtBox.GetSurrogateCharCount)
        Assert.Equal(1, mtxtBox.GetSJIS2004CharCount)
    End Sub

    <Fact>
    Public Sub GetLineCountCountsTheShownLines()
        mtxtBox.Multiline = True
        ' An empty multiline box reports 0 lines, not 1.
        Assert.Equal(0, mtxtBox.GetLineCount)
        mtxtBox.Text = "one" & vbCrLf & "two" & vbCrLf & "three"
        Assert.Equal(3, mtxtBox.GetLineCount)
    End Sub
End Class
