using eDoc.Organizer.OP.Common;
using TorsaLio;
using DocumentFormat = TorreZo.DocumentFormat;
using System;
using System.Globalization;
using System.IO;
using System.Windows;
using EDoc.Organizer.IDataAccess;

namespace eDoc.Organizer.OP.Migration.Utility
{
    /// <summary>
    /// Static helpers for storage names, chunked upload, checksums and thumbnails.
    /// </summary>
    public static class Helpers
    {
        /// <summary>
        /// Each FileUpload call carries at most this many bytes. The last chunk is usually shorter,
        /// and FileData.Length holds its real byte count.
        /// </summary>
        private const int BUFFER_SIZE = 1048576; //1Megabyte

        /// <summary>
        /// Thumbnail size in pixels along the longer side. The shorter side is scaled down to keep
        /// the aspect ratio.
        /// </summary>
        private static readonly int ThumbnailQuality = 500;

        public static void InitializeGdPictureSdk()
        {
            TorsaLio.LicenseManager loader = new TorsaLio.LicenseManager();
            loader.RegisterKEY("YOUR-GDPICTURE-LICENSE-KEY");
        }


        /// <summary>
        /// Takes the last 12 hex digits of the GUID's hyphenated form (characters 24 to 35) and
        /// uppercases them. For example, "...-0123456789ab" gives "0123456789AB".
        /// </summary>
        public static string GetEdocIdFromGuid(Guid ID)
        {
            return ID.ToString().Substring(24, 12).ToUpper();
        }

        public static string GenerateDocumentStorageName()
        {
            // The "N" format gives 32 hex digits with no hyphens. The invariant culture keeps the
            // uppercasing independent of the machine locale.
            return Guid.NewGuid().ToString("N").ToUpper(CultureInfo.InvariantCulture);
        }

        public static void UploadFileInChunks(string actualFilePath, string fileName)
        {
            // The same ClientId is sent with every chunk and with FileUploadDone, which ties them
            // together as one upload.
            string documentUniqueId = DateTime.Now.Ticks.ToString();

            IFiles filesService = new EDoc.Organizer.OnPremiseDataAccess.Files();
            
            FileData filedata;

            using (Stream filestream = new FileStream(actualFilePath, FileMode.Open, FileAccess.Read))
            {
                while (true)
                {
                    // A fresh FileData and buffer are made for each chunk, so no buffer passed to
                    // FileUpload is reused.
                    filedata = new FileData();
                    filedata.Filename = fileName;
                    filedata.Buffer = new byte[Helpers.BUFFER_SIZE];
                    filedata.ClientId = documentUniqueId;
                    filedata.Length = filestream.Read(filedata.Buffer, 0, Helpers.BUFFER_SIZE);

                    // Read returns 0 only at end of stream. An empty file sends no chunks but
                    // still gets FileUploadDone.
                    if (filedata.Length == 0)
                    {
                        break;
                    }

                    filesService.FileUpload(filedata);
                }
            }

            FileUploadDone fileuploaddone = new FileUploadDone();
            fileuploaddone.Filename = fileName;
            fileuploaddone.ClientId = documentUniqueId;
            fileuploaddone.DocumentId = default(Guid);
            fileuploaddone.VersionComments = string.Empty;
            // The checksum reads the whole file a second time, after all chunks are sent.
            fileuploaddone.Checksum = GetChecksum(actualFilePath);

            filesService.FileUploadDone(fileuploaddone);
        }

        /// <summary>
        /// Returns the Base64 form of the 16-byte MD5 digest, which is always 24 characters. Throws
        /// ApplicationException when the file is missing.
        /// </summary>
        public static string GetChecksum(string file)
        {
            string hashString;
            if (File.Exists(file))
            {
                using (FileStream fs = File.OpenRead(file))
                {
                    var md5 = new System.Security.Cryptography.MD5CryptoServiceProvider();
                    hashString =
                        Convert.ToBase64String(md5.ComputeHash(fs));
                }
            }
            else
            {
                throw new ApplicationException("Unable to get checksum for file. File Not Found.");
            }

            return hashString;
        }


        /// <summary>
        /// Tries, in order: a raster image thumbnail, a rendered PDF page, then an icon for the
        /// extension. Any exception falls back to the generic document icon.
        /// </summary>
        public static byte[] GetFileThumbnail(string filePath)
        {
            byte[] thumbnail = null;

            try
            {
                thumbnail = GetImageThumbnail(filePath);

                // An empty array means GdPicture could not load the file as an image.
                if (thumbnail.Length == 0)
                {
                    if (FileIsPdfFormat(filePath))
                    {
                        thumbnail = GetPDFThumbnail(filePath);
                    }
                    else
                        thumbnail = GetIconFromFileExtension(Path.GetExtension(filePath));
                }
            }
            catch
            {
                thumbnail = GenericDocumentThumbnail;
            }

            return thumbnail;
        }

        public static bool FileIsPdfFormat(string fileName)
        {
            return string.Compare(Path.GetExtension(fileName), ".pdf",
                StringComparison.OrdinalIgnoreCase) == 0;
        }

        public static byte[] GetPDFThumbnail(string filename)
        {
            byte[] toreturn;

            try
            {
                GdPictureImaging gPicture = new GdPictureImaging();
                GdPicturePDF gPDFProcessor = new GdPicturePDF();
                gPDFProcessor.LoadFromFile(filename, false);

                if (!gPDFProcessor.IsEncrypted())
                {
                    double PageWidth = gPDFProcessor.GetPageWidth();
                    double PageHeight = gPDFProcessor.GetPageHeight();
                    // For pages rotated 90 or 270 degrees, width and height are swapped so the
                    // thumbnail follows the page as displayed.
                    if (gPDFProcessor.GetPageRotation() == 90 || gPDFProcessor.GetPageRotation() == 270)
                    {
                        double tmp = PageWidth; PageWidth = PageHeight; PageHeight = tmp;
                    }

                    int thumbWidth = ThumbnailQuality;
                    int thumbHeight = ThumbnailQuality;

                    // For example, a 612 x 792 page has aspect 0.7727, giving a 386 x 500
                    // thumbnail. A square page stays 500 x 500.
                    if (PageHeight > PageWidth)
                    {
                        float aspect = (float)PageWidth / (float)PageHeight;
                        thumbWidth = (int)(ThumbnailQuality * aspect);
                    }
                    else if (PageWidth > PageHeight)
                    {
                        float aspect = (float)PageHeight / (float)PageWidth;
                        thumbHeight = (int)(ThumbnailQuality * aspect);
                    }

                    // Renders the current page at 72 DPI.
                    int img = gPDFProcessor.RenderPageToGdPictureImage(72.0f, false);
                    int thumb = gPicture.CreateThumbnailHQ(img, thumbWidth, thumbHeight);
                    byte[] bytes = new byte[0];
                    int len = 0;
                    // Saved as JPEG at quality 80.
                    gPicture.SaveAsByteArray(thumb, ref bytes, ref len, DocumentFormat.DocumentFormatJPEG, 80);

                    gPicture.ReleaseGdPictureImage(thumb);
                    gPicture.ReleaseGdPictureImage(img);
                    gPDFProcessor.CloseDocument();

                    toreturn = bytes;
                }
                else
                {
                    gPDFProcessor.CloseDocument();
                    // Path.GetExtension(".secure_pdf") returns ".secure_pdf", so the icon looked
                    // up is "_secure_pdf.png".
                    toreturn = GetIconFromFileExtension(Path.GetExtension(".secure_pdf"));
                }
            }
            catch
            {
                // Any PDF failure falls back to the "_pdf.png" icon.
                toreturn = GetIconFromFileExtension(Path.GetExtension(".pdf"));
            }

            return toreturn;
        }


        private static byte[] GetIconFromFileExtension(string extension)
        {
            // For example, ".docx" becomes "_docx.png" under the Images resources.
            string iconFileName = extension.Replace(".", "_") + ".png";

            try
            {
                // If the resource is missing, an exception is thrown and the generic icon is
                // returned instead.
                return GetBytesFromStream(Application.GetResourceStream(new Uri("pack://application:,,,/Images/" + iconFileName)).Stream);
            }
            catch
            {
                return GenericDocumentThumbnail;
            }
        }

        /// <summary>
        /// Read from the application resources on every access; nothing is cached.
        /// </summary>
        private static byte[] GenericDocumentThumbnail
        {
            get
            {
                return GetBytesFromStream(Application.GetResourceStream(new Uri("pack://application:,,,/Images/document.png")).Stream);
            }
        }


        /// <summary>
        /// Copies from the stream's current position to its end.
        /// </summary>
        private static byte[] GetBytesFromStream(Stream iconStream)
        {
            using (var ms = new MemoryStream())
            {
                iconStream.CopyTo(ms);
                return ms.ToArray();
            }
        }


        /// <summary>
        /// Returns an empty array, never null, when the file can't be loaded as an image.
        /// </summary>
        private static byte[] GetImageThumbnail(string filePath)
        {
            byte[] toreturn = new byte[0];

            GdPictureImaging gPicture = new GdPictureImaging();
            int img = gPicture.CreateGdPictureImageFromFile(filePath);

            if (img != 0)
            {
                int imageWidth = gPicture.GetWidth(img);
                int imageHeight = gPicture.GetHeight(img);

                int thumbWidth = ThumbnailQuality;
                int thumbHeight = ThumbnailQuality;

                if (imageHeight > imageWidth)
                {
                    float aspect = (float)imageWidth / (float)imageHeight;
                    thumbWidth = (int)(ThumbnailQuality * aspect);
                }
                else if (imageWidth > imageHeight)
                {
                    float aspect = (float)imageHeight / (float)imageWidth;
                    thumbHeight = (int)(ThumbnailQuality * aspect);
                }

                int thumb = gPicture.CreateThumbnailHQ(img, thumbWidth, thumbHeight);

                int len = 0;
                gPicture.SaveAsByteArray(thumb, ref toreturn, ref len, DocumentFormat.DocumentFormatJPEG, 80);

                gPicture.ReleaseGdPictureImage(img);
                gPicture.ReleaseGdPictureImage(thumb);
            }
            return toreturn;
        }


    }
}
