// Stand-in for the eDoc Organizer On-Premise configuration (the real client library is not available here).
// Settings come from environment variables and may be changed in code:
//   EDOC_DATA_DIRECTORY      where the stand-in server keeps its records (default: <temp>/edoc-organizer)
//   EDOC_DOCUMENT_DIRECTORY  the server's document directory (default: <data directory>/Documents)
//   EDOC_USERS               accounts as "name:password;name2:password2"; none means no login is asked
using System;
using System.Collections.Generic;
using System.IO;

namespace eDoc.Organizer.OP.Common
{
    public sealed class eDocOrganizerConfiguration
    {
        public static eDocOrganizerConfiguration Instance { get; } = new eDocOrganizerConfiguration();

        private string _dataDirectoryPath;
        private string _documentDirectoryPath;

        private eDocOrganizerConfiguration()
        {
            _dataDirectoryPath = Environment.GetEnvironmentVariable("EDOC_DATA_DIRECTORY");
            _documentDirectoryPath = Environment.GetEnvironmentVariable("EDOC_DOCUMENT_DIRECTORY");
            Users = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            string users = Environment.GetEnvironmentVariable("EDOC_USERS");
            if (!string.IsNullOrEmpty(users))
            {
                foreach (string account in users.Split(';'))
                {
                    int colon = account.IndexOf(':');
                    if (colon > 0)
                        Users[account.Substring(0, colon)] = account.Substring(colon + 1);
                }
            }
        }

        /// <summary>Accounts the server accepts (name -> password).</summary>
        public Dictionary<string, string> Users { get; }

        public string DataDirectoryPath
        {
            get
            {
                string path = string.IsNullOrEmpty(_dataDirectoryPath)
                    ? Path.Combine(Path.GetTempPath(), "edoc-organizer") : _dataDirectoryPath;
                Directory.CreateDirectory(path);
                return path;
            }
            set { _dataDirectoryPath = value; }
        }

        public string DocumentDirectoryPath
        {
            get
            {
                string path = string.IsNullOrEmpty(_documentDirectoryPath)
                    ? Path.Combine(DataDirectoryPath, "Documents") : _documentDirectoryPath;
                Directory.CreateDirectory(path);
                return path;
            }
            set { _documentDirectoryPath = value; }
        }
    }
}
