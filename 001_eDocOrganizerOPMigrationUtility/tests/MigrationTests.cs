/*
 * Runs the whole migration the way the window does and then reads what the server store holds. The
 * first test builds a backup with two groups, three labels, two documents and three links. It
 * checks that each item arrives under a new ID with its fields, file bytes and thumbnail, and that
 * the links follow the new IDs. The other tests check that a bad file reference or a failed login
 * stops the migration before anything reaches the store.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using EDoc.Organizer;
using eDoc.Organizer.OP.Common;
using Xunit;

namespace eDoc.Organizer.OP.Migration.Utility.Tests
{
    public class MigrationTests
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so every test starts with an empty store and
        /// its own directories.
        /// </summary>
        public MigrationTests()
        {
            TestData.NewServer();
        }

        [Fact]
        public void MigratesLabelGroupsLabelsDocumentsAndLinksUnderNewIds()
        {
            var backup = new Backup();
            Guid finance = backup.LabelGroup("Finance");
            Guid home = backup.LabelGroup("Home");
            // Tax fills every optional label field, while Bank leaves SortOrder and AutoApplyWords
            // out, so both kinds of label are checked.
            Guid tax = backup.Label(finance, "Tax", "#FF0000", 1, true, "tax;irs");
            Guid bank = backup.Label(finance, "Bank", "#00FF00", null, false, null);
            Guid house = backup.Label(home, "House", "#0000FF", 2, false, null);
            TestData.WritePng(Path.Combine(backup.DocumentsDirectory, "scan.png"), 200, 100);
            TestData.WritePdf(Path.Combine(backup.DocumentsDirectory, "letter.pdf"));
            Guid scan = backup.Document("scan.png", new DateTime(2020, 1, 2, 3, 4, 5), "Scan", "first page");
            // Letter has no name or comments, so those elements are missing from its XML and must
            // arrive as null.
            Guid letter = backup.Document("letter.pdf", new DateTime(2021, 6, 7, 8, 9, 10), null, null);
            backup.Link(scan, tax);
            backup.Link(scan, house);
            backup.Link(letter, bank);

            string result = TestData.RunMigration(backup.Save(), "alice", "secret");

            Assert.Equal("Migration Completed Successfully.", result);
            // None of these backup IDs may appear on the server, since the migration gives each
            // item a new ID.
            var oldIds = new[] { finance, home, tax, bank, house, scan, letter };

            var groups = ServerStore.ReadLabelGroups();
            Assert.Equal(new[] { "Finance", "Home" }, groups.Select(g => g.Name).OrderBy(n => n));
            Assert.DoesNotContain(groups, g => oldIds.Contains(g.ID));

            var labels = ServerStore.ReadLabels();
            Assert.Equal(3, labels.Count);
            Assert.DoesNotContain(labels, l => oldIds.Contains(l.ID));
            var taxLabel = labels.Single(l => l.Keyword == "Tax");
            Assert.Equal(groups.Single(g => g.Name == "Finance").ID, taxLabel.LabelGroupID);
            Assert.Equal("#FF0000", taxLabel.Color);
            Assert.Equal(1, taxLabel.SortOrder);
            Assert.True(taxLabel.AutoApply);
            Assert.Equal("tax;irs", taxLabel.AutoApplyWords);
            var bankLabel = labels.Single(l => l.Keyword == "Bank");
            Assert.Null(bankLabel.SortOrder);
            Assert.Null(bankLabel.AutoApplyWords);
            Assert.Equal(groups.Single(g => g.Name == "Home").ID, labels.Single(l => l.Keyword == "House").LabelGroupID);

            var documents = ServerStore.ReadDocuments();
            Assert.Equal(2, documents.Count);
            foreach (var d in documents)
            {
                Assert.DoesNotContain(d.ID, oldIds);
                // In a Guid's "D" text the last group starts at index 24 (8+1+4+1+4+1+4+1) and has
                // 12 hex digits. The document's EDocID is that group, uppercased.
                Assert.Equal(d.ID.ToString().Substring(24, 12).ToUpperInvariant(), d.EDocID);
                // The stored file name is 32 uppercase hex digits plus the original extension, not
                // the backup's file name.
                Assert.Matches(new Regex("^[0-9A-F]{32}\\.(png|pdf)$"), d.FileName);
                Assert.True(TestData.IsJpeg(d.Thumbnail), "thumbnail of " + d.FileName + " is not a JPEG made by the imaging library");
            }
            var scanDoc = documents.Single(d => d.FileName.EndsWith(".png"));
            var letterDoc = documents.Single(d => d.FileName.EndsWith(".pdf"));
            Assert.Equal("Scan", scanDoc.Name);
            Assert.Equal("first page", scanDoc.Comments);
            Assert.Equal(new DateTime(2020, 1, 2, 3, 4, 5), scanDoc.DateImported);
            Assert.Null(letterDoc.Name);
            Assert.Null(letterDoc.Comments);
            string documentDirectory = eDocOrganizerConfiguration.Instance.DocumentDirectoryPath;
            Assert.Equal(File.ReadAllBytes(Path.Combine(backup.DocumentsDirectory, "scan.png")), File.ReadAllBytes(Path.Combine(documentDirectory, scanDoc.FileName)));
            Assert.Equal(File.ReadAllBytes(Path.Combine(backup.DocumentsDirectory, "letter.pdf")), File.ReadAllBytes(Path.Combine(documentDirectory, letterDoc.FileName)));
            // Scan is 200 x 100, so its longer side becomes 500 and it scales to 500 x 250.
            // Letter's page is 612 x 792, which scales by 500 / 792 to 386 x 500.
            Assert.Equal(new System.Drawing.Size(500, 250), TestData.ImageSize(scanDoc.Thumbnail));
            Assert.Equal(new System.Drawing.Size(386, 500), TestData.ImageSize(letterDoc.Thumbnail));

            // The links follow the new IDs of their documents and labels.
            var links = ServerStore.ReadDocumentLabels().Select(l => (l.DocumentID, l.LabelID)).OrderBy(l => l.ToString()).ToList();
            var expected = new[]
            {
                (scanDoc.ID, taxLabel.ID),
                (scanDoc.ID, labels.Single(l => l.Keyword == "House").ID),
                (letterDoc.ID, bankLabel.ID),
            }.OrderBy(l => l.ToString()).ToList();
            Assert.Equal(expected, links);
        }

        [Theory]
        [InlineData("missing.png", "not found.")]
        [InlineData("../outside.png", "is not inside")]
        public void RefusesABackupWithABadFileBeforeSendingAnything(string fileName, string reason)
        {
            var backup = new Backup();
            TestData.WritePng(Path.Combine(backup.Directory, "outside.png"), 10, 10);
            // A valid document comes before the bad one, yet the checks below show that even it is
            // not sent.
            TestData.WritePng(Path.Combine(backup.DocumentsDirectory, "good.png"), 10, 10);
            Guid group = backup.LabelGroup("Finance");
            backup.Label(group, "Tax", "#FF0000", 1, false, null);
            backup.Document("good.png", DateTime.Today, "Good", null);
            // The label group and label are also present, so the empty checks below show that no
            // part of the backup is sent once a file is refused.
            backup.Document(fileName, DateTime.Today, "Bad", null);

            string result = TestData.RunMigration(backup.Save(), "alice", "secret");

            Assert.StartsWith("Migration unsuccessful. Error: Backup Corrupt. File: ", result);
            Assert.Contains(reason, result);
            Assert.Empty(ServerStore.ReadLabelGroups());
            Assert.Empty(ServerStore.ReadLabels());
            Assert.Empty(ServerStore.ReadDocuments());
            // Nothing reaches the document directory either, so files are checked before any
            // upload starts.
            Assert.Empty(Directory.GetFiles(eDocOrganizerConfiguration.Instance.DocumentDirectoryPath));
        }

        [Fact]
        public void StopsWhenTheLoginFails()
        {
            var backup = new Backup();
            backup.LabelGroup("Finance");

            // alice's password on the server is "secret", so this login fails.
            string result = TestData.RunMigration(backup.Save(), "alice", "wrong");

            Assert.Equal("Migration unsuccessful. Error: Unable to login", result);
            Assert.Empty(ServerStore.ReadLabelGroups());
        }
    }
}
