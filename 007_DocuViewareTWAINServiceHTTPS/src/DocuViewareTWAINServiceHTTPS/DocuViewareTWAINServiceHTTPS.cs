/*
 * Data contracts exchanged by a TWAIN scanning service: the scanned-document result, the list of
 * available sources, an acquisition request with its source configuration, and client details.
 * Every serialized member is marked with DataMember, so only those members cross the wire.
 * TwainSource is also the element type that the standalone enumerator writes as JSON, so its
 * fields must stay public and its member names must not change.
 */
using TorreZo;
using System.Reflection;
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace DocuViewareTWAINServiceHTTPS
{

    [DataContract()]
    [Obfuscation(Exclude = true)]
    sealed class AcquiredDocument
    {
        [DataMember()]
        private string fileName;
        [DataMember()]
        private int fileSize;
        [DataMember()]
        private byte[] fileData;
        [DataMember()]
        private string fileContentEncoding;
        [DataMember()]
        private GdPictureStatus status;
        [DataMember()]
        private string message;
        [DataMember()]
        private bool throwError;
        [DataMember()]
        private bool maxSizeReached;
        /// <summary>
        /// Fixed tag sent with every response and never assigned elsewhere.
        /// </summary>
        [DataMember()]
        private string responseType = "DocuVieware";

        /// <summary>
        /// Only the status is required; the other arguments default to empty values for results
        /// that fail before any data exists.
        /// </summary>
        public AcquiredDocument(GdPictureStatus status, string fileName = null, int fileSize = 0, byte[] fileData = null, string fileContentEncoding = null, string message = null, bool throwError = false, bool maxSizeReached = false)
        {
            this.status = status;
            this.fileName = fileName;
            this.fileSize = fileSize;
            this.fileData = fileData;
            this.fileContentEncoding = fileContentEncoding;
            // The status name is always appended, so the message is never null. A null message
            // yields ". Status: " followed by the enum name, and "Scan failed" yields "Scan
            // failed. Status: " followed by that name.
            this.message = message + ". Status: " + status.ToString();
            this.throwError = throwError;
            this.maxSizeReached = maxSizeReached;
        }

    }

    [DataContract()]
    [Obfuscation(Exclude = true)]
    public class TwainSourceList
    {
        [DataMember()]
        private TwainSource[] sources;
        [DataMember()]
        private string defaultSource;

        public TwainSourceList(TwainSource[] sources, string defaultSource)
        {
            this.sources = sources;
            this.defaultSource = defaultSource;
        }
    }

    [DataContract()]
    [Obfuscation(Exclude = true)]
    [Serializable]
    public class TwainSource
    {
        [DataMember()]
        public string sourceName;
        [DataMember()]
        public string sourceFamily;
        [DataMember()]
        public string sourceManufacturer;
        /// <summary>
        /// The enumerator fills this with the source's info string rather than its major and minor
        /// numbers.
        /// </summary>
        [DataMember()]
        public string sourceVersion;
        [DataMember()]
        public bool is64bit;

        public TwainSource(string sourceName, string sourceFamily, string sourceManufacturer, string sourceVersion, bool is64bit)
        {
            this.sourceName = sourceName;
            this.sourceFamily = sourceFamily;
            this.sourceManufacturer = sourceManufacturer;
            this.sourceVersion = sourceVersion;
            this.is64bit = is64bit;
        }
    }

    [DataContract()]
    [Obfuscation(Exclude = true)]
    public class TwainAcquireFromSource
    {
        [DataMember()]
        public string sourceName;
        [DataMember()]
        public TwainSourceConfiguration sourceConfig;
        /// <summary>
        /// Requested output format; it stays "pdf" unless a caller overrides it.
        /// </summary>
        [DataMember()]
        public string outputFormat = "pdf";

        public TwainAcquireFromSource(string sourceName, TwainSourceConfiguration sourceConfig)
        {
            this.sourceName = sourceName;
            this.sourceConfig = sourceConfig;
        }
    }

    [DataContract()]
    [Obfuscation(Exclude = true)]
    public class TwainExtConfigEntry
    {
        [DataMember()]
        public TwainCapabilities capability;
        [DataMember()]
        public string value;
    }

    [DataContract()]
    [Obfuscation(Exclude = true)]
    public class TwainSourceConfiguration
    {
        [DataMember()]
        public bool enableCustomConfiguration;
        [DataMember()]
        public bool selectFeeder;
        [DataMember()]
        public int bitDepth;
        [DataMember()]
        public int resolution;
        [DataMember()]
        public bool enableDuplex;
        [DataMember()]
        public bool hideUI;
        [DataMember()]
        public int xferCount;
        /// <summary>
        /// Optional list of extra capability settings beyond the fixed options above.
        /// </summary>
        [DataMember()]
        public IEnumerable<TwainExtConfigEntry> extConfig;
        /// <summary>
        /// Starts true, so showing the source UI after a custom configuration fails is the default
        /// unless a request turns it off.
        /// </summary>
        [DataMember()]
        public bool forceShowUiOnCustomConfigurationFailure = true;
    }

    [DataContract()]
    [Obfuscation(Exclude = true)]
    public class TwainClientInfo
    {
        [DataMember()]
        public string hostName;
        [DataMember()]
        public string userName;
        [DataMember()]
        public string userDomain;
        [DataMember()]
        public string operatingSystem;
        [DataMember()]
        public string twainDsmVersion;
        [DataMember()]
        public bool throwError;
    }
}
