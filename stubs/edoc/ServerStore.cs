// Stand-in for the eDoc Organizer On-Premise document server (not available here): the store behind the stand-in
// data-access classes. Each record is one XML file under eDocOrganizerConfiguration.DataDirectoryPath
// (LabelGroups/, Labels/, Documents/, DocumentLabels/, Uploads/), so what a client sent can be read after a run;
// uploaded files land in DocumentDirectoryPath. The Read* members are this stand-in's own way to look at the store.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Xml.Serialization;
using EDoc.Organizer.Entities;
using eDoc.Organizer.OP.Common;

namespace EDoc.Organizer
{
    /// <summary>What the server keeps about one finished upload.</summary>
    public class FileUploadRecord
    {
        public string Filename { get; set; }
        public string ClientId { get; set; }
        public Guid DocumentId { get; set; }
        public string VersionComments { get; set; }
        public string Checksum { get; set; }
        public long Length { get; set; }
        public List<int> ChunkLengths { get; set; } = new List<int>();
    }

    public static class ServerStore
    {
        internal const string LabelGroupsKind = "LabelGroups";
        internal const string LabelsKind = "Labels";
        internal const string DocumentsKind = "Documents";
        internal const string DocumentLabelsKind = "DocumentLabels";
        internal const string UploadsKind = "Uploads";
        private const string IncomingKind = "Incoming";

        private static readonly object Sync = new object();

        public static List<LabelGroup> ReadLabelGroups() { return ReadAll<LabelGroup>(LabelGroupsKind); }
        public static List<Label> ReadLabels() { return ReadAll<Label>(LabelsKind); }
        public static List<Document> ReadDocuments() { return ReadAll<Document>(DocumentsKind); }
        public static List<DocumentLabel> ReadDocumentLabels() { return ReadAll<DocumentLabel>(DocumentLabelsKind); }
        public static List<FileUploadRecord> ReadUploads() { return ReadAll<FileUploadRecord>(UploadsKind); }

        private static string KindDirectory(string kind)
        {
            string dir = Path.Combine(eDocOrganizerConfiguration.Instance.DataDirectoryPath, kind);
            Directory.CreateDirectory(dir);
            return dir;
        }

        private static string RecordPath(string kind, string key)
        {
            return Path.Combine(KindDirectory(kind), key + ".xml");
        }

        internal static bool Exists(string kind, string key)
        {
            lock (Sync)
                return File.Exists(RecordPath(kind, key));
        }

        /// <summary>Stores a new record; a key that is already there is refused, like a primary key.</summary>
        internal static void Add<T>(string kind, string key, T record)
        {
            lock (Sync)
            {
                string path = RecordPath(kind, key);
                if (File.Exists(path))
                    throw new InvalidOperationException(kind + ": " + key + " already exists.");
                using (var stream = new FileStream(path, FileMode.CreateNew, FileAccess.Write))
                    new XmlSerializer(typeof(T)).Serialize(stream, record);
            }
        }

        private static List<T> ReadAll<T>(string kind)
        {
            lock (Sync)
            {
                var serializer = new XmlSerializer(typeof(T));
                return Directory.GetFiles(KindDirectory(kind), "*.xml").OrderBy(f => File.GetCreationTimeUtc(f)).ThenBy(f => f)
                    .Select(f => { using (var s = File.OpenRead(f)) return (T)serializer.Deserialize(s); }).ToList();
            }
        }

        /// <summary>Appends one chunk to the upload of data.ClientId and notes its length.</summary>
        internal static void AppendChunk(FileData data)
        {
            if (string.IsNullOrEmpty(data.ClientId) || data.ClientId.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
                throw new ArgumentException("Invalid upload client id.");
            if (data.Length < 0 || data.Buffer == null || data.Length > data.Buffer.Length)
                throw new ArgumentException("Chunk length does not fit its buffer.");
            lock (Sync)
            {
                string part = Path.Combine(KindDirectory(IncomingKind), data.ClientId);
                using (var stream = new FileStream(part + ".part", FileMode.Append, FileAccess.Write))
                    stream.Write(data.Buffer, 0, data.Length);
                File.AppendAllText(part + ".chunks", data.Length + Environment.NewLine);
            }
        }

        /// <summary>
        /// Joins the chunks of done.ClientId, checks them against done.Checksum and puts the file in the
        /// document directory under done.Filename.
        /// </summary>
        internal static void FinishUpload(FileUploadDone done)
        {
            if (string.IsNullOrEmpty(done.ClientId) || done.ClientId.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
                throw new ArgumentException("Invalid upload client id.");
            lock (Sync)
            {
                string part = Path.Combine(KindDirectory(IncomingKind), done.ClientId);
                if (!File.Exists(part + ".part"))
                    File.WriteAllBytes(part + ".part", new byte[0]);
                var record = new FileUploadRecord
                {
                    Filename = done.Filename,
                    ClientId = done.ClientId,
                    DocumentId = done.DocumentId,
                    VersionComments = done.VersionComments,
                    Checksum = done.Checksum,
                    Length = new FileInfo(part + ".part").Length,
                };
                if (File.Exists(part + ".chunks"))
                    record.ChunkLengths = File.ReadAllLines(part + ".chunks").Where(l => l.Length > 0).Select(int.Parse).ToList();
                string checksum;
                using (var md5 = MD5.Create())
                using (var stream = File.OpenRead(part + ".part"))
                    checksum = Convert.ToBase64String(md5.ComputeHash(stream));
                try
                {
                    if (checksum != done.Checksum)
                        throw new InvalidDataException("Upload " + done.ClientId + ": checksum does not match the received data.");
                    string target = Path.Combine(eDocOrganizerConfiguration.Instance.DocumentDirectoryPath, Path.GetFileName(done.Filename));
                    File.Copy(part + ".part", target, true);
                    Add(UploadsKind, done.ClientId, record);
                }
                finally
                {
                    File.Delete(part + ".part");
                    File.Delete(part + ".chunks");
                }
            }
        }
    }
}
