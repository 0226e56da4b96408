using System.Windows;
using System.Windows.Controls;
using eDoc.Organizer.OP.Migration.Utility.ViewModel;

namespace eDoc.Organizer.OP.Migration.Utility
{
    public partial class MainWindow : Window
    {
        public MainWindow()
        {
            InitializeComponent();
        }

        /// <summary>
        /// PasswordBox.Password can't be bound, so the view model gets it here.
        /// </summary>
        private void OnPasswordChanged(object sender, RoutedEventArgs e)
        {
            ((MainViewModel)DataContext).Password = ((PasswordBox)sender).Password;
        }
    }
}
