/*
 * Prepares the imaging library through Helpers before the base WPF startup runs.
 */
using System.Windows;

namespace eDoc.Organizer.OP.Migration.Utility
{
    public partial class App : Application
    {
        protected override void OnStartup(StartupEventArgs e)
        {
            Helpers.InitializeGdPictureSdk();
            base.OnStartup(e);
        }
    }
}
