''' <summary>LastTextBox の例。各ボックスに入力し、Tab や Enter で移動して設定の働きを確かめる。</summary>
Public Class ExampleForm
    Inherits Form

    '1行: バイト数制限、全角変換、Enter で次へ、フォーカス時全選択、未入力時の表示
    Private ReadOnly mtxtSingle As New LastTextBox With {
        .MaxByteLength = 10, .ChangeCharaSize = LastTextBox.Change.ToWide,
        .MotionPressEnter = LastTextBox.Motion.NextFocus, .SelectGotFocus = True,
        .DefaultValue = "（ｅｍｐｔｙ）", .DefaultValueDraw = True, .DefaultValueForeColor = Color.Gray,
        .DefaultValueBackColor = Color.LightYellow, .DefaultValueFont = New Font(FontFamily.GenericSansSerif, 9, FontStyle.Italic),
        .Location = New Point(12, 30), .Width = 396}
    '複数行: ワードラップ無効、前後の半角全角スペース削除、サロゲートと SJIS2004 を拒否
    Private ReadOnly mtxtMulti As New LastTextBox With {
        .Multiline = True, .NotWordWrap = True, .DelSpaceMethod = LastTextBox.DelSpace.TrimAll,
        .PermitSurrogate = False, .PermitSJIS2004 = False,
        .Location = New Point(12, 80), .Size = New Size(396, 70)}
    '非活性時の描画
    Private ReadOnly mtxtDisabled As New LastTextBox With {
        .Text = "disabled look", .UnEnabledDraw = True, .UnEnabledForeColor = Color.DarkRed,
        .UnEnabledBackColor = Color.LightGray, .UnEnabledFont = New Font(FontFamily.GenericSerif, 9, FontStyle.Bold),
        .Location = New Point(12, 180), .Width = 280}
    ''' <summary>
    ''' Toggling this box switches mtxtDisabled between enabled and disabled (see the handler in
    ''' New), so its UnEnabled look can be compared with its normal look.
    ''' </summary>
    Private ReadOnly mchkEnabled As New CheckBox With {.Text = "Enabled", .Checked = True, .Location = New Point(300, 178)}
    ''' <summary>
    ''' Filled only by msShowFigures, with the read-only figures of whichever box last raised
    ''' TextChanged or Enter.
    ''' </summary>
    Private ReadOnly mlblFigures As New Label With {.Location = New Point(12, 215), .Size = New Size(396, 80)}

    Public Sub New()
        Me.Text = "LastTextBox example"
        Me.ClientSize = New Size(420, 300)
        ' Each caption Label is added just before the box it describes, so caption and box follow
        ' each other in the collection.
        Me.Controls.AddRange(New Control() {
            New Label With {.Text = "Max 10 bytes, to wide, Enter = next, select on focus, placeholder", .Location = New Point(12, 10), .AutoSize = True},
            mtxtSingle,
            New Label With {.Text = "Multiline, no word wrap, trim spaces, no surrogate / SJIS2004", .Location = New Point(12, 60), .AutoSize = True},
            mtxtMulti,
            New Label With {.Text = "Disabled look", .Location = New Point(12, 160), .AutoSize = True},
            mtxtDisabled, mchkEnabled, mlblFigures})
        ' The same handler serves all three boxes for both events: typing refreshes the figures,
        ' and moving into a box switches the label to that box.
        For Each txtBox As LastTextBox In {mtxtSingle, mtxtMulti, mtxtDisabled}
            AddHandler txtBox.TextChanged, AddressOf msShowFigures
            AddHandler txtBox.Enter, AddressOf msShowFigures
        Next
        ' Setting Enabled is what switches mtxtDisabled between its UnEnabled colours and font and
        ' its normal look.
        AddHandler mchkEnabled.CheckedChanged, Sub() mtxtDisabled.Enabled = mchkEnabled.Checked
    End Sub

    ''' <summary>フォーカスのあるボックスの読み取り専用の値を表示</summary>
    Private Sub msShowFigures(ByVal sender As Object, ByVal e As EventArgs)
        ' The cast cannot fail, because only LastTextBox events are wired to this handler in New.
        Dim txtBox As LastTextBox = DirectCast(sender, LastTextBox)

        'サロゲートペアの前半だけが入った間は表示しない (Mono の Label は単独の半分を扱えない)
        If txtBox.Text.Count(AddressOf Char.IsHighSurrogate) <> txtBox.Text.Count(AddressOf Char.IsLowSurrogate) Then
            ' The update is skipped until the low half arrives. The next TextChanged, with a
            ' balanced count, then shows the figures.
            Exit Sub
        End If
        ' Each value is read again from the sender on every call, so the label always matches that
        ' box's current Text and settings.
        mlblFigures.Text = String.Format("Bytes: {0}  Chars: {1}  Lines: {2}  Inputed: {3}" & vbCrLf &
                                         "DeleteSpaceText: [{4}]" & vbCrLf &
                                         "Surrogate: {5}  SJIS2004: {6}  Special chars: {7}",
                                         txtBox.GetByteLength, txtBox.GetCharCount, txtBox.GetLineCount, txtBox.IsInputed,
                                         txtBox.DeleteSpaceText, txtBox.ExistSurrogate, txtBox.ExistSJIS2004, txtBox.GetSpecialCharCount)
    End Sub

    ''' <summary>
    ''' Windows Forms, and in particular clipboard and OLE use, needs the UI thread to be
    ''' single-threaded apartment.
    ''' </summary>
    <STAThread>
    Public Shared Sub Main()
        ' Blocks until the form is closed.
        Application.Run(New ExampleForm())
    End Sub
End Class
