/*
 * Checks the service's request and response contracts under both serializers. For every sample, a
 * DataContractSerializer round trip must reproduce identical bytes, with a root named after the
 * type and child elements equal to the declared members in ordinal order. Newtonsoft JSON must
 * write the same members in declared order. A further test follows individual values: the message
 * composed from status and text, the default response type and output format, a Base64 byte array,
 * and a nested extended-configuration list.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml.Linq;
using DocuViewareTWAINServiceHTTPS;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TorreZo;
using Xunit;

namespace DocuViewareTWAINServiceHTTPS.Tests
{
    public class ContractTests
    {
        /// <summary>
        /// forceShowUiOnCustomConfigurationFailure is left unset, so the true read back after the
        /// JSON round trip comes from the type itself.
        /// </summary>
        static TwainSourceConfiguration Config() => new TwainSourceConfiguration {
            enableCustomConfiguration = true, selectFeeder = true, bitDepth = 8, resolution = 300, enableDuplex = true,
            hideUI = true, xferCount = 2,
            extConfig = new List<TwainExtConfigEntry> { new TwainExtConfigEntry { capability = TwainCapabilities.CAP_FEEDERENABLED, value = "1" } },
        };

        /// <summary>
        /// The constructor's argument order is name, family, manufacturer, version and 64-bit flag,
        /// as the final assertion of Values_SurviveBothSerializers confirms.
        /// </summary>
        static TwainSource Source() => new TwainSource("Scanner A", "Family A", "Maker A", "1.2 build 3", true);

        // Each contract with the member names it declares.
        public static IEnumerable<object[]> Contracts()
        {
            // Each names array is in declaration order, which is what the JSON test compares; the
            // DataContractSerializer test sorts it first.
            yield return new object[] {
                new AcquiredDocument(GdPictureStatus.InvalidParameter, "page.pdf", 3, new byte[] { 1, 2, 3 }, "base64", "Scan failed", true, true),
                new[] { "fileName", "fileSize", "fileData", "fileContentEncoding", "status", "message", "throwError", "maxSizeReached", "responseType" } };
            yield return new object[] { new TwainSourceList(new[] { Source() }, "Scanner A"), new[] { "sources", "defaultSource" } };
            yield return new object[] { Source(), new[] { "sourceName", "sourceFamily", "sourceManufacturer", "sourceVersion", "is64bit" } };
            yield return new object[] { new TwainAcquireFromSource("Scanner A", Config()), new[] { "sourceName", "sourceConfig", "outputFormat" } };
            yield return new object[] { Config(), new[] { "enableCustomConfiguration", "selectFeeder", "bitDepth", "resolution", "enableDuplex",
                "hideUI", "xferCount", "extConfig", "forceShowUiOnCustomConfigurationFailure" } };
            yield return new object[] { new TwainClientInfo { hostName = "host", userName = "user", userDomain = "domain",
                operatingSystem = "os", twainDsmVersion = "2.4", throwError = true },
                new[] { "hostName", "userName", "userDomain", "operatingSystem", "twainDsmVersion", "throwError" } };
        }

        /// <summary>
        /// The object is written, read back and written again. Byte equality of the two writes
        /// makes any member lost or altered on reading fail here. The text returned is the first
        /// write.
        /// </summary>
        static string Dcs(object value)
        {
            var serializer = new DataContractSerializer(value.GetType());
            using (var ms = new MemoryStream()) {
                serializer.WriteObject(ms, value);
                ms.Position = 0;
                object back = serializer.ReadObject(ms);
                using (var again = new MemoryStream()) {
                    serializer.WriteObject(again, back);
                    Assert.Equal(ms.ToArray(), again.ToArray());
                }
                return System.Text.Encoding.UTF8.GetString(ms.ToArray());
            }
        }

        [Theory]
        [MemberData(nameof(Contracts))]
        public void DataContractSerializer_WritesAndReadsBackTheDeclaredMembers(object contract, string[] names)
        {
            XElement root = XElement.Parse(Dcs(contract));
            Assert.Equal(contract.GetType().Name, root.Name.LocalName);
            // With no Order set, DataContractSerializer writes members sorted ordinally; the
            // TwainSource sample gives is64bit, sourceFamily, sourceManufacturer, sourceName,
            // sourceVersion.
            Assert.Equal(names.OrderBy(n => n, System.StringComparer.Ordinal), root.Elements().Select(e => e.Name.LocalName));
        }

        [Theory]
        [MemberData(nameof(Contracts))]
        public void NewtonsoftJson_WritesTheDeclaredMembers(object contract, string[] names)
        {
            JObject json = JObject.Parse(JsonConvert.SerializeObject(contract));
            // Newtonsoft keeps declaration order, so the names are compared unsorted.
            Assert.Equal(names, json.Properties().Select(p => p.Name));
        }

        [Fact]
        public void Values_SurviveBothSerializers()
        {
            XElement doc = XElement.Parse(Dcs(new AcquiredDocument(GdPictureStatus.InvalidParameter, "page.pdf", message: "Scan failed")));
            XNamespace ns = doc.Name.Namespace;
            // The stored message has the status name appended after ". Status: ", and the status
            // itself is written as its enum name.
            Assert.Equal("Scan failed. Status: InvalidParameter", (string)doc.Element(ns + "message"));
            Assert.Equal("InvalidParameter", (string)doc.Element(ns + "status"));
            Assert.Equal("DocuVieware", (string)doc.Element(ns + "responseType"));

            JObject json = JObject.Parse(JsonConvert.SerializeObject(new AcquiredDocument(GdPictureStatus.OK, fileData: new byte[] { 1, 2, 3 })));
            // With no message given, only the appended part remains.
            Assert.Equal(". Status: OK", (string)json["message"]);
            // Bytes 1, 2, 3 are 000000 010000 001000 000011 in 6-bit groups, which is "AQID" in
            // Base64.
            Assert.Equal("AQID", (string)json["fileData"]);

            string request = JsonConvert.SerializeObject(new TwainAcquireFromSource("Scanner A", Config()));
            var back = JsonConvert.DeserializeObject<TwainAcquireFromSource>(request);
            // outputFormat was never passed, so "pdf" is the constructor's default.
            Assert.Equal("pdf", back.outputFormat);
            Assert.Equal(300, back.sourceConfig.resolution);
            Assert.True(back.sourceConfig.forceShowUiOnCustomConfigurationFailure);
            TwainExtConfigEntry entry = Assert.Single(back.sourceConfig.extConfig);
            Assert.Equal(TwainCapabilities.CAP_FEEDERENABLED, entry.capability);
            Assert.Equal("1", entry.value);

            var source = JsonConvert.DeserializeObject<TwainSource>(JsonConvert.SerializeObject(Source()));
            Assert.Equal(new object[] { "Scanner A", "Family A", "Maker A", "1.2 build 3", true },
                new object[] { source.sourceName, source.sourceFamily, source.sourceManufacturer, source.sourceVersion, source.is64bit });
        }
    }
}
