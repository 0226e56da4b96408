// Stand-in for WPF's PresentationFramework under Mono (no WPF there): only the members a program reaches without a window.
// Application.GetResourceStream reads the "<assembly>.g.resources" that the WPF build embeds for <Resource> items;
// MessageBox.Show has no one to ask, so it writes the message to standard error and answers with the default button.
using System.Collections;
using System.IO;
using System.Reflection;
using System.Resources;
using System.Windows.Resources;

namespace System.Windows
{
    public enum MessageBoxButton { OK = 0, OKCancel = 1, YesNoCancel = 3, YesNo = 4 }

    public enum MessageBoxImage { None = 0, Hand = 16, Stop = 16, Error = 16, Question = 32, Exclamation = 48, Warning = 48, Asterisk = 64, Information = 64 }

    public enum MessageBoxResult { None = 0, OK = 1, Cancel = 2, Yes = 6, No = 7 }

    public static class MessageBox
    {
        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon)
        {
            Console.Error.WriteLine("[" + icon + "] " + caption + ": " + messageBoxText);
            return button == MessageBoxButton.OK || button == MessageBoxButton.OKCancel ? MessageBoxResult.OK : MessageBoxResult.Yes;
        }
    }

    public class Application
    {
        private static Assembly resourceAssembly;

        static Application()
        {
            // As in WPF, using Application registers the pack:// scheme (WindowsBase's PackUriHelper does it).
            GC.KeepAlive(System.IO.Packaging.PackUriHelper.UriSchemePack);
        }

        public static Assembly ResourceAssembly
        {
            get { return resourceAssembly ?? Assembly.GetEntryAssembly(); }
            set { resourceAssembly = value; }
        }

        /// <summary>
        /// Finds a resource given as pack://application:,,,/path or /path.
        /// </summary>
        public static StreamResourceInfo GetResourceStream(Uri uriResource)
        {
            if (uriResource == null)
                throw new ArgumentNullException(nameof(uriResource));
            string path = Uri.UnescapeDataString(uriResource.IsAbsoluteUri ? uriResource.AbsolutePath : uriResource.OriginalString).TrimStart('/');
            Assembly assembly = ResourceAssembly;
            if (assembly == null)
                throw new InvalidOperationException("No resource assembly.");
            string key = path.ToLowerInvariant();
            Stream resources = assembly.GetManifestResourceStream(assembly.GetName().Name + ".g.resources");
            if (resources != null)
            {
                using (var reader = new ResourceReader(resources))
                {
                    foreach (DictionaryEntry entry in reader)
                    {
                        if ((string)entry.Key == key)
                            return new StreamResourceInfo((Stream)entry.Value);
                    }
                }
            }
            throw new IOException("Cannot locate resource '" + path + "'.");
        }
    }
}

namespace System.Windows.Resources
{
    public class StreamResourceInfo
    {
        public StreamResourceInfo(Stream stream)
        {
            Stream = stream;
        }

        public Stream Stream { get; }
    }
}
