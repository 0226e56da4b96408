/*
 * Runs the built ListTWAINDS64 under mono in a fresh temporary working folder per test, picking
 * its sources through the environment. It checks the JSON array the program writes and that an
 * older, longer file is replaced. It also checks that a missing or blank path writes nothing and
 * that a path that cannot be written gives the exception's code as exit status.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;
using Xunit;

namespace DocuViewareTWAINServiceHTTPS.Tests
{
    // ListTWAINDS64 ends with Environment.Exit, so it runs as a process under mono, on the TWAIN
    // stand-in (stubs/twain), whose sources TWAIN_STANDIN_SOURCES picks.
    public class ListTWAINDS64Tests : IDisposable
    {
        /// <summary>
        /// Three levels up from the test binaries, so the tool must be built in Debug first.
        /// </summary>
        static readonly string Exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
            "..", "..", "..", "src", "ListTWAINDS64", "bin", "Debug", "ListTWAINDS64.exe");

        readonly string dir = Path.Combine(Path.GetTempPath(), "listtwain-" + Guid.NewGuid().ToString("N"));

        public ListTWAINDS64Tests() { Directory.CreateDirectory(dir); }

        public void Dispose() { Directory.Delete(dir, true); }

        int Run(string sources, params string[] args)
        {
            // Every argument is quoted, so " " reaches the program as one blank argument instead
            // of vanishing, and paths containing spaces stay whole.
            var psi = new ProcessStartInfo("mono", string.Join(" ", new[] { Exe }.Concat(args).Select(a => "\"" + a + "\""))) {
                UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true, WorkingDirectory = dir
            };
            psi.EnvironmentVariables["TWAIN_STANDIN_SOURCES"] = sources;
            using (var p = Process.Start(psi)) {
                p.StandardOutput.ReadToEnd();
                p.StandardError.ReadToEnd();
                // Both streams are drained before waiting, and a run that exceeds 60 seconds is
                // killed and reported as a timeout.
                if (!p.WaitForExit(60000)) { p.Kill(); throw new TimeoutException("ListTWAINDS64 did not end"); }
                return p.ExitCode;
            }
        }

        [Fact]
        public void WritesTheSources_AsAJsonArray_ReplacingAnOldFile()
        {
            string output = Path.Combine(dir, "sources.json");
            // A longer old file means that output which did not truncate would leave trailing x's,
            // and the JSON parse would fail.
            File.WriteAllText(output, new string('x', 4096));

            Assert.Equal(0, Run("camera,scanner", output));

            var sources = JArray.Parse(File.ReadAllText(output));
            Assert.Equal(2, sources.Count);
            Assert.Equal(JObject.FromObject(new {
                sourceName = "TorsaLio Stand-in Camera", sourceFamily = "Camera", sourceManufacturer = "TorsaLio Stand-ins",
                sourceVersion = "1.0 stand-in camera", is64bit = true }), sources[0]);
            Assert.Equal(JObject.FromObject(new {
                sourceName = "TorsaLio Stand-in Scanner", sourceFamily = "Flatbed and ADF", sourceManufacturer = "TorsaLio Stand-ins",
                sourceVersion = "2.1 stand-in scanner", is64bit = true }), sources[1]);
        }

        [Fact]
        public void WithNoSource_WritesAnEmptyArray()
        {
            string output = Path.Combine(dir, "sources.json");
            Assert.Equal(0, Run("none", output));
            Assert.Equal("[]", File.ReadAllText(output));
        }

        [Fact]
        public void WithNoOrABlankPath_WritesNothingAndExitsZero()
        {
            Assert.Equal(0, Run("scanner"));
            Assert.Equal(0, Run("scanner", " "));
            // The working folder is the test folder, so any stray output file would show up here.
            Assert.Empty(Directory.GetFileSystemEntries(dir));
        }

        [Fact]
        public void WithAPathItCannotWrite_ExitsWithTheErrorsCode()
        {
            // The exit code is the exception's HResult, of which a Unix process keeps the low byte.
            Assert.Equal(new UnauthorizedAccessException().HResult & 0xFF, Run("scanner", dir));
            Assert.Equal(new DirectoryNotFoundException().HResult & 0xFF, Run("scanner", Path.Combine(dir, "missing", "sources.json")));
        }
    }
}
