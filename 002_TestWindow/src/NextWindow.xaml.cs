/*
 * A plain window that the pattern dialog shows when its OK button is pressed. Its single button
 * just closes it.
 */
using System.Windows;

namespace TestWindow
{
    /// <summary>
    /// NextWindow.xaml の相互作用ロジック
    /// </summary>
    public partial class NextWindow : Window
    {
        public NextWindow()
        {
            InitializeComponent();
        }

        /*--- イベントハンドラ ---*/
        /// <summary>
        /// [閉じる]ボタン押下時のイベント
        /// </summary>
        private void B_CLOSE_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}
