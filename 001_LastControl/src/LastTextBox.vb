' Extends the WinForms TextBox with a Shift_JIS byte-length limit, automatic full-width/half-width
' conversion, configurable Enter handling, a default text shown while the box is empty, alternate
' drawing when disabled, and tracking of surrogate pairs and of characters that do not round-trip
' through Shift_JIS. Typed characters go from WndProc to OnChar, which can reject them before the
' native edit control sees them. Under a byte limit, WndProc trims pastes itself. Every text
' change rescans the text into the special-character arrays and then applies width conversion.
' Focus events swap the default text in and out and install or remove a custom word-break
' procedure, and mclrForeColor and mfntFont are shared by the disabled and default-value drawing
' paths that OnPaint renders while UserPaint is on.
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Globalization

''' <summary>抽象テキストボックス</summary>
''' <remarks>後工程でRichTextBox化するかもしれないTextBox</remarks>
Public Class LastTextBox
    Inherits TextBox

#Region " 列挙 "

    ''' <summary>サイズ変更</summary>
    Public Enum Change As Integer

        ''' <summary>変換無し</summary>
        NoChange = 0
        ''' <summary>半角を全角に変換</summary>
        ToWide = &H4
        ''' <summary>全角を半角に変換</summary>
        ToHalf = &H8

    End Enum

    ''' <summary>モーション</summary>
    Public Enum Motion As Integer

        ''' <summary>なし</summary>
        NoMotion = 0
        ''' <summary>改行</summary>
        InputEnter = 1
        ''' <summary>次の入力コントロール</summary>
        NextFocus = 2

    End Enum

    ''' <summary>スペース削除処理の種類</summary>
    Public Enum DelSpace As Integer

        ''' <summary>してない</summary>
        NotDelete = 0
        ''' <summary>先頭と末尾の半角スペースを削除</summary>
        TrimHalf = 1
        ''' <summary>先頭と末尾の全角スペースを削除</summary>
        TrimWide = 2
        ''' <summary>先頭と末尾の半角全角スペースを削除</summary>
        TrimAll = 3
        ''' <summary>全ての半角スペースを削除</summary>
        DeleteHalf = 4
        ''' <summary>全ての全角スペースを削除</summary>
        DeleteWide = 5
        ''' <summary>全ての半角全角スペースを削除</summary>
        DeleteAll = 6

    End Enum

    ''' <summary>文字種別判定結果</summary>
    Public Enum CheckCharaResult As Integer

        ''' <summary>通常</summary>
        OnlyNormal = -1
        ''' <summary>サロゲート文字</summary>
        OnlySurrogate = 0
        ''' <summary>SJIS2004</summary>
        OnlySJIS2004 = 1
        ''' <summary>サロゲート文字とSJIS2004</summary>
        Both = 2

    End Enum

    ''' <summary>文字チェック方法</summary>
    Public Enum CheckCharaType As Integer

        ''' <summary>サロゲート文字があればTrue、SJIS2004があればFalse</summary>
        IsSurrogate = 1
        ''' <summary>SJIS2004があればTrue、サロゲート文字があればFalse</summary>
        IsSJIS2004 = 2
        ''' <summary>サロゲート文字かSJIS2004があればTrue</summary>
        IsEither = 0

    End Enum

#End Region '列挙

#Region " 構造体 "

    ''' <summary>特殊文字情報</summary>
    Public Structure ST_CHAR_INF

        ''' <summary>対象文字の位置</summary>
        Public Position As Integer
        ''' <summary>対象文字</summary>
        Public SpecialChar As String

    End Structure

#End Region '構造体

#Region " メンバ変数 "

    '共通
    Private mblnSurrogate As Boolean = False    'サロゲート判定用
    ''' <summary>
    ''' Whether OnChar rejected the first half of a surrogate pair, so that the second half gets the
    ''' same decision.
    ''' </summary>
    Private mblnOnCharHandle As Boolean = False '前OnCharのハンドル情報

    'プロパティの為メンバ変数
    Private mintMaxByteLenth As Integer = 0                                                     'バイト数最大
    ''' <summary>
    ''' Cast straight to VbStrConv for StrConv, so NoChange, ToWide and ToHalf act as
    ''' VbStrConv.None, Wide and Narrow.
    ''' </summary>
    Private menmChangeCharaSize As LastTextBox.Change = LastTextBox.Change.NoChange             '文字サイズの変更
    Private menmMotionPressEnter As LastTextBox.Motion = LastTextBox.Motion.InputEnter          'Enter押下時挙動
    ''' <summary>
    ''' Assigned to Text as is on focus loss, and compared against in its width-converted form
    ''' because OnTextChanged converts it after assignment.
    ''' </summary>
    Private mstrDefaultValue As String = ""                                                     '未入力時の表示文字列
    ''' <summary>
    ''' When True, text equal to the default counts as real input: IsInputed returns True and
    ''' OnGotFocus does not clear it.
    ''' </summary>
    Private mblnDefaultValueValid As Boolean = False                                            '既定設定有効
    ''' <summary>
    ''' When True, OnLostFocus switches to UserPaint with the DefaultValue colours and font, and
    ''' OnGotFocus switches back.
    ''' </summary>
    Private mblnDefaultValueDraw As Boolean = False                                             'デフォルト値入力時の描画変更
    ''' <summary>
    ''' Captured from the base control when the instance is built, so it holds the base default
    ''' unless the property is set.
    ''' </summary>
    Private mclrDefaultValueFore As Color = MyBase.ForeColor                                    '既定前景色
    Private mclrDefaultValueBack As Color = MyBase.BackColor                                    '既定背景色
    Private mfntDefaultValueFont As Font = MyBase.Font                                          '既定フォント
    ''' <summary>
    ''' Applied in OnGotFocus before any default text is cleared.
    ''' </summary>
    Private mblnSelectOnFocus As Boolean = False                                                'フォーカス時全選択
    ''' <summary>
    ''' Read by OnEnabledChanged, and each UnEnabled* setter re-runs that method so a change takes
    ''' effect at once.
    ''' </summary>
    Private mblnUnEnabledDraw As Boolean = False                                                '非活性時の描画変更
    Private mclrUnEnabledFore As Color = MyBase.ForeColor                                       '非活性時前景色
    Private mclrUnEnabledBack As Color = MyBase.BackColor                                       '非活性時背景色
    Private mfntUnEnabledFont As Font = MyBase.Font                                             '非活性フォント
    ''' <summary>
    ''' Checked by OnChar against each typed character; a False value makes both halves of a pair
    ''' rejected.
    ''' </summary>
    Private mblnPermitSurrogate As Boolean = True                                               'サロゲート文字を許可
    Private mblnPermitSJIS2004 As Boolean = True                                                'SJIS2004の文字を許可
    Private mblnIsInputed As Boolean                                                            '文字が入力されているか
    ''' <summary>
    ''' Read only in OnEnter and OnLeave, so a change applies from the next focus change.
    ''' </summary>
    Private mblnNotWordWrap As Boolean                                                          'ワードラップ無効
    ''' <summary>
    ''' Rebuilt by msGetSpecialChar on every text change; stays Nothing while the matching count is
    ''' zero.
    ''' </summary>
    Private mstSurrogate As ST_CHAR_INF()                                                       'Surrogateの文字
    Private mintSurrogateChar As Integer                                                        'Surrogateの文字数
    Private mstSJIS2004 As ST_CHAR_INF()                                                        'SJIS2004の文字
    Private mintSJIS2004Char As Integer                                                         'SJIS2004の文字数
    ''' <summary>
    ''' Union of the surrogate and SJIS2004 entries in text order, sized by mintSpecialChar.
    ''' </summary>
    Private mstSpecial As ST_CHAR_INF()                                                         '特殊文字
    Private mintSpecialChar As Integer                                                          '特殊文字数
    ''' <summary>
    ''' Used only by DeleteSpaceText; the Text property itself is never trimmed.
    ''' </summary>
    Private menmDelSpaceMethod As LastTextBox.DelSpace = LastTextBox.DelSpace.NotDelete         'スペース削除

    'その他のメンバ変数
    Private mclrBeforeFore As Color                                                             '変更前(最大文字数設定時)前景色
    ''' <summary>
    ''' Set through the BackColor override and restored by OnEnabledChanged and OnGotFocus after
    ''' alternate drawing.
    ''' </summary>
    Private mclrBeforeBack As Color                                                             '変更前(最大文字数設定時)背景色
    Private mfntBeforeFont As Font                                                              '変更前(最大文字数設定時)フォント
    ''' <summary>
    ''' mclrForeColor and mfntFont are what OnPaint draws with; OnEnabledChanged and OnLostFocus
    ''' overwrite them, so the last of those to run decides the look.
    ''' </summary>
    Private mclrForeColor As Color                                                              '変更後前景色
    Private mfntFont As Font                                                                    '変更後フォント
    ''' <summary>
    ''' Signature of the edit control's word-break callback: text pointer, current index, character
    ''' count and action code.
    ''' </summary>
    Private Delegate Function BreakWordWrap(ByVal lpch As IntPtr, _
                                            ByVal ichCurrent As Int32, _
                                            ByVal cch As Int32, _
                                            ByVal code As Int32) As Int32                       'ワードラップのデリゲート
    ''' <summary>
    ''' The procedure the edit control had before OnEnter, put back by OnLeave.
    ''' </summary>
    Private medPrevProc As BreakWordWrap                                                        '以前のラッププロシージャ
    ''' <summary>
    ''' Kept in a field so the delegate passed to native code stays reachable while the edit control
    ''' may still call it.
    ''' </summary>
    Private medCurrProc As BreakWordWrap                                                        '現在のラッププロシージャ
    ''' <summary>
    ''' Edit-control message numbers sent through the SendMessage declarations below.
    ''' </summary>
    Private Const EM_SETWORDBREAKPROC As Integer = &HD0                                         '折り返し処理の変更
    Private Const EM_GETWORDBREAKPROC As Integer = &HD1                                         '折り返し処理の取得
    Private Const EM_GETLINECOUNT As Integer = &HBA                                             '行数取得

#End Region 'メンバ変数

#Region " ネイティブメソッド "

    ''' <summary>
    '''   指定されたウィンドウに、指定したメッセージを送る
    ''' </summary>
    ''' <param name="hWndControl">送り先コントロールのハンドル</param>
    ''' <param name="msgId">メッセージＩＤ</param>
    ''' <param name="wParam">MSGメッセージパラメータ１</param>
    ''' <param name="lParam">MSGメッセージパラメータ２</param>
    ''' <remarks>ワードラップ処理の取得用</remarks>
    <DllImport("user32", _
               EntryPoint:="SendMessageW", _
               CharSet:=CharSet.Ansi, _
               ExactSpelling:=True, _
               SetLastError:=True)> _
    Private Shared Function SendMessageGet(ByVal hWndControl As IntPtr, _
                                           ByVal msgId As Integer, _
                                           ByVal wParam As IntPtr, _
                                           ByVal lParam As IntPtr) As BreakWordWrap
    End Function
    ''' <summary>
    ''' Marshals the delegate as a function pointer, so the edit control calls mfBreakWordWrap
    ''' directly.
    ''' </summary>
    <DllImport("user32", _
               EntryPoint:="SendMessageW", _
               CharSet:=CharSet.Ansi, _
               ExactSpelling:=True, _
               SetLastError:=True)> _
    Private Shared Function SendMessageSet(ByVal hWndControl As IntPtr, _
                                           ByVal msgId As Integer, _
                                           ByVal wParam As IntPtr, _
                                           <MarshalAs(UnmanagedType.FunctionPtr)> _
                                           ByVal lParam As BreakWordWrap) As IntPtr
    End Function

    ''' <summary>メッセージ送信</summary>
    ''' <param name="hWnd">message送信先のコントロール</param>
    ''' <param name="Msg">メッセージの内容</param>
    ''' <param name="wParam">メッセージパラメータ</param>
    ''' <param name="lParam">同上</param>
    ''' <returns>戻り値(失敗すると-1？情報が少ない)</returns>
    <DllImport("User32.Dll", EntryPoint:="SendMessage")> _
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, _
                                        ByVal Msg As Integer, _
                                        ByVal wParam As Integer, _
                                        ByVal lParam As Integer) As Integer
    End Function


#End Region 'ネイティブメソッド

#Region " プロパティ "

#Region " オーバーライド "

    ''' <summary>プロパティのオーバーライド</summary>
    ''' <remarks>最大文字数設定時はバイト数最大を解除</remarks>
    Public Overrides Property MaxLength() As Integer
        Get
            ' Reports the native character limit, which MaxByteLength sets to 0 while a byte limit
            ' is active.
            Return MyBase.MaxLength
        End Get
        Set(ByVal value As Integer)
            MyBase.MaxLength = value

            ' A positive character limit clears the byte limit; MaxByteLength is set to 0 here
            ' and, because value is positive, its setter leaves MyBase.MaxLength alone.
            If value > 0 AndAlso MaxByteLength > 0 Then
                MaxByteLength = 0
                mintMaxByteLenth = 0
            End If
        End Set
    End Property

    ''' <summary>プロパティのオーバーライド</summary>
    ''' <remarks>元のフォントプロパティをオーバーライド</remarks>
    Public Overrides Property Font() As Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal value As Font)
            MyBase.Font = value
            ' Remembered so OnEnabledChanged and OnGotFocus can restore it after the alternate
            ' font was shown.
            mfntBeforeFont = MyBase.Font
        End Set
    End Property

    ''' <summary>プロパティのオーバーライド</summary>
    ''' <remarks>元の背景色プロパティをオーバーライド</remarks>
    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As Color)
            MyBase.BackColor = value
            ' Remembered as the colour to restore when alternate drawing ends.
            mclrBeforeBack = MyBase.BackColor
        End Set
    End Property

    ''' <summary>プロパティのオーバーライド</summary>
    ''' <remarks>元の前景色プロパティをオーバーライド</remarks>
    Public Overrides Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As Color)
            MyBase.ForeColor = value
            ' Remembered alongside the other restore values; OnPaint itself draws with
            ' mclrForeColor.
            mclrBeforeFore = MyBase.ForeColor
        End Set
    End Property

#End Region 'オーバーライド

#Region " 公開プロパティ "

    ''' <summary>バイト数に合わせて入力可能数を調整するプロパティ</summary>
    ''' <value>最大文字数(バイト)</value>
    ''' <returns>最大文字数(バイト)</returns>
    <Description("設定されたバイト数まで入力できるようにします。")> _
    <Category("拡張")> _
    <DefaultValue(0)> _
    Public Overridable Property MaxByteLength() As Integer
        Get
            Return mintMaxByteLenth
        End Get
        Set(ByVal value As Integer)
            ' A positive byte limit sets the native limit to 0, leaving OnChar and WM_PASTE in
            ' WndProc to enforce the count in bytes.
            If value > 0 Then
                MyBase.MaxLength = 0
            ElseIf MyBase.MaxLength = 0 Then
                ' Clearing the byte limit while the native limit is 0 restores a character limit
                ' of Short.MaxValue (32767).
                MyBase.MaxLength = Short.MaxValue
            End If
            ' Zero or negative disables byte checking everywhere, since every check tests
            ' mintMaxByteLenth > 0.
            mintMaxByteLenth = value
        End Set
    End Property

    ''' <summary>全角／半角を自動で変換するプロパティ</summary>
    ''' <value>変換方向</value>
    ''' <returns>変換方向</returns>
    ''' <remarks>None,ToWide or ToHalf</remarks>
    <Description("入力したデータの全角／半角変換の設定をします。")> _
    <Category("拡張")> _
    <DefaultValue(0)> _
    Public Overridable Property ChangeCharaSize() As LastTextBox.Change
        Get
            Return menmChangeCharaSize
        End Get
        Set(ByVal value As LastTextBox.Change)
            ' Takes effect on the next text change, when OnTextChanged converts the whole text.
            menmChangeCharaSize = value
        End Set
    End Property

    ''' <summary>Enterの挙動を設定するプロパティ</summary>
    ''' <value>これからやりたいキーイベント的な</value>
    ''' <returns>Enter時に起こしたいモーション</returns>
    <Category("拡張")> _
    <Description("Enterキー押下時の挙動を設定します。")> _
    <DefaultValue(1)> _
    Public Property MotionPressEnter() As LastTextBox.Motion
        Get
            Return menmMotionPressEnter
        End Get
        Set(ByVal value As LastTextBox.Motion)
            ' Read by ProcessCmdKey for Enter, Ctrl+Enter and Shift+Enter.
            menmMotionPressEnter = value
        End Set
    End Property

    ''' <summary>初期表示文字</summary>
    ''' <value>未入力時に表示したい文字</value>
    ''' <returns>未入力時に表示する文字</returns>
    <Category("拡張")> _
    <Description("未入力時の値を設定します。")> _
    <DefaultValue("")> _
    Public Property DefaultValue() As String
        Get
            Return mstrDefaultValue
        End Get
        Set(ByVal value As String)
            ' The text is not replaced here; it is written to Text on the next focus loss.
            mstrDefaultValue = value
        End Set
    End Property

    ''' <summary>デフォルト値の有効設定</summary>
    ''' <value>デフォルト値を有効にするなら「True」</value>
    ''' <returns></returns>
    <Category("拡張")> _
    <Description("未入力時の値を有効にするかを設定します。")> _
    <DefaultValue(False)> _
    Public Property DefaultValueValid() As Boolean
        Get
            Return mblnDefaultValueValid
        End Get
        Set(ByVal value As Boolean)
            mblnDefaultValueValid = value
        End Set
    End Property

    ''' <summary>未入力時描画変更</summary>
    ''' <value>描画を変更するならTrue</value>
    ''' <returns>変更されている場合はTrue</returns>
    ''' <remarks>Foreの変更を行う</remarks>
    <Category("拡張")> _
    <Description("デフォルト値入力時に既定と異なる描画をするかを設定します。")> _
    <DefaultValue(False)> _
    Public Property DefaultValueDraw() As Boolean
        Get
            Return mblnDefaultValueDraw
        End Get
        Set(ByVal value As Boolean)
            mblnDefaultValueDraw = value
        End Set
    End Property

    ''' <summary>デフォルト値前景色</summary>
    ''' <value>既定の前景色</value>
    ''' <returns>既定の前景色</returns>
    <Category("拡張")> _
    <Description("デフォルト値入力時の前景色を設定します。")> _
    <DefaultValue(GetType(Color), "Black")> _
    Public Property DefaultValueForeColor() As Color
        Get
            Return mclrDefaultValueFore
        End Get
        Set(ByVal value As Color)
            mclrDefaultValueFore = value
        End Set
    End Property

    ''' <summary>デフォルト値背景色</summary>
    ''' <value>既定の背景色</value>
    ''' <returns>既定の背景色</returns>
    <Category("拡張")> _
    <Description("デフォルト値入力時の背景色を設定します。")> _
    <DefaultValue(GetType(Color), "White")> _
    Public Property DefaultValueBackColor() As Color
        Get
            Return mclrDefaultValueBack
        End Get
        Set(ByVal value As Color)
            mclrDefaultValueBack = value
        End Set
    End Property

    ''' <summary>デフォルト値フォント</summary>
    ''' <value>既定のフォント</value>
    ''' <returns>既定のフォント</returns>
    <Category("拡張")> _
    <Description("デフォルト値入力時のフォントを設定します。")> _
    Public Property DefaultValueFont() As Font
        Get
            Return mfntDefaultValueFont
        End Get
        Set(ByVal value As Font)
            mfntDefaultValueFont = value
        End Set
    End Property

    ''' <summary>サロゲート文字入力設定</summary>
    ''' <value>既定で入力を許可しないならTrue</value>
    ''' <returns>現在既定で入力を許可しているならTrue</returns>
    ''' <remarks></remarks>
    <Category("拡張")> _
    <Description("サロゲート文字の入力を許可するかを設定します。")> _
    <DefaultValue(True)> _
    Public Property PermitSurrogate() As Boolean
        Get
            Return mblnPermitSurrogate
        End Get
        Set(ByVal value As Boolean)
            mblnPermitSurrogate = value
        End Set
    End Property

    ''' <summary>SJIS2004入力設定</summary>
    ''' <value>既定で入力を許可しないならTrue</value>
    ''' <returns>現在既定で入力を許可しているならTrue</returns>
    ''' <remarks></remarks>
    <Category("拡張")> _
    <Description("SJIS2004の文字の入力を許可するかを設定します。")> _
    <DefaultValue(True)> _
    Public Property PermitSJIS2004() As Boolean
        Get
            Return mblnPermitSJIS2004
        End Get
        Set(ByVal value As Boolean)
            mblnPermitSJIS2004 = value
        End Set
    End Property

    ''' <summary>非活性時描画変更</summary>
    ''' <value>描画を変更するならTrue</value>
    ''' <returns>変更されている場合はTrue</returns>
    ''' <remarks>背景色とフォント差し替え</remarks>
    <Category("拡張")> _
    <Description("非活性時に既定と異なる描画をするかを設定します。")> _
    <DefaultValue(False)> _
    Public Property UnEnabledDraw() As Boolean
        Get
            Return mblnUnEnabledDraw
        End Get
        Set(ByVal value As Boolean)
            mblnUnEnabledDraw = value
            ' Re-runs the enabled-state logic so the drawing matches the new setting immediately.
            OnEnabledChanged(New EventArgs)
        End Set
    End Property

    ''' <summary>非活性時前景色</summary>
    ''' <value>既定の前景色</value>
    ''' <returns>既定の前景色</returns>
    <Category("拡張")> _
    <Description("非活性時の前景色を設定します。")> _
    <DefaultValue(GetType(Color), "Black")> _
    Public Property UnEnabledForeColor() As Color
        Get
            Return mclrUnEnabledFore
        End Get
        Set(ByVal value As Color)
            mclrUnEnabledFore = value
            ' Re-applied through OnEnabledChanged; visible only while the control is disabled and
            ' UnEnabledDraw is True.
            OnEnabledChanged(New EventArgs)
        End Set
    End Property

    ''' <summary>非活性時背景色</summary>
    ''' <value>既定の背景色</value>
    ''' <returns>既定の背景色</returns>
    <Category("拡張")> _
    <Description("非活性時の背景色を設定します。")> _
    <DefaultValue(GetType(Color), "White")> _
    Public Property UnEnabledBackColor() As Color
        Get
            Return mclrUnEnabledBack
        End Get
        Set(ByVal value As Color)
            mclrUnEnabledBack = value
            OnEnabledChanged(New EventArgs)
        End Set
    End Property

    ''' <summary>非活性時フォント</summary>
    ''' <value>既定のフォント</value>
    ''' <returns>既定のフォント</returns>
    <Category("拡張")> _
    <Description("非活性時のフォントを設定します。")> _
    Public Property UnEnabledFont() As Font
        Get
            Return mfntUnEnabledFont
        End Get
        Set(ByVal value As Font)
            mfntUnEnabledFont = value
            ' Re-applied so a disabled control repaints with the new font right away.
            OnEnabledChanged(New EventArgs)
        End Set
    End Property

    ''' <summary>フォーカス設定</summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>フォーカス取得時に全選択する</remarks>
    <Description("フォーカスを取得した時、全選択状態にするか設定します。")> _
    <Category("拡張")> _
    <DefaultValue(False)> _
    Public Property SelectGotFocus() As Boolean
        Get
            Return mblnSelectOnFocus
        End Get
        Set(ByVal value As Boolean)
            ' Read only in OnGotFocus.
            mblnSelectOnFocus = value
        End Set
    End Property

    ''' <summary>ワードラップ無効化</summary>
    ''' <value>無効にするならTrue</value>
    ''' <returns></returns>
    ''' <remarks>魔術です魔術。hackなのでご利用のケースでは気を付けて。</remarks>
    <Category("拡張")> _
    <Description("ワードラップを有効にするか設定します。")> _
    <DefaultValue(False)> _
    Public Property NotWordWrap() As Boolean
        Get
            Return mblnNotWordWrap
        End Get
        Set(ByVal value As Boolean)
            ' Word-break replacement happens only on Enter and Leave, so setting this while
            ' focused waits for the next focus change.
            mblnNotWordWrap = value
        End Set
    End Property

    ''' <summary>入力した文字列の前後にあるスペースを削除</summary>
    ''' <value>削除方法</value>
    ''' <returns>削除方法</returns>
    <Description("入力したデータの前後にある全角／半角スペースを削除します。")> _
    <Category("拡張")> _
    <DefaultValue(0)> _
    Public Overridable Property DelSpaceMethod() As LastTextBox.DelSpace
        Get
            Return menmDelSpaceMethod
        End Get
        Set(ByVal value As LastTextBox.DelSpace)
            ' Only changes what DeleteSpaceText returns.
            menmDelSpaceMethod = value
        End Set
    End Property

#End Region '公開プロパティ

#Region " 内部設定読み取り用プロパティ "

    '内部設定読み取り用プロパティをブラウザ非表示

    ''' <summary>スペース削除後の入力文字列</summary>
    ''' <value></value>
    ''' <returns>スペース削除後の文字列</returns>
    <Browsable(False)> _
    Public ReadOnly Property DeleteSpaceText() As String
        Get
            Dim strTarget As String = MyBase.Text

            ' Delete modes remove every occurrence, while Trim modes below touch only leading and
            ' trailing runs.
            If menmDelSpaceMethod = LastTextBox.DelSpace.DeleteAll Or menmDelSpaceMethod = LastTextBox.DelSpace.DeleteHalf Then
                strTarget = strTarget.Replace(" ", "")
            End If

            If menmDelSpaceMethod = LastTextBox.DelSpace.DeleteAll Or menmDelSpaceMethod = LastTextBox.DelSpace.DeleteWide Then
                strTarget = strTarget.Replace("　", "")
            End If

            If menmDelSpaceMethod = LastTextBox.DelSpace.TrimAll Then
                strTarget = strTarget.Trim(" "c, "　"c)
            End If

            If menmDelSpaceMethod = LastTextBox.DelSpace.TrimAll Or menmDelSpaceMethod = LastTextBox.DelSpace.TrimHalf Then
                strTarget = strTarget.Trim(" "c)
            End If

            If menmDelSpaceMethod = LastTextBox.DelSpace.TrimAll Or menmDelSpaceMethod = LastTextBox.DelSpace.TrimWide Then
                strTarget = strTarget.Trim("　"c)
            End If

            Return strTarget
        End Get
    End Property

    ''' <summary>サロゲート文字数</summary>
    ''' <value></value>
    ''' <returns>サロゲート文字数</returns>
    <Browsable(False)> _
    Public ReadOnly Property GetSurrogateCharCount() As Integer
        Get
            ' Count and arrays below are the results of the last scan done in OnTextChanged, not a
            ' fresh scan of Text.
            Return mintSurrogateChar
        End Get
    End Property

    ''' <summary>サロゲート文字情報</summary>
    ''' <value></value>
    ''' <returns>サロゲート文字情報</returns>
    <Browsable(False)> _
    Public ReadOnly Property GetSurrogateChar() As ST_CHAR_INF()
        Get
            ' Each entry holds the 1-based text-element position and the full pair as a string;
            ' Nothing when the text has none.
            Return mstSurrogate
        End Get
    End Property

    ''' <summary>SJIS2004文字数</summary>
    ''' <value></value>
    ''' <returns>SJIS2004文字数</returns>
    <Browsable(False)> _
    Public ReadOnly Property GetSJIS2004CharCount() As Integer
        Get
            Return mintSJIS2004Char
        End Get
    End Property

    ''' <summary>SJIS2004文字情報</summary>
    ''' <value></value>
    ''' <returns>SJIS2004文字情報</returns>
    <Browsable(False)> _
    Public ReadOnly Property GetSJIS2004Char() As ST_CHAR_INF()
        Get
            ' Positions count text elements, so a surrogate pair earlier in the text moves later
            ' positions by one, not two.
            Return mstSJIS2004
        End Get
    End Property

    ''' <summary>SJIS2004とサロゲート文字数</summary>
    ''' <value></value>
    ''' <returns>SJIS2004とサロゲート文字の文字数</returns>
    <Browsable(False)> _
    Public ReadOnly Property GetSpecialCharCount() As Integer
        Get
            Return mintSpecialChar
        End Get
    End Property

    ''' <summary>SJIS2004とサロゲート文字情報</summary>
    ''' <value></value>
    ''' <returns>SJIS2004とサロゲート文字情報</returns>
    <Browsable(False)> _
    Public ReadOnly Property GetSpecialChar() As ST_CHAR_INF()
        Get
            ' Entries appear in text order, so surrogate and SJIS2004 characters are interleaved
            ' by position.
            Return mstSpecial
        End Get
    End Property

    ''' <summary>文字数</summary>
    ''' <value></value>
    ''' <returns>格納されている文字数</returns>
    <Browsable(False)> _
    Public ReadOnly Property GetCharCount() As Long
        Get
            ' Counts text elements rather than Char values, so a surrogate pair counts as one
            ' character.
            Dim Info As New StringInfo(MyBase.Text)
            Return Info.LengthInTextElements
        End Get
    End Property

    ''' <summary>バイト数</summary>
    ''' <value></value>
    ''' <returns>格納されているバイト数</returns>
    <Browsable(False)> _
    Public ReadOnly Property GetByteLength() As Long
        Get
            ' Counted with the same rule that OnChar and WM_PASTE use for the limit.
            Return mfGetByteCount(MyBase.Text)
        End Get
    End Property

    ''' <summary>サロゲート文字の有無</summary>
    ''' <value></value>
    ''' <returns>存在すればTrue</returns>
    <Browsable(False)> _
    Public ReadOnly Property ExistSurrogate() As Boolean
        Get
            ' Scans the current text each time it is read, independent of the stored scan arrays.
            Return mfCheckExistChara(MyBase.Text, LastTextBox.CheckCharaType.IsSurrogate)
        End Get
    End Property

    ''' <summary>SJIS2004の有無</summary>
    ''' <value></value>
    ''' <returns>存在すればTrue</returns>
    <Browsable(False)> _
    Public ReadOnly Property ExistSJIS2004() As Boolean
        Get
            Return mfCheckExistChara(MyBase.Text, LastTextBox.CheckCharaType.IsSJIS2004)
        End Get
    End Property

    ''' <summary>いずれかの文字の有無</summary>
    ''' <value></value>
    ''' <returns>存在すればTrue</returns>
    <Browsable(False)> _
    Public ReadOnly Property ExistEither() As Boolean
        Get
            ' True when at least one kind is present; each read scans the text up to twice.
            If Not Me.ExistSurrogate AndAlso Not Me.ExistSJIS2004 Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>両方の文字の有無</summary>
    ''' <value></value>
    ''' <returns>存在すればTrue</returns>
    <Browsable(False)> _
    Public ReadOnly Property ExistBoth() As Boolean
        Get
            ' True only when both kinds are present at once.
            If Not Me.ExistSurrogate OrElse Not Me.ExistSJIS2004 Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>文字が入力されているか</summary>
    ''' <value></value>
    ''' <returns>入力されていればTrue</returns>
    ''' <remarks>既定処理が動作していても正しく返すで</remarks>
    <Browsable(False)> _
    Public ReadOnly Property IsInputed() As Boolean
        Get
            ' Empty text is never input; non-empty text equal to the converted default counts as
            ' input only when DefaultValueValid is True.
            If MyBase.TextLength > 0 Then
                ' Compares against the converted default because OnTextChanged converts the
                ' default after OnLostFocus writes it.
                If MyBase.Text = StrConv(mstrDefaultValue, CType(menmChangeCharaSize, VbStrConv), 0) Then
                    If mblnDefaultValueValid Then
                        Return True
                    End If
                    Return False
                End If
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>行数</summary>
    ''' <value></value>
    ''' <returns>文字列行数 取れないときは「-1」</returns>
    <Browsable(False)> _
    Public ReadOnly Property GetLineCount() As Integer
        Get
            ' 0 for empty text, -1 if the message call throws, otherwise the control's own line
            ' count.
            Return Me.mfGetLineCount()
        End Get
    End Property

#End Region '内部設定読み取り用プロパティ

#End Region 'プロパティ

#Region " メソッド "

#Region " オーバーライドイベント "

    ''' <summary>WndProcをオーバーライドしてWM_CHARを検出</summary>
    ''' <param name="m"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Stays Nothing for every message other than WM_CHAR.
        Dim e As KeyPressEventArgs = Nothing

        Select Case m.Msg
            Case &H102 'WM_CHAR 
                ' Each WM_CHAR carries one UTF-16 unit, so a surrogate pair arrives as two
                ' messages and two OnChar calls.
                e = New KeyPressEventArgs(ChrW(m.WParam.ToInt32()))
                OnChar(e)
                ' Returning without calling the base keeps the character from reaching the native
                ' control, and KeyPress is never raised for it.
                If e.Handled Then
                    Exit Sub
                End If
            Case &H302 'WM_PASTE
                ' The native limit is off under a byte limit, so only the converted text elements
                ' that still fit are pasted.
                If mintMaxByteLenth > 0 AndAlso Clipboard.ContainsText() Then
                    Dim Info As TextElementEnumerator = StringInfo.GetTextElementEnumerator( _
                        StrConv(Clipboard.GetText(), CType(menmChangeCharaSize, VbStrConv), 0))
                    ' Free bytes count the selection as released because the paste replaces it.
                    ' Example: limit 10, text 6 bytes, selection 2 bytes gives 6 free; clipboard
                    ' "ABCあい" pastes "ABCあ" (5 bytes), since adding い would make 7.
                    Dim lngFree As Long = mintMaxByteLenth - mfGetByteCount(MyBase.Text) + mfGetByteCount(MyBase.SelectedText)
                    Dim strPaste As String = ""
                    ' Stops at the first element that does not fit, so later, smaller elements are
                    ' not pasted either.
                    Do While Info.MoveNext AndAlso mfGetByteCount(strPaste & Info.Current) <= lngFree
                        strPaste &= Info.Current
                    Loop
                    ' Replaces the selection with the trimmed, already width-converted text; the
                    ' rejection checks in OnChar are not applied here.
                    MyBase.SelectedText = strPaste
                    Exit Sub
                End If
        End Select

        ' Every message not consumed above, including pastes with no byte limit, gets the normal
        ' TextBox handling.
        MyBase.WndProc(m)
    End Sub

    ''' <summary>特殊キーの挙動オーバーライド</summary>
    ''' <returns>個別の処理を行う場合ｔｒｕｅ</returns>
    ''' <remarks>Ctrl+Aで全選択、EnterをenterModeによって挙動変える、Backspaceでサロゲート文字を一文字分削除</remarks>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Dim blnResult As Boolean   '処理結果
        Dim intIndex As Integer = -1       'カーソル
        Dim blnResultSur As Boolean     '判定結果
        Dim intCurIndex As Integer      'カーソル位置
        Dim strText As String           '文字列
        Dim strTargetCheck As String    '判定対象文字

        ' Returning True marks the key as consumed; keys that leave blnResult False without
        ' calling the base continue to normal handling.
        Select Case keyData
            Case Keys.Control Or Keys.A
                ' Handled here so Ctrl+A selects all whatever the base control does with that key.
                Me.SelectAll()
                blnResult = True
            Case Keys.Enter
                Select Case menmMotionPressEnter
                    Case LastTextBox.Motion.InputEnter
                        'そのまま改行
                    Case LastTextBox.Motion.NoMotion
                        ' Enter is swallowed with no effect.
                        blnResult = True
                    Case LastTextBox.Motion.NextFocus
                        ' Moves forward through the top-level control's tab order, including
                        ' nested containers, and wraps at the end.
                        Me.TopLevelControl.SelectNextControl(Me, True, True, True, True)
                        blnResult = True
                End Select
            Case Keys.Control Or Keys.Enter
                intIndex = Me.SelectionStart
                If menmMotionPressEnter = LastTextBox.Motion.NextFocus Then
                    ' With Enter used for navigation, Ctrl+Enter is the way to insert a line
                    ' break; the caret moves past the two inserted characters.
                    MyBase.Text = MyBase.Text.Insert(intIndex, vbCrLf)
                    Me.SelectionStart = intIndex + 2
                    Me.ScrollToCaret()
                    blnResult = True
                Else
                    'そのまま
                End If
            Case Keys.Shift Or Keys.Enter
                If menmMotionPressEnter = LastTextBox.Motion.NextFocus Then
                    ' Same navigation as Enter but backwards, so Shift+Enter returns to the
                    ' previous control.
                    Me.TopLevelControl.SelectNextControl(Me, False, True, True, True)
                    blnResult = True
                Else
                    'そのまま
                End If

            Case Keys.Back
                intCurIndex = Me.SelectionStart
                strText = MyBase.Text
                ' Only a plain caret with no selection and with text before it is handled;
                ' selections use the default Backspace.
                If intCurIndex > 0 AndAlso Me.SelectionLength = 0 Then
                    ' Looks at the single Char just before the caret, which is the low half when
                    ' the caret sits after a pair.
                    strTargetCheck = strText.Substring(intCurIndex - 1, 1)

                    blnResultSur = mfCheckExistChara(strTargetCheck, LastTextBox.CheckCharaType.IsSurrogate)
                    If blnResultSur Then
                        ' Removes both halves at once. Example: "a" followed by a pair is 3 Chars;
                        ' with the caret at 3, indices 1 to 2 are removed and the caret goes to 1.
                        MyBase.Text = MyBase.Text.Remove(intCurIndex - 2, 2)
                        Me.SelectionStart = intCurIndex - 2
                        blnResult = True
                    End If
                End If
            Case Else
                ' All other keys keep the base TextBox behaviour.
                blnResult = MyBase.ProcessCmdKey(msg, keyData)
        End Select

        Return blnResult
    End Function

    ''' <summary>文字のキー制御</summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnChar(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim blnResult As Boolean   '判定結果
        Dim lngResultSize As Long       '半角全角反転後バイト数
        Dim lngCurByte As Long          '現在のバイト数
        Dim lngSelectSize As Long       '選択部分のバイト数
        Dim lngAfterSize As Long        '入力後と仮定したバイト数
        Dim strWork As String           '作業用文字列

        ' One UTF-16 unit, which can be half of a surrogate pair.
        strWork = e.KeyChar.ToString    '初期設定文字列

        '制御文字はスルー ※Ctrl+A以外の処理を入れる場合改変
        If Char.IsControl(e.KeyChar) Then
            ' Control characters such as Backspace and Enter pass through untouched and do not
            ' affect the pair-tracking state.
            Exit Sub
        End If

        'サロゲート文字許可チェック
        If Not Me.PermitSurrogate Then
            ' Rejects a surrogate half outright; both halves hit this check, so mblnSurrogate is
            ' never set for them.
            blnResult = mfCheckExistChara(strWork, LastTextBox.CheckCharaType.IsSurrogate)
            If blnResult Then
                e.Handled = True
                Exit Sub
            End If
        End If

        'SJIS2004許可チェック
        If Not Me.PermitSJIS2004 Then
            ' Rejects a character that does not survive a Shift_JIS round trip.
            blnResult = mfCheckExistChara(strWork, LastTextBox.CheckCharaType.IsSJIS2004)
            If blnResult Then
                e.Handled = True
                Exit Sub
            End If
        End If

        lngCurByte = mfGetByteCount(MyBase.Text)    '現在のバイト数
        ' Width conversion is applied first so the byte count reflects what OnTextChanged will
        ' store.
        strWork = StrConv(strWork, CType(menmChangeCharaSize, VbStrConv), 0) '全角・半角変換
        lngResultSize = mfGetByteCount(strWork) '全角　半角　変換後のバイト数
        lngSelectSize = mfGetByteCount(MyBase.SelectedText) '選択文字列のバイト数
        ' Selected text is replaced by the keystroke, so its bytes are subtracted. Example: 8
        ' bytes, 2 selected, typing "あ" (2) gives 8.
        lngAfterSize = lngCurByte + lngResultSize - lngSelectSize   '入力後の容量…選択Textは消えるから

        ' The first half of a pair decides, and the second half (else branch) copies that
        ' decision, so a pair is accepted or rejected as a whole.
        If Not mblnSurrogate Then
            ' Example: limit 10 with 8 bytes used; a half-width letter (9) passes, but a pair
            ' counted as 4 (12) is rejected.
            If mintMaxByteLenth > 0 AndAlso lngAfterSize > mintMaxByteLenth Then
                e.Handled = True
            End If
            ' A surrogate unit is the case that mfGetByteCount counts as 4 bytes, which marks this
            ' as the first half of a pair.
            If lngResultSize = 4 Then
                mblnSurrogate = True
                mblnOnCharHandle = e.Handled
            End If
        Else
            mblnSurrogate = False
            ' Applies the stored decision to the second half without recounting bytes.
            e.Handled = mblnOnCharHandle
        End If
    End Sub

    ''' <summary>文字列変更時の処理</summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        Dim intIndex As Integer     'カーソル位置退避

        ' Typed, pasted and set text is scanned after it changes, before TextChanged handlers read
        ' the report.
        Me.msGetSpecialChar(MyBase.Text)    '特殊文字チェック
        MyBase.OnTextChanged(e)

        ' Assigning Text below moves the caret, so its position is saved and restored afterwards.
        intIndex = Me.SelectionStart

        If MyBase.TextLength > 0 Then
            If menmChangeCharaSize <> LastTextBox.Change.NoChange Then
                ' Assigning the converted text raises this method again, which rescans the new
                ' text.
                MyBase.Text = StrConv(MyBase.Text, CType(menmChangeCharaSize, VbStrConv), 0) '全角・半角変換
            End If
            ' The saved index is reused as is, even if conversion changed the text length.
            Me.SelectionStart = intIndex
            Me.ScrollToCaret()
        End If
    End Sub

    ''' <summary>フォーカス取得時の処理</summary>
    ''' <param name="e"></param>
    ''' <remarks>ワードラップ無効設定処理呼び出し</remarks>
    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        MyBase.OnEnter(e)

        ' Installs the non-wrapping break procedure while the control has focus.
        Me.msSetNonWordWrap()
    End Sub

    ''' <summary>フォーカスが外れた時の処理</summary>
    ''' <param name="e"></param>
    ''' <remarks>ワードラップ無効解除処理呼び出し</remarks>
    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        MyBase.OnLeave(e)

        ' Restores the previous break procedure when focus leaves.
        Me.msUnSetNonWordWrap()
    End Sub

    ''' <summary>キー押下処理動作</summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Only forwards to the base.
        MyBase.OnKeyDown(e)

    End Sub

    ''' <summary>KeyPress終了間際の動作</summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Reached only for characters OnChar did not reject, because rejected WM_CHAR messages
        ' never reach the base WndProc.
        MyBase.OnKeyPress(e)

    End Sub

    ''' <summary>非活性化時の処理</summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
        MyBase.OnEnabledChanged(e)

        ' With UnEnabledDraw False nothing here changes the look, and earlier alternate drawing
        ' stays as it was.
        If mblnUnEnabledDraw Then
            If Me.Enabled Then
                ' Re-enabling hands drawing back to the native control and restores the remembered
                ' back colour and font.
                Me.SetStyle(ControlStyles.UserPaint, False)
                MyBase.BackColor = mclrBeforeBack
                MyBase.Font = mfntBeforeFont
            Else
                '変更後の値を設定
                mclrForeColor = mclrUnEnabledFore
                ' OnPaint draws the text with these two fields while UserPaint is on.
                mfntFont = mfntUnEnabledFont
                Me.SetStyle(ControlStyles.UserPaint, True)
                ' Only the back colour goes through the base property; text colour and font are
                ' applied by OnPaint.
                MyBase.BackColor = mclrUnEnabledBack
            End If
            Me.Invalidate()
        End If
    End Sub

    ''' <summary>再描画</summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        ' Base painting runs first, then the text is drawn over it.
        MyBase.OnPaint(e)

        Dim bshDraw As New SolidBrush(mclrForeColor)

        ' Draws the full text at a fixed offset with no caret, selection or scrolling; alignment
        ' is not applied.
        e.Graphics.DrawString(MyBase.Text, mfntFont, bshDraw, -1, 1)
        bshDraw.Dispose()
    End Sub

    ''' <summary>フォーカス取得後の処理</summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        Dim blnDefault As Boolean   'デフォルト値にフォーカスを設定された場合の処理

        MyBase.OnGotFocus(e)

        ' Selection happens before any default text is cleared below.
        If mblnSelectOnFocus Then
            Me.SelectAll()
        End If

        ' Text equal to DefaultValue as shown (width converted) is cleared on focus only when it is
        ' a placeholder, so the user starts typing into an empty box.
        blnDefault = Not mblnDefaultValueValid AndAlso MyBase.Text = StrConv(mstrDefaultValue, CType(menmChangeCharaSize, VbStrConv), 0)

        If blnDefault Then
            MyBase.Text = String.Empty
        End If
        ' Leaves default-value drawing for the remembered back colour and font whether or not
        ' default text was cleared.
        If mblnDefaultValueDraw Then
            Me.SetStyle(ControlStyles.UserPaint, False)
            MyBase.BackColor = mclrBeforeBack
            MyBase.Font = mfntBeforeFont
            Me.Invalidate()
        End If
    End Sub

    ''' <summary>フォーカス喪失後の処理</summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        MyBase.OnLostFocus(e)

        ' Needs a non-empty DefaultValue; empty text or text equal to the converted default
        ' qualifies.
        Dim blnDefault As Boolean = mstrDefaultValue.Length > 0 _
AndAlso (MyBase.Text = String.Empty OrElse MyBase.Text = StrConv(mstrDefaultValue, CType(menmChangeCharaSize, VbStrConv), 0))
        If blnDefault Then
            ' Assigns the raw default; OnTextChanged then converts its width and rescans it.
            MyBase.Text = mstrDefaultValue
            If mblnDefaultValueDraw Then
                ' Switches to drawing through OnPaint with the DefaultValue colours and font until
                ' focus returns.
                Me.SetStyle(ControlStyles.UserPaint, True)
                mclrForeColor = mclrDefaultValueFore
                mfntFont = mfntDefaultValueFont
                MyBase.BackColor = mclrDefaultValueBack
                Me.Invalidate()
            End If
        End If
    End Sub

#End Region 'オーバーライドイベント

#Region " Private内部処理 "

    ''' <summary>バイト数計算</summary>
    ''' <param name="strText"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function mfGetByteCount(ByVal strText As String) As Long
        ' Shift_JIS is both the byte-count rule and the test for SJIS2004 characters.
        Dim sjis As Encoding = Encoding.GetEncoding("Shift_JIS")

        ' Walks text elements, so a pair or a base-plus-combining sequence is counted once.
        Dim Info As TextElementEnumerator = StringInfo.GetTextElementEnumerator(strText)
        Dim chrTarget As Char               'チェック対象文字列
        Dim bytStrBuffer() As Byte          'DecodingTypeによる変換後
        Dim strByteDeCode As String         'DecodingTypeなしByte変換文字列
        Dim lngResult As Long               'バイト数

        lngResult = 0

        Do While Info.MoveNext
            ' Takes only the first Char of the element; for a pair that is the high half.
            chrTarget = CChar(Info.Current)

            If Char.IsSurrogate(chrTarget) Then
                ' A pair counts as 4, and so does a lone surrogate half, which OnChar relies on.
                lngResult += 4  'サロゲートペアは4バイト
            Else
                'チェック文字のバイト数を計算
                bytStrBuffer = sjis.GetBytes(chrTarget.ToString)
                'byte型配列を文字列に変換 
                strByteDeCode = sjis.GetString(bytStrBuffer)

                'カウント＆トレイルバイト分の判定
                If Not strByteDeCode = chrTarget.ToString Then
                    ' A Char whose Shift_JIS bytes decode to something else is counted as 2 bytes.
                    ' Example: "Aあ" gives 1 + 2 = 3.
                    lngResult += 2
                Else
                    ' A Char that round-trips counts its encoded length: 1 for ASCII and
                    ' half-width katakana, 2 for double-byte characters.
                    lngResult += bytStrBuffer.Length
                End If
            End If
        Loop

        Return lngResult
    End Function

    ''' <summary>行数取得</summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function mfGetLineCount() As Integer
        ' Returns 0 for empty text without sending a message.
        If MyBase.TextLength = 0 Then
            Return 0
        End If

        Dim intCount As Integer

        Try
            ' The message result is returned as the count.
            intCount = SendMessage(Me.Handle, EM_GETLINECOUNT, 0, 0)

        Catch ex As Exception
            ' -1 tells GetLineCount callers that no count was available.
            intCount = -1

        End Try

        Return intCount
    End Function

    ''' <summary>特殊文字チェック　いずれか存在で</summary>
    ''' <param name="strText">対象文字列</param>
    ''' <returns>文字があればTrue</returns>
    Private Function mfCheckExistChara(ByVal strText As String, ByVal enmCheckCharaType As LastTextBox.CheckCharaType) As Boolean
        Dim sjis As Encoding = Encoding.GetEncoding("Shift_JIS")

        Dim Info As TextElementEnumerator = StringInfo.GetTextElementEnumerator(strText)
        Dim blnSurrogate As Boolean         'サロゲートチェック必要
        Dim blnSJIS2004 As Boolean          'SJIS2004必要
        Dim chrTarget As Char               'チェック対象文字列
        Dim bytStrBuffer() As Byte          'DecodingTypeによる変換後
        Dim strByteDeCode As String         'DecodingTypeなしByte変換文字列
        Dim blnExistSurrogate As Boolean    'サロゲートペアがあればTrue
        Dim blnExistSJIS2004 As Boolean     'SJIS2004文字列があればTrue

        ' IsEither turns on both tests; each of the other modes turns on only its own test.
        blnSurrogate = (enmCheckCharaType = LastTextBox.CheckCharaType.IsEither _
                          Or enmCheckCharaType = LastTextBox.CheckCharaType.IsSurrogate)
        blnSJIS2004 = (enmCheckCharaType = LastTextBox.CheckCharaType.IsEither _
                          Or enmCheckCharaType = LastTextBox.CheckCharaType.IsSJIS2004)

        blnExistSurrogate = False
        blnExistSJIS2004 = False

        Do While Info.MoveNext
            ' Only the first Char of each element is examined, as in mfGetByteCount.
            chrTarget = CChar(Info.Current)

            'サロゲートが必要な場合で「サロゲートペアの場合」判定
            If blnSurrogate AndAlso Char.IsSurrogate(chrTarget) Then
                ' Surrogate elements never get the Shift_JIS test, so in IsSJIS2004 mode a pair
                ' does not count.
                blnExistSurrogate = True
                'SJIS2004が必要な場合で「サロゲートペアではない場合」判定
            ElseIf blnSJIS2004 AndAlso Not Char.IsSurrogate(chrTarget) Then
                'チェック文字のバイト数を計算
                bytStrBuffer = sjis.GetBytes(chrTarget.ToString)
                'byte型配列を文字列に変換 
                strByteDeCode = sjis.GetString(bytStrBuffer)

                'カウント＆トレイルバイト分の判定
                If Not strByteDeCode = chrTarget.ToString Then
                    'SJIS2004は2バイト
                    blnExistSJIS2004 = True
                End If
            End If

            'いずれかのフラグが建ったら抜ける
            If (blnSurrogate AndAlso blnExistSurrogate) _
                  OrElse (blnSJIS2004 AndAlso blnExistSJIS2004) Then
                ' Stops at the first hit, since only presence matters.
                Exit Do
            End If
        Loop

        ' Only flags for the requested kinds can have been set, so IsSurrogate ignores SJIS2004
        ' characters and vice versa.
        If blnExistSurrogate Or blnExistSJIS2004 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>特殊文字情報設定</summary>
    ''' <param name="strText"></param>
    ''' <remarks></remarks>
    Private Sub msGetSpecialChar(ByVal strText As String)
        Dim sjis As Encoding = Encoding.GetEncoding("Shift_JIS")

        ' Scans text elements so that positions are 1-based element indexes, not Char indexes.
        Dim Info As TextElementEnumerator = StringInfo.GetTextElementEnumerator(strText)
        Dim blnResult As Boolean    '特殊文字判定結果
        Dim chrTarget As Char       'チェック対象文字列
        Dim bytStrBuffer() As Byte  'DecodingTypeによる変換後
        Dim strByteDeCode As String 'DecodingTypeなしByte変換文字列
        Dim intCount As Integer     'インデックス計算

        'カウント
        intCount = 0

        '初期化
        mstSurrogate = Nothing
        ' Every scan starts from empty arrays, so the results always describe only the latest
        ' text.
        mintSurrogateChar = 0
        mstSJIS2004 = Nothing
        mintSJIS2004Char = 0
        mstSpecial = Nothing
        mintSpecialChar = 0


        '特殊文字チェック
        Do While Info.MoveNext
            ' Reset per element; set by either branch and used to add the element to the combined
            ' list.
            blnResult = False
            '位置カウント
            intCount += 1

            'チェック文字を1文字ずつ取得
            chrTarget = CChar(Info.Current)

            'サロゲート文字である場合
            If Char.IsSurrogate(chrTarget) Then
                'サロゲート文字情報追加
                ReDim Preserve mstSurrogate(mintSurrogateChar)
                With mstSurrogate(mintSurrogateChar)
                    ' Example: "a", a pair, then a non-round-tripping X gives surrogate position
                    ' 2, SJIS2004 position 3, and combined positions 2 and 3.
                    .Position = intCount
                    .SpecialChar = Info.Current
                End With
                '文字追加
                mintSurrogateChar += 1

                '特殊文字あり
                blnResult = True
            Else
                'チェック文字のバイト数を計算
                bytStrBuffer = sjis.GetBytes(chrTarget.ToString)
                'byte型配列を文字列に変換 
                strByteDeCode = sjis.GetString(bytStrBuffer)

                'カウント＆トレイルバイト分の判定
                If Not strByteDeCode = chrTarget.ToString Then
                    'SJIS2004情報追加
                    ReDim Preserve mstSJIS2004(mintSJIS2004Char)
                    With mstSJIS2004(mintSJIS2004Char)
                        .Position = intCount
                        ' Stores only the first Char, while the surrogate and combined lists store
                        ' the whole element.
                        .SpecialChar = chrTarget
                    End With
                    '文字追加
                    mintSJIS2004Char += 1

                    '特殊文字あり
                    blnResult = True
                End If
            End If

            ' Surrogate and SJIS2004 characters are mutually exclusive here, so each element is
            ' added to the combined list at most once.
            If blnResult Then
                'すべての特殊記号情報追加
                ReDim Preserve mstSpecial(mintSpecialChar)
                With mstSpecial(mintSpecialChar)
                    .Position = intCount
                    .SpecialChar = Info.Current
                End With
                '文字追加
                mintSpecialChar += 1
            End If
        Loop
    End Sub

    ''' <summary>ワードラップ停止</summary>
    ''' <remarks>元のプロシージャ取得 停止プロシージャへ差し替え</remarks>
    Private Sub msSetNonWordWrap()
        ' Does nothing unless NotWordWrap is set.
        If Not mblnNotWordWrap Then
            Exit Sub
        End If

        ' The delegate is stored before the native call so the pointer the control receives stays
        ' valid.
        medCurrProc = AddressOf mfBreakWordWrap

        ' Reads the current procedure first so OnLeave can put it back.
        medPrevProc = SendMessageGet(Me.Handle, EM_GETWORDBREAKPROC, _
                                 IntPtr.Zero, IntPtr.Zero)

        ' From here on the edit control asks mfBreakWordWrap for break positions.
        SendMessageSet(Me.Handle, EM_SETWORDBREAKPROC, IntPtr.Zero, medCurrProc)
    End Sub

    ''' <summary>ワードラップ開始</summary>
    ''' <remarks>ワードラップ停止プロシージャから元のプロシージャへ設定</remarks>
    Private Sub msUnSetNonWordWrap()
        ' With the flag cleared after OnEnter, the earlier procedure is not put back.
        If Not mblnNotWordWrap Then
            Exit Sub
        End If

        ' Hands back the procedure saved in OnEnter.
        SendMessageSet(Me.Handle, EM_SETWORDBREAKPROC, IntPtr.Zero, medPrevProc)
    End Sub

    ''' <summary>ワードラップ停止プロシージャ ワードラップしない</summary>
    ''' <param name="lpch"></param>
    ''' <param name="ichCurrent"></param>
    ''' <param name="cch"></param>
    ''' <param name="code"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function mfBreakWordWrap(ByVal lpch As IntPtr, ByVal ichCurrent As Int32, ByVal cch As Int32, ByVal code As Int32) As Int32
        ' Answers every query, whatever the code, with the index it was given.
        Return ichCurrent
    End Function

#End Region 'Private内部処理

#End Region 'メソッド

End Class
