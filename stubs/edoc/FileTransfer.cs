// Stand-in for the upload contracts of the eDoc Organizer On-Premise client library (not available here).
using System;

namespace eDoc.Organizer.OP.Common
{
    /// <summary>One chunk of an upload: Length bytes of Buffer belong to the file.</summary>
    public class FileData
    {
        public string Filename { get; set; }
        public byte[] Buffer { get; set; }
        public string ClientId { get; set; }
        public int Length { get; set; }
    }

    /// <summary>Ends the upload of ClientId; Checksum is the Base64 MD5 of the whole file.</summary>
    public class FileUploadDone
    {
        public string Filename { get; set; }
        public string ClientId { get; set; }
        public Guid DocumentId { get; set; }
        public string VersionComments { get; set; }
        public string Checksum { get; set; }
    }
}
