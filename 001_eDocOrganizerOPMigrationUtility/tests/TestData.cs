/*
 * Supplies what the tests make at run time: a fresh server configuration with one account,
 * generated PNG and PDF files, and a backup folder written in the backup program's XML.
 * RunMigration drives the view model's command and pumps its posted callbacks on the test thread
 * through QueueContext. LicenceMessage runs a background watcher that closes the imaging library's
 * message boxes. Configuration and ServiceReference are process-wide, so each test calls NewServer
 * first, and parallel runs are turned off.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Text;
using System.Threading;
using System.Linq;
using System.Windows.Forms;
using EDoc.Organizer;
using eDoc.Organizer.OP.Common;
using eDoc.Organizer.OP.Migration.Utility.ViewModel;
using Xunit;

// The document server stand-in and ServiceReference are process-wide: tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace eDoc.Organizer.OP.Migration.Utility.Tests
{
    /// <summary>Data the tests make at run time: a fresh server store, images, a PDF, a backup.</summary>
    internal static class TestData
    {
        /// <summary>
        /// Set once the pack scheme and resource assembly are in place, so later calls return at
        /// once.
        /// </summary>
        private static bool wpfReady;

        /// <summary>
        /// The static constructor runs before any TestData member is used, so the watcher is up
        /// before the first imaging call.
        /// </summary>
        static TestData()
        {
            LicenceMessage.AnswerWhenShown();
        }

        /// <summary>As the WPF program does at start: pack:// URIs and the program's own resources.</summary>
        public static void UseProgramResources()
        {
            if (wpfReady) return;
            GC.KeepAlive(System.IO.Packaging.PackUriHelper.UriSchemePack);
            System.Windows.Application.ResourceAssembly = typeof(Helpers).Assembly;
            wpfReady = true;
        }

        public static string NewDirectory()
        {
            // A new GUID folder under the temp path for each call, so tests never share files.
            string dir = Path.Combine(Path.GetTempPath(), "edoc-tests", Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>An empty server store with one account, alice/secret.</summary>
        public static void NewServer()
        {
            var config = eDocOrganizerConfiguration.Instance;
            config.DataDirectoryPath = NewDirectory();
            // Reset so that a document directory from an earlier test does not carry over.
            config.DocumentDirectoryPath = null;
            config.Users.Clear();
            config.Users["alice"] = "secret";
            ServiceReference.Address = "http://localhost:5610";
        }

        public static void LogIn()
        {
            ServiceReference.UserName = "alice";
            ServiceReference.Password = "secret";
            // The assertion stops the test at once if the account set up by NewServer is refused.
            Assert.True(ServiceReference.Login());
        }

        public static void WritePng(string path, int width, int height)
        {
            using (var bmp = new Bitmap(width, height, PixelFormat.Format24bppRgb))
            {
                // A solid fill gives the image real pixels, so the thumbnail and byte checks have
                // content to compare.
                using (var g = Graphics.FromImage(bmp))
                    g.Clear(Color.SteelBlue);
                bmp.Save(path, ImageFormat.Png);
            }
        }

        /// <summary>A one-page PDF (612 x 792 points, turned by rotate degrees) with a blue rectangle
        /// from (100, 100) to (300, 400).</summary>
        public static void WritePdf(string path, int rotate = 0)
        {
            // In PDF operators: fill colour blue (0 0 1 rg), a rectangle at x 100, y 100 with
            // width 200 and height 300 (re), then fill (f).
            string content = "0 0 1 rg 100 100 200 300 re f";
            string[] objects =
            {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Rotate " + rotate + " /Contents 4 0 R /Resources << >> >>",
                "<< /Length " + content.Length + " >>\nstream\n" + content + "\nendstream",
            };
            var pdf = new StringBuilder("%PDF-1.4\n");
            var offsets = new int[objects.Length];
            for (int i = 0; i < objects.Length; i++)
            {
                // ASCII text has one byte per character, so StringBuilder length equals each
                // object's byte offset in the file.
                offsets[i] = pdf.Length;
                pdf.Append(i + 1).Append(" 0 obj\n").Append(objects[i]).Append("\nendobj\n");
            }
            int xref = pdf.Length;
            // The cross-reference table lists N+1 entries from object 0, which is the free-list
            // head; here that is 0 to 4.
            pdf.Append("xref\n0 ").Append(objects.Length + 1).Append("\n0000000000 65535 f \n");
            foreach (int offset in offsets)
                pdf.Append(offset.ToString("D10")).Append(" 00000 n \n");
            // The trailer's Size is 5, matching the entry count, Root names the catalog object 1,
            // and startxref points at the xref keyword.
            pdf.Append("trailer\n<< /Size ").Append(objects.Length + 1).Append(" /Root 1 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");
            File.WriteAllBytes(path, Encoding.ASCII.GetBytes(pdf.ToString()));
        }

        public static Size ImageSize(byte[] data)
        {
            using (var ms = new MemoryStream(data))
            using (var img = Image.FromStream(ms))
                return img.Size;
        }

        public static bool IsJpeg(byte[] data)
        {
            // A JPEG starts with the marker bytes FF D8; anything shorter than three bytes counts
            // as not a JPEG.
            return data != null && data.Length > 2 && data[0] == 0xFF && data[1] == 0xD8;
        }

        public static byte[] ProgramImage(string name)
        {
            UseProgramResources();
            // Reads the same resource the program embeds, so a fallback thumbnail can be compared
            // byte for byte.
            using (var s = System.Windows.Application.GetResourceStream(new Uri("pack://application:,,,/Images/" + name)).Stream)
            using (var ms = new MemoryStream())
            {
                s.CopyTo(ms);
                return ms.ToArray();
            }
        }

        /// <summary>
        /// Runs the migration as the window's Start button does and waits for the worker to finish;
        /// returns the last progress text. Like the window's dispatcher, one thread takes the worker's
        /// progress and completion calls in the order they were posted.
        /// </summary>
        public static string RunMigration(string backupFile, string userName, string password)
        {
            UseProgramResources();
            // The previous context is restored in finally, so later tests on this thread do not
            // keep the queue.
            var previous = SynchronizationContext.Current;
            var dispatcher = new QueueContext();
            // With the queue installed, callbacks the view model posts wait until RunUntil runs
            // them on this thread.
            SynchronizationContext.SetSynchronizationContext(dispatcher);
            try
            {
                var vm = new MainViewModel { UserName = userName, Password = password, BackupFile = backupFile };
                bool finished = false;
                vm.PropertyChanged += (s, e) =>
                {
                    // Completion is detected from the final progress text, success or failure; any
                    // other text keeps the loop waiting.
                    if (e.PropertyName == "ProgressText" && (vm.ProgressText == "Migration Completed Successfully." || vm.ProgressText.StartsWith("Migration unsuccessful.")))
                        finished = true;
                };
                Assert.True(vm.StartMigrationCommand.CanExecute(null));
                vm.StartMigrationCommand.Execute(null);
                // Two minutes allows for retries and image work; when it runs out, the assertion
                // fails the test instead of hanging it.
                Assert.True(dispatcher.RunUntil(() => finished, TimeSpan.FromMinutes(2)), "migration did not finish");
                return vm.ProgressText;
            }
            finally
            {
                SynchronizationContext.SetSynchronizationContext(previous);
            }
        }

        /// <summary>
        /// Only Post is overridden. Send keeps the base behaviour and runs the callback at once on
        /// the calling thread.
        /// </summary>
        private sealed class QueueContext : SynchronizationContext
        {
            private readonly BlockingCollection<KeyValuePair<SendOrPostCallback, object>> queue = new BlockingCollection<KeyValuePair<SendOrPostCallback, object>>();

            public override void Post(SendOrPostCallback d, object state)
            {
                queue.Add(new KeyValuePair<SendOrPostCallback, object>(d, state));
            }

            public bool RunUntil(Func<bool> done, TimeSpan timeout)
            {
                DateTime end = DateTime.UtcNow + timeout;
                while (!done())
                {
                    if (DateTime.UtcNow > end)
                        return false;
                    KeyValuePair<SendOrPostCallback, object> item;
                    // The 100 ms timeout lets the loop recheck done and the deadline even when
                    // nothing is posted. A posted completion runs here, raises PropertyChanged and
                    // sets finished, so the next check exits.
                    if (queue.TryTake(out item, 100))
                        item.Key(item.Value);
                }
                return true;
            }
        }
    }

    /// <summary>
    /// With no licence key the imaging library's core checks show their message and go on. Under
    /// Mono (Xvfb) the message is a WinForms form; nobody sits at this screen, so a watcher answers
    /// it as a user would (OK). The checks themselves run unchanged.
    /// </summary>
    internal static class LicenceMessage
    {
        /// <summary>
        /// One watcher serves the whole process; the check below stops a second thread from
        /// starting.
        /// </summary>
        private static Thread watcher;

        public static void AnswerWhenShown()
        {
            if (watcher != null) return;
            watcher = new Thread(() =>
            {
                while (true)
                {
                    try
                    {
                        // The list is copied first, because closing a form changes OpenForms while
                        // it is enumerated.
                        foreach (Form form in System.Windows.Forms.Application.OpenForms.Cast<Form>().ToList())
                        {
                            // Only message boxes whose window handle exists are closed. Close runs
                            // through BeginInvoke on the form's own thread, since a form may only
                            // be touched there.
                            if (form.GetType().FullName.StartsWith("System.Windows.Forms.MessageBox") && form.IsHandleCreated)
                                form.BeginInvoke(new Action(form.Close));
                        }
                    }
                    catch (Exception)
                    {
                        // The form went away meanwhile; look again.
                    }
                    // The watcher checks every 50 ms, so a message waits at most about that long
                    // before it is answered.
                    Thread.Sleep(50);
                }
            }) { IsBackground = true, Name = "licence message watcher" };
            watcher.Start();
        }
    }

    /// <summary>Writes a backup folder: backup.xml in the element names the backup program uses, and Documents/.</summary>
    internal sealed class Backup
    {
        /// <summary>
        /// Elements are appended in call order and wrapped in the root element only when Save
        /// writes the file.
        /// </summary>
        private readonly StringBuilder xml = new StringBuilder();

        public Backup()
        {
            Directory = TestData.NewDirectory();
            DocumentsDirectory = Path.Combine(Directory, "Documents");
            System.IO.Directory.CreateDirectory(DocumentsDirectory);
        }

        public string Directory { get; }
        public string DocumentsDirectory { get; }
        public string File { get { return Path.Combine(Directory, "backup.xml"); } }

        public Guid LabelGroup(string name)
        {
            Guid id = Guid.NewGuid();
            // The element names are LabelGroups, Labels, Documents and DocumentLabels, as the
            // backup program writes them.
            xml.Append("<LabelGroups><ID>").Append(id).Append("</ID><Name>").Append(name).Append("</Name></LabelGroups>\n");
            return id;
        }

        public Guid Label(Guid group, string keyword, string color, int? sortOrder, bool autoApply, string autoApplyWords)
        {
            Guid id = Guid.NewGuid();
            xml.Append("<Labels><ID>").Append(id).Append("</ID><Color>").Append(color).Append("</Color><Keyword>").Append(keyword)
               .Append("</Keyword><LabelGroupID>").Append(group).Append("</LabelGroupID>");
            // Leaving the element out makes the value missing in the backup, which is how the
            // tests express a null field.
            if (sortOrder.HasValue) xml.Append("<SortOrder>").Append(sortOrder.Value).Append("</SortOrder>");
            xml.Append("<AutoApply>").Append(autoApply ? "true" : "false").Append("</AutoApply>");
            if (autoApplyWords != null) xml.Append("<AutoApplyWords>").Append(autoApplyWords).Append("</AutoApplyWords>");
            xml.Append("</Labels>\n");
            return id;
        }

        public Guid Document(string fileName, DateTime imported, string name, string comments)
        {
            Guid id = Guid.NewGuid();
            xml.Append("<Documents><ID>").Append(id).Append("</ID><FileName>").Append(fileName).Append("</FileName><DateImported>")
               .Append(imported.ToString("s")).Append("</DateImported>");
            if (comments != null) xml.Append("<Comments>").Append(comments).Append("</Comments>");
            if (name != null) xml.Append("<Name>").Append(name).Append("</Name>");
            xml.Append("</Documents>\n");
            return id;
        }

        public void Link(Guid document, Guid label)
        {
            xml.Append("<DocumentLabels><DocumentID>").Append(document).Append("</DocumentID><LabelID>").Append(label).Append("</LabelID></DocumentLabels>\n");
        }

        public string Save()
        {
            // Save writes the whole file again on each call and returns its path for RunMigration.
            System.IO.File.WriteAllText(File, "<?xml version=\"1.0\" standalone=\"yes\"?>\n<Backup>\n" + xml + "</Backup>\n");
            return File;
        }
    }
}
