/*
 * Tests the DocuViewareTwain helpers. One test builds a certificate with BouncyCastle and checks
 * its SHA-256 thumbprint and its Firefox override line. Another adds and removes override lines in
 * every profile that a generated profiles.ini names. Unbind is checked for clearing HTTP
 * reservations, SSL bindings, root-store certificates, NSS database entries, override lines and a
 * thumbprint file, while unrelated entries must survive. A netsh stub logs its commands and keeps
 * state in files that environment variables name; the system certutil creates and lists the NSS
 * databases. The last test runs the example program without netsh on PATH and checks that it exits
 * with the fatal error.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using DocuViewareTwain;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DocuViewareTwain.Tests
{
    // The helpers read the process environment (Firefox folder, PATH, current directory): the
    // tests change it and put it back, one at a time. Profile paths use Windows' "Profiles/x"
    // form, so the run needs MONO_IOMAP=all like the programs.
    public class DocuViewareTwainUtilsTests
    {
        const string Header = "# PSM Certificate Override Settings file";
        /// <summary>
        /// An entry for another host; every test expects it to outlive both adding and removing the
        /// service's lines.
        /// </summary>
        const string OtherEntry = "example.org:443\tOID.2.16.840.1.101.3.4.2.1\tAA:BB\tU\tAAAA";
        const string Issuer = DocuViewareTwainUtils.CERTIFICATE_ISSUER;
        /// <summary>
        /// The system certutil, called by absolute path to build and inspect the NSS database
        /// directly, separately from whatever the helpers themselves run.
        /// </summary>
        const string Nss = "/usr/bin/certutil";

        static readonly string RepoRoot = FindRepoRoot();
        static readonly string NetshExe = Path.Combine(RepoRoot, "stubs", "netsh", "netsh.exe");

        /// <summary>
        /// Walks up from the test binaries until a folder holds stubs/netsh/netsh.exe. TrimEnd
        /// matters because GetDirectoryName("/a/b/") returns "/a/b", which would never move up,
        /// while "/a/b" gives "/a".
        /// </summary>
        static string FindRepoRoot()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (dir != null && !File.Exists(Path.Combine(dir, "stubs", "netsh", "netsh.exe")))
                dir = Path.GetDirectoryName(dir.TrimEnd('/'));
            return dir;
        }

        /// <summary>
        /// Standard output is read to the end before standard error, and the returned text is the
        /// two joined. The exit-code assertion message carries the command and that text, and show
        /// commands compare the returned text.
        /// </summary>
        static string Run(string file, string args, IDictionary<string, string> env = null, int expectedExit = 0)
        {
            var psi = new ProcessStartInfo(file, args) {
                UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true
            };
            // The entries override inherited variables only in the child process; the test
            // process's own environment is untouched.
            if (env != null)
                foreach (var kv in env) psi.EnvironmentVariables[kv.Key] = kv.Value;
            using (var p = Process.Start(psi)) {
                string output = p.StandardOutput.ReadToEnd() + p.StandardError.ReadToEnd();
                p.WaitForExit();
                Assert.True(p.ExitCode == expectedExit, file + " " + args + " exited " + p.ExitCode + ": " + output);
                return output;
            }
        }

        /// <summary>
        /// Each call makes a fresh 1024-bit RSA pair, so certificates share a key only when the
        /// same pair is passed twice, as the CA and its leaf signer do.
        /// </summary>
        static AsymmetricCipherKeyPair NewKey()
        {
            var gen = new RsaKeyPairGenerator();
            gen.Init(new KeyGenerationParameters(new SecureRandom(), 1024));
            return gen.GenerateKeyPair();
        }

        /// <summary>
        /// Subject and issuer become CN names, and the serial is taken from the current tick count.
        /// The certificate is valid from a day ago to 30 days ahead, carries a critical
        /// basic-constraints extension with the CA flag, and is signed SHA256WITHRSA with
        /// signingKey. It is self-signed when the public key belongs to signingKey and subject
        /// equals issuer.
        /// </summary>
        static X509Certificate2 MakeCert(string subject, string issuer, AsymmetricKeyParameter publicKey, AsymmetricKeyParameter signingKey, bool ca)
        {
            var gen = new X509V3CertificateGenerator();
            gen.SetSerialNumber(BigInteger.ValueOf(DateTime.UtcNow.Ticks));
            gen.SetSubjectDN(new X509Name("CN=" + subject));
            gen.SetIssuerDN(new X509Name("CN=" + issuer));
            gen.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            gen.SetNotAfter(DateTime.UtcNow.AddDays(30));
            gen.SetPublicKey(publicKey);
            gen.AddExtension(X509Extensions.BasicConstraints, true, new BasicConstraints(ca));
            return new X509Certificate2(gen.Generate(new Asn1SignatureFactory("SHA256WITHRSA", signingKey)).GetEncoded());
        }

        /// <summary>
        /// Builds a line of the same five tab-separated fields that GetCertOverrideEntry produces,
        /// with the fixed thumbprint 01:02 and flags MU.
        /// </summary>
        static string OverrideLine(int port) => "localhost:" + port + "\tOID.2.16.840.1.101.3.4.2.1\t01:02\tMU\tAAAA";

        /// <summary>A temporary Mozilla folder with a CRLF profiles.ini naming the given profiles.</summary>
        sealed class FirefoxFolder : IDisposable
        {
            /// <summary>
            /// Each instance gets its own folder under the temp path, so tests never see one
            /// another's profiles.
            /// </summary>
            public readonly string Root = Path.Combine(Path.GetTempPath(), "dvtw-" + Guid.NewGuid().ToString("N"));
            public string Mozilla => Path.Combine(Root, "Mozilla");

            /// <summary>
            /// Creating the profile folders is also what creates Mozilla/firefox, so at least one
            /// profile name is needed or writing profiles.ini fails. Every profile gets a
            /// [ProfileN] section with a relative Profiles/name path.
            /// </summary>
            public FirefoxFolder(params string[] profiles)
            {
                var ini = new List<string> { "[General]", "StartWithLastProfile=1", "" };
                for (int i = 0; i < profiles.Length; i++) {
                    ini.AddRange(new[] { "[Profile" + i + "]", "Name=p" + i, "IsRelative=1", "Path=Profiles/" + profiles[i], "" });
                    Directory.CreateDirectory(Profile(profiles[i]));
                }
                File.WriteAllText(Path.Combine(Mozilla, "firefox", "profiles.ini"), string.Join("\r\n", ini));
            }

            public string Profile(string name) => Path.Combine(Mozilla, "firefox", "Profiles", name);
            public string Override(string name) => Path.Combine(Profile(name), "cert_override.txt");
            /// <summary>
            /// Cleanup errors are swallowed so that a failed delete cannot hide the test's own
            /// result.
            /// </summary>
            public void Dispose() { try { Directory.Delete(Root, true); } catch { } }
        }

        [Fact]
        public void GetSha2Thumbprint_AndCertOverrideEntry_ForAMadeCertificate()
        {
            var key = NewKey();
            X509Certificate2 cert = MakeCert(DocuViewareTwainUtils.ALT_NAME, Issuer, key.Public, key.Private, false);
            string expected;
            using (var sha = SHA256.Create())
                expected = BitConverter.ToString(sha.ComputeHash(cert.RawData)).Replace("-", ":");

            string thumbprint = DocuViewareTwainUtils.GetSha2Thumbprint(cert);
            Assert.Equal(expected, thumbprint);

            string[] fields = DocuViewareTwainUtils.GetCertOverrideEntry(thumbprint, DocuViewareTwainUtils.DEFAULT_HTTPS_PORT_64).Split('\t');
            Assert.Equal(5, fields.Length);
            // The first field shows that DEFAULT_HTTPS_PORT_64 is 56858. The fifth field is only
            // counted, not compared.
            Assert.Equal(new[] { "localhost:56858", "OID.2.16.840.1.101.3.4.2.1", thumbprint, "MU" }, fields.Take(4));
        }

        [Fact]
        public void UpdateFireFoxCertOverride_AddsThenRemovesTheEntry_OnlyWhereTheFileExists()
        {
            using (var ff = new FirefoxFolder("a.default", "b.nofile")) {
                File.WriteAllText(ff.Override("a.default"), Header + "\r\n" + OtherEntry + "\r\n");
                string entry = OverrideLine(56857);

                DocuViewareTwainUtils.UpdateFireFoxCertOverride(false, entry, new[] { ff.Mozilla });
                // The second identical add must not duplicate the line, so adding is expected to
                // be idempotent.
                DocuViewareTwainUtils.UpdateFireFoxCertOverride(false, entry, new[] { ff.Mozilla });
                Assert.Equal(new[] { Header, OtherEntry, entry }, File.ReadAllLines(ff.Override("a.default")));
                // A profile without cert_override.txt gets no file created.
                Assert.False(File.Exists(ff.Override("b.nofile")));

                // Removal is given only the host:port key, not the whole line, and must keep the
                // header and the other entry in their order.
                DocuViewareTwainUtils.UpdateFireFoxCertOverride(true, "localhost:56857", new[] { ff.Mozilla });
                Assert.Equal(new[] { Header, OtherEntry }, File.ReadAllLines(ff.Override("a.default")));
            }
        }

        [Fact]
        public void Unbind_RemovesReservationsBindingsCertificatesAndFirefoxEntries()
        {
            using (var ff = new FirefoxFolder("a.default", "b.legacy")) {
                string netshLog = Path.Combine(ff.Root, "netsh.log"), certutilLog = Path.Combine(ff.Root, "certutil.log");
                var stubEnv = new Dictionary<string, string> {
                    ["NETSH_LOG"] = netshLog, ["NETSH_STATE"] = Path.Combine(ff.Root, "netsh.state"),
                    ["CERTUTIL_LOG"] = certutilLog, ["XDG_CONFIG_HOME"] = ff.Root,
                    ["PATH"] = Path.GetDirectoryName(NetshExe) + ":" + Environment.GetEnvironmentVariable("PATH"),
                };
                // The service's reservations and bindings, and one that is not the service's.
                foreach (int port in new[] { 56857, 56858 }) {
                    // These setup calls fill the stub's state. The log is deleted afterwards so
                    // that it holds only what Unbind runs, and the 8443 reservation is one that
                    // Unbind must leave alone.
                    Run(NetshExe, "http add urlacl url=https://+:" + port + "/ user=Everyone", stubEnv);
                    Run(NetshExe, "http add sslcert ipport=0.0.0.0:" + port + " certhash=0102 appid={00000000-0000-0000-0000-000000000001}", stubEnv);
                }
                Run(NetshExe, "http add urlacl url=https://+:8443/ user=Everyone", stubEnv);
                File.Delete(netshLog);

                // The root CA in profile a's NSS (sql) database; profile b has the old dbm form.
                var caKey = NewKey();
                X509Certificate2 ca = MakeCert(Issuer, Issuer, caKey.Public, caKey.Private, true);
                X509Certificate2 leaf = MakeCert(DocuViewareTwainUtils.ALT_NAME, Issuer, NewKey().Public, caKey.Private, false);
                string caFile = Path.Combine(ff.Root, "ca.der");
                File.WriteAllBytes(caFile, ca.RawData);
                // Profile a gets an NSS sql database holding the CA as a trusted issuer (trust
                // C,,); profile b has no database, only override lines.
                string dbA = "sql:" + ff.Profile("a.default");
                Run(Nss, "-N --empty-password -d " + dbA);
                Run(Nss, "-A -n \"" + Issuer + "\" -t C,, -i " + caFile + " -d " + dbA);
                foreach (string p in new[] { "a.default", "b.legacy" })
                    File.WriteAllText(ff.Override(p), string.Join("\r\n", Header, OverrideLine(56857), OtherEntry, OverrideLine(56858)) + "\r\n");

                // The thumbprint file sits beside the helpers' assembly, which is where Unbind is
                // expected to delete it.
                string thumbprintFile = Path.Combine(Path.GetDirectoryName(new Uri(typeof(DocuViewareTwainUtils).Assembly.CodeBase).LocalPath), "thumbprint");
                File.WriteAllText(thumbprintFile, "01:02");

                // Both the CA and a leaf it signed go into the machine root store, so the test can
                // tell removal by identity from removal of everything the CA issued.
                var store = new X509Store(StoreName.Root, StoreLocation.LocalMachine);
                store.Open(OpenFlags.ReadWrite);
                store.Add(ca);
                store.Add(leaf);
                // A variable that was unset before holds null here, and setting null deletes it
                // again on restore.
                var saved = stubEnv.Keys.ToDictionary(k => k, Environment.GetEnvironmentVariable);
                string savedDir = Environment.CurrentDirectory;
                try {
                    foreach (var kv in stubEnv) Environment.SetEnvironmentVariable(kv.Key, kv.Value);
                    // certutil.exe is run from the program's folder, whatever the current directory.
                    Environment.CurrentDirectory = ff.Root;

                    DocuViewareTwainUtils.Unbind(56857, 56858, false);
                } finally {
                    foreach (var kv in saved) Environment.SetEnvironmentVariable(kv.Key, kv.Value);
                    Environment.CurrentDirectory = savedDir;
                    // Presence is recorded first, and then both certificates are removed whatever
                    // happened, so the machine store is left as before even when Unbind throws.
                    var left = new X509Store(StoreName.Root, StoreLocation.LocalMachine);
                    left.Open(OpenFlags.ReadWrite);
                    var stillThere = left.Certificates.Find(X509FindType.FindByThumbprint, ca.Thumbprint, false).Count > 0;
                    var leafThere = left.Certificates.Find(X509FindType.FindByThumbprint, leaf.Thumbprint, false).Count > 0;
                    left.Remove(ca);
                    left.Remove(leaf);
                    left.Close();
                    Assert.False(stillThere, "the CA certificate is still in the root store");
                    Assert.True(leafThere, "a certificate that the CA issued was removed too");
                }

                // The expected order is the reservations of both ports first, then the bindings of
                // both ports.
                Assert.Equal(new[] {
                    "http delete urlacl url=https://+:56857/", "http delete urlacl url=https://+:56858/",
                    "http delete sslcert ipport=0.0.0.0:56857", "http delete sslcert ipport=0.0.0.0:56858" }, File.ReadAllLines(netshLog));
                Assert.Equal("https://+:8443/ user=Everyone", Run(NetshExe, "http show urlacl", stubEnv).Trim());
                Assert.Equal("", Run(NetshExe, "http show sslcert", stubEnv).Trim());

                // The program's certutil.exe is expected to delete the issuer once in the sql form
                // and once in the dbm form of the current directory's database.
                Assert.Equal(new[] { "-D -n " + Issuer + " -d sql:.", "-D -n " + Issuer + " -d dbm:." }, File.ReadAllLines(certutilLog));
                // The real database of profile a must no longer list the CA.
                Assert.DoesNotContain(Issuer, Run(Nss, "-L -d " + dbA));

                foreach (string p in new[] { "a.default", "b.legacy" })
                    Assert.Equal(new[] { Header, OtherEntry }, File.ReadAllLines(ff.Override(p)));
                Assert.False(File.Exists(thumbprintFile));
            }
        }

        [Fact]
        public void Unbind_WithoutNetsh_EndsTheProgramWithTheError()
        {
            // The example has to be built in Debug beforehand.
            string exe = Path.Combine(RepoRoot, "006_DocuViewareTwain", "example", "bin", "Debug", "DocuViewareTwainExample.exe");
            var psi = new ProcessStartInfo("mono", "\"" + exe + "\" unbind") {
                UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true,
                WorkingDirectory = Path.GetTempPath()
            };
            // With only system folders on PATH, the netsh stub cannot be found, so Unbind's first
            // step, deleting the ACL of port 56857, fails.
            psi.EnvironmentVariables["PATH"] = "/usr/bin:/bin";
            using (var p = Process.Start(psi)) {
                string stderr = p.StandardError.ReadToEnd();
                p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                // The expected code is ErrorManager.EXIT_CODE, which Die passes to
                // Environment.Exit after writing the message.
                Assert.Equal(1, p.ExitCode);
                Assert.StartsWith("An exception occurred while deleting the ACL for port 56857. Message: ", stderr);
            }
        }
    }
}
