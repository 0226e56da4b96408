/*
 * Exercises the Helpers file routines against a fresh server store and temporary files. Uploads
 * are checked for chunk size, checksum and the stored bytes; checksums for a fixed expected value
 * and for the error on a missing file. Thumbnails are checked for image scaling, PDF page
 * rendering and the fallback icon for unknown file types.
 */
using System;
using System.IO;
using System.Linq;
using EDoc.Organizer;
using eDoc.Organizer.OP.Common;
using Xunit;

namespace eDoc.Organizer.OP.Migration.Utility.Tests
{
    public class HelpersTests
    {
        [Fact]
        public void UploadFileInChunksSendsOneMebibyteChunksAndTheChecksum()
        {
            TestData.NewServer();
            TestData.LogIn();
            string file = Path.Combine(TestData.NewDirectory(), "big.bin");
            // Two whole 1,048,576-byte chunks plus 1,000 bytes, so the last chunk is the short
            // remainder: 1048576, 1048576, 1000.
            var data = new byte[2 * 1048576 + 1000];
            // A fixed seed makes the file content the same on every run.
            new Random(7).NextBytes(data);
            File.WriteAllBytes(file, data);

            Helpers.UploadFileInChunks(file, "ABC.bin");

            var upload = ServerStore.ReadUploads().Single();
            Assert.Equal("ABC.bin", upload.Filename);
            Assert.Equal(new[] { 1048576, 1048576, 1000 }, upload.ChunkLengths);
            Assert.Equal(Helpers.GetChecksum(file), upload.Checksum);
            // The upload is not tied to any document, so its document ID stays empty.
            Assert.Equal(Guid.Empty, upload.DocumentId);
            Assert.Equal(data, File.ReadAllBytes(Path.Combine(eDocOrganizerConfiguration.Instance.DocumentDirectoryPath, "ABC.bin")));
        }

        [Fact]
        public void GetChecksumIsTheBase64Md5OfTheFileAndRefusesAMissingFile()
        {
            string dir = TestData.NewDirectory();
            string file = Path.Combine(dir, "abc.txt");
            File.WriteAllText(file, "abc");

            // The expected checksum string is fixed for the content written above.
            Assert.Equal("kAFQmDzST7DWlj99KOF/cg==", Helpers.GetChecksum(file));
            var error = Assert.Throws<ApplicationException>(() => Helpers.GetChecksum(Path.Combine(dir, "none.txt")));
            Assert.Equal("Unable to get checksum for file. File Not Found.", error.Message);
        }

        [Fact]
        public void GetFileThumbnailOfAnImageIsAJpegScaledTo500()
        {
            TestData.UseProgramResources();
            string file = Path.Combine(TestData.NewDirectory(), "tall.png");
            // 40 x 80 pixels: the longer side, 80, becomes 500, a factor of 6.25, so the width 40
            // becomes 250.
            TestData.WritePng(file, 40, 80);

            byte[] thumbnail = Helpers.GetFileThumbnail(file);

            Assert.True(TestData.IsJpeg(thumbnail));
            Assert.Equal(new System.Drawing.Size(250, 500), TestData.ImageSize(thumbnail));
        }

        [Fact]
        public void GetFileThumbnailOfAPdfIsItsRenderedPage()
        {
            TestData.UseProgramResources();
            string file = Path.Combine(TestData.NewDirectory(), "letter.pdf");
            TestData.WritePdf(file, 90);

            byte[] thumbnail = Helpers.GetFileThumbnail(file);

            // The page turned a quarter is 792 x 612, its rectangle at x 100-400, y 100-300: whole
            // in the thumbnail, scaled by 500 / 792.
            Assert.True(TestData.IsJpeg(thumbnail));
            Assert.Equal(new System.Drawing.Size(500, 386), TestData.ImageSize(thumbnail));
            using (var ms = new MemoryStream(thumbnail))
            using (var img = new System.Drawing.Bitmap(ms))
            {
                // The rectangle scales to about x 63-253 and y 63-189, so (240, 180) falls inside
                // the blue area. (300, 100) lies to its right on the white page.
                Assert.True(img.GetPixel(240, 180).B > 200 && img.GetPixel(240, 180).R < 60);
                Assert.True(img.GetPixel(300, 100).R > 200);
            }
        }

        [Fact]
        public void GetFileThumbnailOfAnUnknownTypeIsTheDocumentIcon()
        {
            string file = Path.Combine(TestData.NewDirectory(), "notes.xyz");
            File.WriteAllText(file, "not an image");

            // A type the helper cannot render yields the program's document.png resource, compared
            // byte for byte.
            Assert.Equal(TestData.ProgramImage("document.png"), Helpers.GetFileThumbnail(file));
        }
    }
}
