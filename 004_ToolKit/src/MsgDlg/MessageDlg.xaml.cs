using System.Windows;

namespace ToolKit.MsgDlg {
    /// <summary>
    /// Interaction logic for MessageDlg.xaml
    /// </summary>
    public partial class MessageDlg : Window {
        public MessageDlg() {
            InitializeComponent();
        }

        private void okButton_Click(object sender, RoutedEventArgs e) {
            Close();
        } // button click event
    } // public partial class MessageDlg : Window
} // namespace ToolKit.MsgDlg
