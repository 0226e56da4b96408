using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using Org.BouncyCastle.Crypto.Digests;

namespace DocuViewareTwain {
    public static class DocuViewareTwainUtils {

        public const ushort DEFAULT_HTTPS_PORT = 56857;
        public const ushort DEFAULT_HTTPS_PORT_64 = 56858;
        public const string CERTIFICATE_ISSUER = "RALVERIO Certification Authority";
        public const string FRIENDLY_NAME = "RALVERIO DocuVieware TWAIN Certificate";
        public const string ALT_NAME = "localhost";
        private static List<string> _ffProfilePath = new List<string>();
        private static List<bool> _ffIsSqLite = new List<bool>();

        public static List<string> FFProfilePath
        {
            get {
                if (_ffProfilePath.Count == 0) {
                    ReadFirefoxProfile(new[] { MozillaPath });
                }

                return _ffProfilePath;
            }
        }

        public static List<bool> FFIsSqLite
        {
            get {
                if (_ffProfilePath.Count == 0) {
                    ReadFirefoxProfile(new[] { MozillaPath });
                }

                return _ffIsSqLite;
            }
        }

        public static string MozillaPath
        {
            get { return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Mozilla"); }
        }

        public static IEnumerable<string> MozillaPathAllUsers
        {
            get
            {
                string[] users = Microsoft.Win32.Registry.Users.GetSubKeyNames();
                List<string> ret = new List<string>();
                foreach (string user in users) {
                    string path =
                        Microsoft.Win32.Registry.GetValue(
                            @"HKEY_USERS\<SID>\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders"
                            .Replace("<SID>", user), "AppData", null) as string;
                    if (path != null) {
                        ret.Add(Path.Combine(path, "Mozilla"));
                    }
                }
                return ret;
            }
        }

        private static void DeleteAcl(ushort port32, ushort port64)
        {
            try {
                Process proc = new Process() {
                    StartInfo = {
                                    FileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.SystemX86), @"netsh.exe"),
                                    Arguments = string.Format(@"http delete urlacl url=https://+:{0}/", port32),
                                    RedirectStandardOutput = true,
                                    RedirectStandardError = true,
                                    UseShellExecute = false,
                                    CreateNoWindow = true
                                }
                };
                proc.Start();
                proc.WaitForExit();
            } catch (Exception ex) {
                ErrorManager.Die("An exception occurred while deleting the ACL for port " + port32.ToString() + ". Message: " + ex.Message);
            }

            try {
                Process proc = new Process() {
                    StartInfo = {
                                    FileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.SystemX86), @"netsh.exe"),
                                    Arguments = string.Format(@"http delete urlacl url=https://+:{0}/", port64),
                                    RedirectStandardOutput = true,
                                    RedirectStandardError = true,
                                    UseShellExecute = false,
                                    CreateNoWindow = true
                                }
                };
                proc.Start();
                proc.WaitForExit();
            }
            catch (Exception ex) {
                ErrorManager.Die("An exception occurred while deleting the ACL for port " + port64.ToString() + ". Message: " + ex.Message);
            }
        }



        public static void Unbind(ushort port32, ushort port64, bool silentMode)
        {
            if (!silentMode) {
                Console.Out.WriteLine("Removing namespace reservation on https://+:" + port32.ToString() + " and https://+:" + port64.ToString());
            }
            string thumbprintPath = Path.Combine(Path.GetDirectoryName(new Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath),
                         "thumbprint");
            if (File.Exists(thumbprintPath)) {
                try {
                    File.Delete(thumbprintPath);
                } catch {

                }
            }
            DeleteAcl(port32, port64);
            if (!silentMode) {
                Console.Out.WriteLine("Removing SSL for 0.0.0.0:" + port32.ToString() + " and 0.0.0.0:" + port64.ToString());
            }
            RemoveCertificateBinding(port32, port64);
            if (!silentMode) {
                Console.Out.WriteLine("Removing SSL certificate...");
            }
            RemoveSelfSignedCertificate(CERTIFICATE_ISSUER, FRIENDLY_NAME);
            if (!silentMode) {
                Console.Out.WriteLine("Removing Root CA certificate...");
            }
            RemoveCertificationAuthorityCertificate(CERTIFICATE_ISSUER);

            ReadFirefoxProfile(new[] { MozillaPath });
            if (_ffProfilePath.Count > 0) {
                if (!silentMode) {
                    Console.Out.WriteLine("Removing Root CA certificate from your Firefox user profile...");
                }
                for (int i = 0; i < _ffProfilePath.Count; i++) {
                    if (!string.IsNullOrWhiteSpace(_ffProfilePath[i]) && Directory.Exists(_ffProfilePath[i])) {
                        RemoveCertificationAuthorityCertificateFromFirefox(_ffProfilePath[i], CERTIFICATE_ISSUER,
                                                                           _ffIsSqLite[i], silentMode);
                    }
                }
                UpdateFireFoxCertOverride(true, "localhost:" + port32.ToString(), new[] { MozillaPath });
                UpdateFireFoxCertOverride(true, "localhost:" + port64.ToString(), new[] { MozillaPath });
            }
        }

        private static void ReadFirefoxProfile(IEnumerable<string> mozillaPaths)
        {
            _ffProfilePath.Clear();
            _ffIsSqLite.Clear();
            try {
                foreach (string mozillaPath in mozillaPaths) {
                    // Detects if Firefox is installed by checking if the Mozilla folder is present under the users AppData folder
                    if (Directory.Exists(mozillaPath)) {
                        string mozillaFF = Path.Combine(mozillaPath, "firefox");
                        // Detects if there are any profile created (which has no data for default installations)
                        if (Directory.Exists(mozillaFF)) {
                            // Reads all profile paths
                            string profilesIni = Path.Combine(mozillaFF, "profiles.ini");
                            if (File.Exists(profilesIni)) {
                                using (var fs = File.Open(profilesIni, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete)) {
                                    StreamReader sr = new StreamReader(fs);
                                    string[] profilesIniLines = sr.ReadToEnd().Split(new[] { "\r\n" }, StringSplitOptions.None);
                                    foreach (string line in profilesIniLines) {
                                        if (line.Contains("Path=")) {
                                            string profile = line.Split(new[] { "=" }, StringSplitOptions.None)[1].Replace('/', '\\');
                                            string userFile9 = Path.Combine(Path.Combine(mozillaFF, profile), "cert9.db");
                                            string userFile4 = Path.Combine(Path.Combine(mozillaFF, profile), "key4.db");
                                            if (File.Exists(userFile9) && File.Exists(userFile4)) {
                                                _ffIsSqLite.Add(true);
                                            }
                                            else {
                                                _ffIsSqLite.Add(false);
                                            }
                                            _ffProfilePath.Add(Path.Combine(mozillaFF, profile));
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                
            } catch (Exception ex) {
                ErrorManager.Die("An exception occurred while reading current user Firefox profile. Message: " + ex.Message);
            }
        }

        private static void RemoveCertificateBinding(ushort port32, ushort port64)
        {
            try {
                Process proc = new Process() {
                    StartInfo = {
                                    FileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.SystemX86), @"netsh.exe"),
                                    // Certificate SSL binding
                                    Arguments = String.Format(@"http delete sslcert ipport=0.0.0.0:{0}", port32),
                                    RedirectStandardOutput = true,
                                    RedirectStandardError = true,
                                    UseShellExecute = false,
                                    CreateNoWindow = true
                                }
                };
                proc.Start();
                proc.WaitForExit();
            }
            catch (Exception ex) {
                ErrorManager.Die("An exception occurred while deleting the SSL binding for port " + port32.ToString() + ". Message: " + ex.Message);
            }

            try {
                Process proc = new Process() {
                    StartInfo = {
                                    FileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.SystemX86), @"netsh.exe"),
                                    // Certificate SSL binding
                                    Arguments = String.Format(@"http delete sslcert ipport=0.0.0.0:{0}", port64),
                                    RedirectStandardOutput = true,
                                    RedirectStandardError = true,
                                    UseShellExecute = false,
                                    CreateNoWindow = true
                                }
                };
                proc.Start();
                proc.WaitForExit();
            }
            catch (Exception ex) {
                ErrorManager.Die("An exception occurred while deleting the SSL binding for port " + port64.ToString() + ". Message: " + ex.Message);
            }
        }

        private static void RemoveCertificationAuthorityCertificate(string issuer)
        {
            try {
                X509Store store = new X509Store(StoreName.Root, StoreLocation.LocalMachine);
                store.Open(OpenFlags.ReadWrite | OpenFlags.IncludeArchived);
                foreach (X509Certificate2 cert in store.Certificates.Find(X509FindType.FindByIssuerName, issuer, false))
                {
                    if (cert.Subject != ("CN="+issuer)) { 
                        if (cert.FriendlyName != issuer) {
                            continue;
                        }
                    }

                    store.Remove(cert);
                }
                store.Close();
            } catch (Exception ex) {
                ErrorManager.Die("An exception occurred while removing the CA certificate. Message: " + ex.Message);
            }
        }

        private static void RemoveSelfSignedCertificate(string issuer, string friendlyName)
        {
            try {
                X509Store store = new X509Store(StoreName.My, StoreLocation.LocalMachine);
                store.Open(OpenFlags.ReadWrite | OpenFlags.IncludeArchived);
                foreach (X509Certificate2 cert in store.Certificates.Find(X509FindType.FindByIssuerName, issuer, false))
                {
                    if (cert.FriendlyName != friendlyName) {
                        continue;
                    }

                    store.Remove(cert);
                }
                store.Close();
            } catch (Exception ex) {
                ErrorManager.Die("An exception occurred while removing the SSL certificate. Message: " + ex.Message);
            }
        }

        private static void RemoveCertificationAuthorityCertificateFromFirefox(string userProfilePath, string issuer, bool isSqLite, bool silentMode)
        {
            try {
                Process proc = new Process() {
                    StartInfo = {
                                    FileName = Path.Combine(Path.GetDirectoryName(new Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath), @"certutil.exe")
                                }
                };

                if (isSqLite) {
                    proc.StartInfo.Arguments = @"-D -n " + "\"" + issuer + "\" -d sql:.";
                }
                else {
                    proc.StartInfo.Arguments = @"-D -n " + "\"" + issuer + "\" -d dbm:.";
                }
                proc.StartInfo.WorkingDirectory = (userProfilePath ?? "");
                proc.StartInfo.RedirectStandardOutput = true;
                proc.StartInfo.RedirectStandardError = true;
                proc.StartInfo.UseShellExecute = false;
                proc.StartInfo.CreateNoWindow = true;
                proc.Start();
                proc.WaitForExit();
            } catch (Exception ex) {
                if (!silentMode) {
                    ErrorManager.Die("An exception occurred while removing the CA certificate from Mozilla Firefox. Message: " + ex.Message);
                }
            }
        }


        

        private static void UpdateFireFoxCertOverride(string certOverridePath, string certData, bool delete)
        {
            bool exists = File.Exists(certOverridePath);
            string content = exists ? File.ReadAllText(certOverridePath, Encoding.ASCII) :
                                      "# PSM Certificate Override Settings file\r\n" +
                                      "# This is a generated file!  Do not edit.\r\n";

            if (delete)
            {
                if (exists)
                {
                    List<string> lines = new List<string>(File.ReadAllLines(certOverridePath));
                    bool changed = false;
                    for (int i = 0; i < lines.Count; i++)
                    {
                        if (string.IsNullOrWhiteSpace(lines[i])) 
                            continue;
                        if (lines[i].Trim().StartsWith(certData))
                        {
                            lines.RemoveAt(i);
                            changed = true;
                            i--;
                        }
                    }

                    if (changed)
                    {
                        content = string.Join("\r\n", lines);
                        File.WriteAllText(certOverridePath, content);
                    }
                }
            }
            else
            {
                if (!content.Contains(certData))
                {
                    if (exists)
                        content = string.Join("\r\n", File.ReadAllLines(certOverridePath));
                    if (!content.EndsWith("\r") && !content.EndsWith("\n"))
                        content += "\r\n";

                    content += certData + "\r\n";
                    File.WriteAllText(certOverridePath, content);
                }
            }
        }


        public static void UpdateFireFoxCertOverride(bool delete, string certData, IEnumerable<string> MozzilaPaths)
        {
            ReadFirefoxProfile(MozzilaPaths);
            Exception ex = null;
            for (int i = 0; i < _ffProfilePath.Count; i++)
            {
                try
                {
                    string certOverride = Path.Combine(_ffProfilePath[i], "cert_override.txt");
                    if (File.Exists(certOverride))
                    {
                        UpdateFireFoxCertOverride(certOverride, certData, delete);
                    }
                }
                catch (Exception e)
                {
                    if (ex == null)
                        ex = e;
                }
            }
            if (ex != null)
                throw ex;
        }



        public static string GetSha2Thumbprint(X509Certificate2 cert)
        {
            byte[] shaHash;
            SHA256StringB(cert.RawData, out shaHash);
            return BitConverter.ToString(shaHash).Replace("-", ":").ToUpper();
        }





        public static void SHA256StringB(byte[] data, out byte[] SHA256Value)
        {
            Sha256Digest HashOut = new Sha256Digest();
            HashOut.BlockUpdate(data, 0, data.Length);
            SHA256Value = new byte[HashOut.GetDigestSize()];
            HashOut.DoFinal(SHA256Value, 0);
            HashOut.Reset();
        }

        public static string GetCertOverrideEntry(string thumbprint, uint port)
        {
            return "localhost:" + port.ToString() + "\tOID.2.16.840.1.101.3.4.2.1\t" +
                   thumbprint + "\tMU\tAAAAAAAAAAAAAAAIAAAALF9uzjPgfX8dMCoxKDAmBgNVBAMMH09SUEFMSVMgQ2VydGlmaWNhdGlvbiBBdXRob3JpdHk=";
        }





    }
}
