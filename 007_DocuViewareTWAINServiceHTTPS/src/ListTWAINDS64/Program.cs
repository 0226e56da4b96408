/*
 * Console tool that lists the installed TWAIN sources and writes them as a JSON array of
 * TwainSource to the file named by its first argument. It counts the sources through
 * GdPictureImaging, reads each one's name, family, manufacturer and version info, and serializes
 * the list once enumeration is complete. Its exit code carries the result: 0 on success or when no
 * path is given, and the exception's HResult on failure.
 */
using System;
using System.Collections.Generic;
using TorsaLio;
using TwainLanguage = TorreZo.TwainLanguage;
using TwainCountry = TorreZo.TwainCountry;
using DocuViewareTWAINServiceHTTPS;
using Newtonsoft.Json;
using System.Text;
using System.IO;

namespace ListTWAINDS64
{
    class Program
    {
        static void Main(string[] args)
        {
            // With no argument, or a blank one, nothing is written and the process still exits 0.
            if (args != null && args.Length > 0)
            {
                string filePath = args[0];
                if (!string.IsNullOrWhiteSpace(filePath))
                {
                    try
                    {
                        // File.Create replaces any existing file. If a later step throws, the file
                        // may be left empty.
                        using (Stream fileStream = File.Create(filePath))
                        using (StreamWriter sw = new StreamWriter(fileStream, Encoding.UTF8, 1024, true))
                        {
                            // A zero window handle is passed to every TWAIN call.
                            IntPtr hWnd = IntPtr.Zero;
                            List<TwainSource> twainSources = new List<TwainSource>();
                            //Enumerate sources.
                            using (GdPictureImaging gdPic = new GdPictureImaging())
                            {
                                int count = gdPic.TwainGetSourceCount(hWnd);
                                // Source indices are 1-based, so with count 3 the loop reads
                                // indices 1, 2 and 3.
                                for (int i = 1; i <= count; i++)
                                {
                                    string sourceName = gdPic.TwainGetSourceName(hWnd, i);
                                    string sourceFamily = gdPic.TwainGetSourceFamily(hWnd, i);
                                    string sourceManufacturer = gdPic.TwainGetSourceManufacturer(hWnd, i);
                                    int sourceMajorVersion = 0;
                                    int sourceMinorVersion = 0;
                                    TwainLanguage sourceLanguage = TwainLanguage.NA_LANGUAGE;
                                    TwainCountry sourceCountry = TwainCountry.USA_V2;
                                    string sourceInfo = null;
                                    // Every entry is marked 64-bit without any check.
                                    bool is64bit = true;
                                    // Only sourceInfo is kept; the version numbers, language and
                                    // country it fills are discarded.
                                    gdPic.TwainGetSourceVersionInfo(hWnd, i, ref sourceMajorVersion, ref sourceMinorVersion, ref sourceLanguage, ref sourceCountry, ref sourceInfo);
                                    twainSources.Add(new TwainSource(sourceName, sourceFamily, sourceManufacturer, sourceInfo, is64bit));
                                }
                            }
                            // The JSON is written once, after the imaging object is disposed, so
                            // any failure during enumeration leaves no partial array.
                            sw.Write(JsonConvert.SerializeObject(twainSources));
                        }
                    }
                    catch (Exception er)
                    {
                        // The catch sits outside the using blocks, so the streams are already
                        // disposed when the process exits with the exception's HResult.
                        Environment.Exit(er.HResult);
                    }
                }
            }
            Environment.Exit(0);
        }
    }

}
