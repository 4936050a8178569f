/*
 * Runs a nine-dot pattern lock on a canvas. Dragging with the left button records each newly
 * touched dot once and redraws the route as connecting lines, rings and a line to the pointer.
 * Once nine dots are recorded, their index digits are DES-encrypted and compared with the string
 * from SetOKRootStr; a match turns the route green and enables OK, which shows the window from
 * SetPassedWindow and closes this dialog. Window_Loaded must fill DOTARRAY before any mouse
 * handler runs, since every hit test and redraw indexes it.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;
using System.Security.Cryptography;
using System.Windows.Input;
using System.Text;
using System.IO;

namespace TestWindow
{
    /// <summary>
    /// SecurityDrawLine.xaml の相互作用ロジック
    /// </summary>
    public partial class SecurityDrawLine : System.Windows.Window
    {
        /*********************
           メンバ
        *********************/
        int FLG_PASSPOINTNUM = 0;
        /// <summary>
        /// Holds touched dot indices 0–8 in touch order, and only the first FLG_PASSPOINTNUM
        /// entries are meaningful. Each index is stored at most once, so the count never exceeds
        /// nine and writes stay inside the array.
        /// </summary>
        int[] PassPointArray = new int[9];
        /// <summary>
        /// Holds the Base64 ciphertext of the correct route. Check_OKRoot compares against it by
        /// exact string equality, so it must come from the same StrEncrypt, for example via
        /// GetOKRootStr.
        /// </summary>
        string OKRootStr;
        /// <summary>
        /// Must be set before OK is pressed, because B_OK_Click calls Show on it without a check.
        /// </summary>
        Window PassedWindow;

        /// <summary>
        /// Indexed by dot number for hit tests and recolouring. Window_Loaded fills entries 0–8,
        /// and only those are read.
        /// </summary>
        System.Windows.Shapes.Ellipse[] DOTARRAY = new Ellipse[10];

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public SecurityDrawLine()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Windowオブジェクトコンストラクト時のイベント
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            //円コントローラを配列に格納
            DOTARRAY[0] = DOT1;
            // Each DOTn lands at index n−1, and that index is the digit it contributes to the
            // route. Reordering these assignments therefore changes which trace matches OKRootStr.
            DOTARRAY[1] = DOT2;
            DOTARRAY[2] = DOT3;
            DOTARRAY[3] = DOT4;
            DOTARRAY[4] = DOT5;
            DOTARRAY[5] = DOT6;
            DOTARRAY[6] = DOT7;
            DOTARRAY[7] = DOT8;
            DOTARRAY[8] = DOT9;

            //[OK]の初期化。ここでは押せないように。//
            B_OK.IsEnabled = false;
        }

        /// <summary>
        /// 引数Windowインスタンスの取り込み
        /// </summary>
        public void SetPassedWindow(Window dstwin)
        {
            PassedWindow = dstwin;
        }

        /// <summary>
        /// SECURITYキーの設定
        /// </summary>
        public void SetOKRootStr(string Str)
        {
            OKRootStr = Str;
        }

        /// <summary>
        /// [OK]ボタンを押された時の操作
        /// </summary>
        private void B_OK_Click(object sender, RoutedEventArgs e)
        {
            //**「NextWindow」を開く**//
            PassedWindow.Show();
            // Show is called before Close, so the passed window stays open on its own, and the
            // caller's ShowDialog returns once this dialog closes.
            Close();
        }

        /// <summary>
        /// [CANCEL]ボタンを押された時の操作
        /// </summary>
        private void B_CANCEL_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /*** キャンバスのイベント ***/
        //マウスの左押下
        private void CV_MAIN_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            //初期化
            ResetDotStatus(1);

            //スタート位置が点になければ処理しない//
            Point P = e.GetPosition((Canvas)sender);
            // The forced reset above discards even a complete route, so every press starts a new
            // trace. When the press misses every dot, RET is -1, the route stays empty, and the
            // redraw below only clears the canvas.
            int RET = DotTouchCheck(P.X, P.Y);
            Check_PassPoint(RET);

            //描画処理
            Draw_PassPoint(P.X, P.Y, new SolidColorBrush(Color.FromRgb(0x00, 0x18, 0xF0)));
        }

        //マウス移動
        private void CV_MAIN_MouseMove(object sender, MouseEventArgs e)
        {
            // Moving without the left button resets the route unless nine dots were recorded. A
            // finished pattern and an enabled OK button therefore survive until the next press.
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                Brush RetBru;

                Point P = e.GetPosition((Canvas)sender);
                int RET = DotTouchCheck(P.X, P.Y);
                Check_PassPoint(RET);

                // With fewer than nine dots the trace is still in progress and is drawn blue. At
                // nine, the route is checked on every move: green with OK enabled on a match, red
                // otherwise.
                if (FLG_PASSPOINTNUM < 9)
                { 
                    RetBru = new SolidColorBrush(Color.FromRgb(0x00, 0x18, 0xF0));
                }
                else
                {
                    if (Check_OKRoot())
                    {
                        RetBru = new SolidColorBrush(Color.FromRgb(0x18, 0xF0, 0x00));
                        // Nothing in this handler disables OK again; only ResetDotStatus does, and
                        // only when it actually resets.
                        B_OK.IsEnabled = true;
                    }
                    else
                    { 
                        RetBru = new SolidColorBrush(Color.FromRgb(0xF0, 0x18, 0x00));
                    }
                }
                Draw_PassPoint(P.X, P.Y, RetBru);
            }
            else
            {
                //初期化
                ResetDotStatus(0);
            }
        }

        //マウスの左クリック解除
        private void CV_MAIN_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            //初期化
            ResetDotStatus(0);
        }

        //点コントロールに触れているか確認//
        private int DotTouchCheck(double x, double y)
        {
            // The hit box is a square whose side is DOT1's Width, used for both axes, with each
            // dot's Margin as its top-left corner. For example, a dot at Margin (40,40) with Width
            // 32 is hit for 40 ≤ x ≤ 72 and 40 ≤ y ≤ 72.
            double DotWd = DOTARRAY[0].Width;
            int RET = -1;

            for (int i = 0; i < 9; i++)
            {
                if (x >= DOTARRAY[i].Margin.Left)
                {
                    if (x <= (DOTARRAY[i].Margin.Left + DotWd))
                    {
                        if (y >= DOTARRAY[i].Margin.Top)
                        {
                            if (y <= (DOTARRAY[i].Margin.Top + DotWd))
                            {
                                // Edges are inclusive, and if boxes overlap the lowest dot index
                                // wins.
                                RET = i;
                                return RET;
                            }
                        }
                    }
                }
            }
            return RET;
        }

        /*** 通過点チェック ***/
        private void Check_PassPoint(int target)
        {
            // A value of -1 means the pointer is over no dot and changes nothing, so crossing
            // empty space between dots keeps the route.
            if (target == -1)
            {   //何もなし
            }
            else if (FLG_PASSPOINTNUM == 0)
            {
                //初回なのでどの円にも触れていない。なので、上がってくる触れた番目をポイントにつっこむだけ。//
                PassPointArray[0] = target;
                FLG_PASSPOINTNUM = 1;
            }
            else
            {
                //経過ポイント
                /*** チェック項目 ***/
                bool FLG_PASSED = false;

                // A dot already in the route is ignored, so repeated move events over one dot add
                // nothing. For example, touches 4, 1, 4, 2 record the route 4, 1, 2.
                for (int i = 0; i < FLG_PASSPOINTNUM; i++)
                {
                    //配列にためているもの全てをチェックして、存在するものと一致するか確認。////
                    if (target == PassPointArray[i])
                    {
                        //一致していたらフラグを立てる。
                        FLG_PASSED = true;
                    }
                }
                if (FLG_PASSED == false)
                {
                    //一致しなかったら配列に格納。ポイント数を増やして、描画ルーチンへ。
                    PassPointArray[FLG_PASSPOINTNUM] = target;
                    FLG_PASSPOINTNUM++;
                }
            }
        }

        /*** 通過点描画 ***/
        private void Draw_PassPoint(double x, double y, Brush bru)
        {
            // With no recorded dot, only the overlay is cleared; the dots keep the fill that
            // ResetDotStatus gave them.
            if (FLG_PASSPOINTNUM == 0)
            {
                CV_MAIN.Children.Clear();
            }
            else
            {
                //デバッグ情報の更新
                //枚数と、　どの点を通ってきたかのデバッグ情報を描く。
                string MSG = "通過[" + FLG_PASSPOINTNUM.ToString("D") + "点]：";
                for (int i = 0; i < FLG_PASSPOINTNUM; i++)
                {
                    MSG = MSG + PassPointArray[i].ToString("D") + "→";
                    // Every recorded dot is refilled with the current brush, so the whole route
                    // turns green or red together.
                    DOTARRAY[PassPointArray[i]].Fill = bru;
                }
                // For route 4, 1, 2 the label reads 通過[3点]：4→1→2→, including a trailing arrow.
                L_DEBUG.Content = MSG;

                //補正値を求める
                double HalfDotWd = DOTARRAY[0].Width / 2;

                //キャンバスの初期化
                CV_MAIN.Children.Clear();

                //接続線の描画
                for (int i = 0; i < (FLG_PASSPOINTNUM - 1); i++)
                {
                    // CV_MAIN was just emptied, so each call rebuilds the whole overlay. Segment i
                    // joins the centres of route entries i and i+1, each centre being the dot's
                    // Margin plus half its width, which gives count−1 lines.
                    Line MyLine = new Line();

                    MyLine.StrokeThickness = 10;
                    MyLine.Stroke = bru;
                    MyLine.X1 = (DOTARRAY[PassPointArray[i]].Margin.Left + HalfDotWd);
                    MyLine.Y1 = (DOTARRAY[PassPointArray[i]].Margin.Top + HalfDotWd);
                    MyLine.X2 = (DOTARRAY[PassPointArray[i + 1]].Margin.Left + HalfDotWd);
                    MyLine.Y2 = (DOTARRAY[PassPointArray[i + 1]].Margin.Top + HalfDotWd);
                    CV_MAIN.Children.Add(MyLine);
                }

                //○付の通過円の描画//
                for (int i = 0; i < FLG_PASSPOINTNUM; i++)
                {
                    //円オブジェクトのstrokeの色変更//
                    Ellipse MyEllipse = new Ellipse();

                    // Each ring is 64 wide and shifted 16 up and left of its dot's corner. That
                    // centres it on a 32-wide dot, since (64 − 32) / 2 = 16.
                    MyEllipse.StrokeThickness = 2;
                    MyEllipse.Stroke = bru;
                    MyEllipse.Width = 64;
                    MyEllipse.Height = 64;

                    //位置調整//
                    MyEllipse.Margin = new Thickness(DOTARRAY[PassPointArray[i]].Margin.Left - 16, DOTARRAY[PassPointArray[i]].Margin.Top - 16, 0, 0);
                    CV_MAIN.Children.Add(MyEllipse);
                }

                //「追従型ライン」の描画//
                if (FLG_PASSPOINTNUM < 9)
                {
                    // The line from the last recorded dot's centre to the pointer is drawn only
                    // while the route is incomplete. At nine dots the route ends at its last dot.
                    Line MyLine = new Line();

                    MyLine.StrokeThickness = 10;
                    MyLine.Stroke = bru;
                    MyLine.X1 = (DOTARRAY[PassPointArray[FLG_PASSPOINTNUM - 1]].Margin.Left + HalfDotWd);
                    MyLine.Y1 = (DOTARRAY[PassPointArray[FLG_PASSPOINTNUM - 1]].Margin.Top + HalfDotWd);
                    MyLine.X2 = x;
                    MyLine.Y2 = y;
                    CV_MAIN.Children.Add(MyLine);
                }
            }
        }

        //9点通過していない場合、または強制時の画像の初期化
        private void ResetDotStatus(int init)
        {
            //通過回数が9でない、または強制初期化なら初期化処理//
            if ((FLG_PASSPOINTNUM != 9) || (init != 0))
            {
                //初期化
                FLG_PASSPOINTNUM = 0;
                // This runs when the route is incomplete or init is non-zero. The button-down
                // handler passes 1 to always start over, while the move and release handlers pass
                // 0, which keeps a complete route.
                B_OK.IsEnabled = false;

                //9点の色を変える//
                for (int i = 0; i < 9; i++) DOTARRAY[i].Fill = new SolidColorBrush(Color.FromRgb(0x80, 0x80, 0x80));
                // Returns the dots to grey and removes every overlay shape.
                CV_MAIN.Children.Clear();
            }
        }

        /*** セキュリティの確認 ***/
        private bool Check_OKRoot()
        {
            // Reads all nine route entries, so the result means something only at a count of nine,
            // which is the only case in which the move handler calls it.
            bool RetBool = false;
            string RootStr = "";
            string EncRootStr;

            //9点通過することを前提に。
            for (int i = 0; i < 9; i++)
            {
                //9点を一桁ずつ並べていく。
                RootStr = RootStr + PassPointArray[i].ToString();
            }

            //暗号化する。
            EncRootStr = StrEncrypt(RootStr);

            // A fixed key and IV make equal input encrypt to equal output, so the string
            // comparison matches routes. For example, the route 2,1,0,3,6,7,8,5,4 concatenates to
            // the digits MainWindow encrypted.
            if (OKRootStr == EncRootStr)
            {
                RetBool = true;
            }
            return RetBool;
        }

        /******************************

            簡易暗号化

        ******************************/
        private string StrEncrypt(string SrcStr)
        {
            // DES-encrypts the UTF-8 bytes of SrcStr with a fixed 8-byte key and IV and returns
            // Base64. With the provider's default CBC mode and PKCS7 padding, a 9-digit route (9
            // bytes) pads to 16 bytes, which becomes 24 Base64 characters.
            try
            {
                //変数宣言 ----------
                string outStr = "";   //暗号化した文字列を格納する変数
                                      //暗号化に使用するキー（６４ｂｉｔ）
                string _key = "12345678";
                //初期化ベクター（６４ｂｉｔ）
                string _iv = "87654321";
                //初期化ベクターをバイト配列化
                byte[] _ivByte = System.Text.Encoding.UTF8.GetBytes(_iv);
                //キーをバイト配列化
                byte[] _keyByte = System.Text.Encoding.UTF8.GetBytes(_key);
                //変数宣言おわり -----

                MemoryStream msEncrypt = null;
                CryptoStream csEncrypt = null;

                byte[] strBytes = System.Text.Encoding.UTF8.GetBytes(SrcStr);
                //DESCryptoServiceProviderオブジェクトの作成
                using (DESCryptoServiceProvider des = new DESCryptoServiceProvider())
                {
                    msEncrypt = new MemoryStream();

                    csEncrypt = new CryptoStream(msEncrypt,
                        des.CreateEncryptor(_keyByte, _ivByte),
                        CryptoStreamMode.Write);
                    //CryptoStreamに暗号化する値をバイト型配列を書き込む
                    csEncrypt.Write(strBytes, 0, strBytes.Length);
                    // This writes the padded final block, so msEncrypt must be read only after
                    // this call.
                    csEncrypt.FlushFinalBlock();
                    // 暗号化された文字列をBase64の文字列に変換
                    outStr = Convert.ToBase64String(msEncrypt.ToArray());

                }
                //暗号化された文字列を返します
                return outStr;
            }
            catch (Exception ex)
            {
                // Rethrows as a new Exception that carries the caught message and inner exception.
                throw new Exception(ex.Message, ex.InnerException);
            }
        }

        //テスト用関数
        public string GetOKRootStr(string SrcStr)
        {
            // Lets a caller turn a digit route into the string SetOKRootStr expects, which is how
            // MainWindow uses it.
            return StrEncrypt(SrcStr);
        }
    }
}
