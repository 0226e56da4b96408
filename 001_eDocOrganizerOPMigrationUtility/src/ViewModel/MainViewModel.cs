using CommonServiceLocator;
using eDoc.Organizer.OP.Common;
using EDoc.Organizer;
using EDoc.Organizer.Entities;
using EDoc.Organizer.IDataAccess;
using EDoc.Organizer.OnPremiseDataAccess;
using System.ComponentModel;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System.Windows;
using System;
using eDoc.Organizer.OP.Migration.Utility;

namespace eDoc.Organizer.OP.Migration.Utility.ViewModel
{
    /// <summary>
    /// Runs the migration on a BackgroundWorker in this order: label groups, labels, documents,
    /// then document-label links.
    /// </summary>
    public class MainViewModel : ViewModelBase
    {
        #region Instance Fields

        private RelayCommand _startMigrationCommand;

        private string _username;
        private string _password;

        private string _backupFile;

        private string _progressText;
        private int _progress;

        #endregion

        public RelayCommand StartMigrationCommand
        {
            get
            {
                return _startMigrationCommand;
            }
        }

        /// <summary>
        /// A single worker. CanStartMigration checks IsBusy so a second run can't start while one
        /// is in progress.
        /// </summary>
        private BackgroundWorker bw = new BackgroundWorker();

        public MainViewModel()
        {
            _startMigrationCommand = new RelayCommand(OnStartMigration, CanStartMigration);
            bw.WorkerReportsProgress = true;
            bw.ProgressChanged += bw_ProgressChanged;
            bw.DoWork += bw_DoWork;
            bw.RunWorkerCompleted += bw_RunWorkerCompleted;
        }

        /// <summary>
        /// Any exception thrown in bw_DoWork arrives here in e.Error.
        /// </summary>
        private void bw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (e.Error == null)
            {
                ProgressText = "Migration Completed Successfully.";
            }
            else
            {
                ProgressText = "Migration unsuccessful. Error: " + e.Error.Message;
                MessageBox.Show("Error: " + e.Error, "Migration Failed", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            // The worker is no longer busy at this point, so re-evaluating the command enables it
            // again.
            Progress = 0;
            _startMigrationCommand.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Runs off the UI thread. Status reaches the UI only through ReportProgress.
        /// </summary>
        private void bw_DoWork(object sender, DoWorkEventArgs e)
        {
            bw.ReportProgress(0, "Logging into eDoc Organizer On-Premise Account...");
            ServiceReference.Address = "http://localhost:5610";
            ServiceReference.UserName = UserName;
            ServiceReference.Password = Password;
            if(ServiceReference.Login() == false)
            {
                throw new Exception("Unable to login");
            }
            bw.ReportProgress(0, "Verifying Backup...");
            string backupDirectory = System.IO.Path.GetDirectoryName(BackupFile);
            string DocumentsDirectory = backupDirectory + System.IO.Path.DirectorySeparatorChar + @"Documents";

            // The ">" suffix matches both opening and closing tags. This renames the backup's
            // element names to the names BackupDataSet reads.
            System.IO.StringReader reader = new System.IO.StringReader(System.IO.File.ReadAllText(BackupFile).Replace("DocumentLabels>", "DocumentTags>")
                .Replace("LabelID>", "TagID>")
                .Replace("LabelGroups>", "Categories>")
                .Replace("Labels>", "Tags>")
                .Replace("LabelGroupID>", "CategoryID>")
                );

            BackupDataSet dataSet = new BackupDataSet();
            dataSet.ReadXml(reader);
            // Every file is checked before anything is inserted, so a corrupt backup aborts before
            // the server is changed.
            foreach (BackupDataSet.DocumentsRow docrow in dataSet.Documents)
            {
                    if (!IsInsideDirectory(DocumentsDirectory, DocumentsDirectory + System.IO.Path.DirectorySeparatorChar + docrow.FileName))
                    {
                        throw new ApplicationException("Backup Corrupt. File: " + docrow.FileName + " is not inside " + DocumentsDirectory + ".");
                    }
                    if (!System.IO.File.Exists(DocumentsDirectory + System.IO.Path.DirectorySeparatorChar + docrow.FileName))
                    {
                        throw new ApplicationException("Backup Corrupt. File: " + DocumentsDirectory + System.IO.Path.DirectorySeparatorChar + docrow.FileName + " not found.");
                    }
            }
            //Assign unique GUIDs
            foreach (BackupDataSet.CategoriesRow cr in dataSet.Categories)
            {
                // The backup's IDs are replaced. Later steps read CategoryID, TagID and DocumentID
                // from child rows, so those must refer to these new IDs.
                cr.ID = Guid.NewGuid();
            }
            foreach (BackupDataSet.TagsRow tr in dataSet.Tags)
            {
                tr.ID = Guid.NewGuid();
            }
            foreach (BackupDataSet.DocumentsRow dr in dataSet.Documents)
            {
                dr.ID = Guid.NewGuid();
            }

            //Label Groups
            bw.ReportProgress(0, "Migrating Label Groups...");
            ILabelGroups labelgroupService = new LabelGroups();
            // Groups are inserted before labels, which point to them through LabelGroupID.
            foreach (BackupDataSet.CategoriesRow row in dataSet.Categories)
            {
                LabelGroup lg = new LabelGroup();
                lg.ID = row.ID;
                lg.Name = row.Name;

                RetryUtility.RetryAction(() =>
                {
                    labelgroupService.Insert(lg);
                }, 5, 5);
            }

            //Labels
            bw.ReportProgress(0, "Migrating Labels...");
            ILabels labelService = new Labels();

            foreach (BackupDataSet.TagsRow row in dataSet.Tags)
            {
                Label label = new Label()
                {
                    ID = row.ID,
                    Color = row.Color,
                    Keyword = row.Keyword,
                    LabelGroupID = row.CategoryID,
                    SortOrder = row.IsSortOrderNull() ? default(int?) : row.SortOrder,
                    AutoApply = row.AutoApply,
                    AutoApplyWords = row.IsAutoApplyWordsNull() ? null : row.AutoApplyWords
                };

                RetryUtility.RetryAction(() =>
                {
                    labelService.Insert(label);
                }, 5, 5);
            }

            //Documents
            bw.ReportProgress(0, "Migrating Documents...");
            int documentCounter = dataSet.Documents.Count;
            int progressCounter = 1;
            IDocuments documentService = new Documents();
            foreach (BackupDataSet.DocumentsRow row in dataSet.Documents)
            {
                Document document = new Document();
                document.ID = row.ID;
                document.EDocID = Helpers.GetEdocIdFromGuid(document.ID);
                string StorageFileName = Helpers.GenerateDocumentStorageName();
                // The stored name keeps the original extension. For example, "report.pdf" becomes
                // a 32-hex-digit name ending in ".pdf".
                StorageFileName = StorageFileName + System.IO.Path.GetExtension(row.FileName);
                string SourceFilePath =  DocumentsDirectory + System.IO.Path.DirectorySeparatorChar + row.FileName;
                if (!IsInsideDirectory(DocumentsDirectory, SourceFilePath))
                {
                    throw new ApplicationException("Backup Corrupt. File: " + row.FileName + " is not inside " + DocumentsDirectory + ".");
                }
                // For example, document 3 of 8 reports 37. Progress is reported before the copy,
                // so 100 shows while the last file is still in progress.
                bw.ReportProgress((int)(((float)(progressCounter) / (float)(documentCounter)) * 100f), "Uploading document " + progressCounter + " of " + documentCounter);
                string DestinationFilePath = System.IO.Path.Combine(eDocOrganizerConfiguration.Instance.DocumentDirectoryPath, StorageFileName);
                // Overwrite is allowed, but the destination name is a new GUID each time.
                System.IO.File.Copy(SourceFilePath, DestinationFilePath, true);
                document.FileName = StorageFileName;
                document.DateImported = row.DateImported;

                if (!row.IsCommentsNull())
                    document.Comments = row.Comments;
                if (!row.IsNameNull())
                    document.Name = row.Name;
                // A ".thumb" file next to the source is used as-is. Otherwise a thumbnail is
                // generated.
                string thumbnailFile = SourceFilePath + ".thumb";
                if(System.IO.File.Exists(thumbnailFile))
                {
                    document.Thumbnail = System.IO.File.ReadAllBytes(thumbnailFile);
                }
                else
                {
                    document.Thumbnail = GetDocumentThumbnail(SourceFilePath);
                }

                RetryUtility.RetryAction(() =>
                {
                    documentService.Insert(document);
                }, 5, 5);
                progressCounter++;
            }

            bw.ReportProgress(0, "Migrating Document Labels...");
            progressCounter = 1;
            // With zero links the loop never runs, so the division below never sees a zero count.
            int NumberOfDocumentLabels = dataSet.DocumentTags.Count;
            foreach (BackupDataSet.DocumentTagsRow documentTag in dataSet.DocumentTags)
            {
                bw.ReportProgress((int)(((float)(progressCounter) / (float)(NumberOfDocumentLabels)) * 100f), "Migrating Document Labels...");
                RetryUtility.RetryAction(() =>
                {
                    documentService.AddLabel(documentTag.DocumentID, documentTag.TagID);
                }, 5, 5);
                progressCounter++;
            }
            bw.ReportProgress(100, "Migration Complete...");
        }

        /// <summary>
        /// Compares full paths. A trailing separator is appended so "C:\Docs2\x" does not count as
        /// inside "C:\Docs". The comparison ignores case.
        /// </summary>
        private static bool IsInsideDirectory(string directory, string filePath)
        {
            string baseFull = System.IO.Path.GetFullPath(directory)
                .TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar)
                + System.IO.Path.DirectorySeparatorChar;
            string fullPath = System.IO.Path.GetFullPath(filePath);
            return fullPath.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase);
        }

        internal static byte[] GetDocumentThumbnail(string filePath)
        {
            return Helpers.GetFileThumbnail(filePath);
        }
        public static byte[] ImageToByte(System.Drawing.Bitmap img)
        {
            using (var stream = new System.IO.MemoryStream())
            {
                img.Save(stream,
                    System.Drawing.Imaging.ImageFormat.Png);
                return stream.ToArray();
            }
        }
        /// <summary>
        /// Every ReportProgress call in bw_DoWork passes a string as UserState.
        /// </summary>
        private void bw_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            ProgressText = e.UserState.ToString();
            Progress = e.ProgressPercentage;
        }

        /// <summary>
        /// &amp;&amp; binds tighter than ||. Credentials are needed only when
        /// UserCredentialsRequiredToLogin is true, and a backup file and an idle worker are always
        /// needed.
        /// </summary>
        private bool CanStartMigration()
        {
            return ((!string.IsNullOrWhiteSpace(UserName) &&
                !string.IsNullOrWhiteSpace(Password) ||
                !ServiceReference.UserCredentialsRequiredToLogin) &&
                !string.IsNullOrWhiteSpace(BackupFile) &&
                !bw.IsBusy);
        }
        /// <summary>
        /// RunWorkerAsync sets IsBusy first, so the re-evaluation that follows disables the
        /// command.
        /// </summary>
        private void OnStartMigration()
        {
            bw.RunWorkerAsync();
            _startMigrationCommand.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Each input setter re-evaluates CanStartMigration.
        /// </summary>
        public string UserName
        {
            get
            {
                return _username;
            }

            set
            {
                _username = value;
                RaisePropertyChanged("UserName");
                _startMigrationCommand.RaiseCanExecuteChanged();
            }
        }

        public string Password
        {
            get
            {
                return _password;
            }

            set
            {
                _password = value;
                RaisePropertyChanged("Password");
                _startMigrationCommand.RaiseCanExecuteChanged();
            }
        }

        public string BackupFile
        {
            get
            {
                return _backupFile;
            }

            set
            {
                _backupFile = value;
                RaisePropertyChanged("BackupFile");
                _startMigrationCommand.RaiseCanExecuteChanged();
            }
        }

        public string ProgressText
        {
            get
            {
                return _progressText;
            }

            set
            {
                _progressText = value;
                RaisePropertyChanged("ProgressText");
            }
        }

        public int Progress
        {
            get
            {
                return _progress;
            }

            set
            {
                _progress = value;
                RaisePropertyChanged("Progress");
            }
        }


        /// <summary>
        /// Collapses the credential fields when login needs no credentials.
        /// </summary>
        public Visibility LoginInformationNeeded {
            get
            {
                return ServiceReference.UserCredentialsRequiredToLogin ? Visibility.Visible : Visibility.Collapsed;
            }
        }
    }
}
