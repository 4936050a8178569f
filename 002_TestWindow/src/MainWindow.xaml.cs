/*
 * Drives the main window's two buttons. One closes the window. The other configures the nine-dot
 * pattern dialog with an expected route and a window to reveal, then opens it modally.
 */
using System.Windows;
using System.Windows.Controls;

namespace TestWindow
{
    /// <summary>
    /// MainWindow.xaml の相互作用ロジック
    /// </summary>
    public partial class MainWindow : Window
    {
        public MainWindow()
        {
            InitializeComponent();
        }

        /*--- イベントハンドラ ---*/
        /// <summary>
        /// [EXIT]ボタン押下時のイベント
        /// </summary>
        private void B_EXIT_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }


        /// <summary>
        /// [SECURITYTEST]ボタン押下時のイベント
        /// [SECURITYTEST]を描く→「210367854」とパスワード入力をさせる。
        /// セキュリティワークスペースの起動
        /// </summary>
        private void B_SECURITYTEST_Click(object sender, RoutedEventArgs e)
        {
            SecurityDrawLine WinSDL = new SecurityDrawLine();
            // The digits are dot indices in stroke order. Encrypting them here yields the same
            // string that Check_OKRoot later builds from a traced route, so the two can be
            // compared directly.
            string TEST_STR = WinSDL.GetOKRootStr("210367854");

            WinSDL.SetOKRootStr(TEST_STR);

            NextWindow WinNext = new NextWindow();
            WinSDL.SetPassedWindow(WinNext);

            WinSDL.ShowDialog();
        }

    }
}
