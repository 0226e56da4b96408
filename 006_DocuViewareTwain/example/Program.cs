using System;
using System.Security.Cryptography.X509Certificates;
using DocuViewareTwain;

namespace DocuViewareTwainExample
{
    /// <summary>
    /// Example of the DocuViewareTwain helpers.
    ///   thumbprint CERTFILE [PORT]  prints the certificate's SHA-256 thumbprint and the Firefox
    ///                               cert_override.txt line for localhost:PORT
    ///   unbind                      removes the service's URL reservations, SSL bindings,
    ///                               certificates and Firefox entries for the default ports
    /// </summary>
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length >= 2 && args[0] == "thumbprint")
            {
                X509Certificate2 cert = new X509Certificate2(args[1]);
                uint port = args.Length >= 3 ? uint.Parse(args[2]) : DocuViewareTwainUtils.DEFAULT_HTTPS_PORT;
                string thumbprint = DocuViewareTwainUtils.GetSha2Thumbprint(cert);
                Console.WriteLine(thumbprint);
                Console.WriteLine(DocuViewareTwainUtils.GetCertOverrideEntry(thumbprint, port));
                return 0;
            }
            if (args.Length == 1 && args[0] == "unbind")
            {
                DocuViewareTwainUtils.Unbind(DocuViewareTwainUtils.DEFAULT_HTTPS_PORT, DocuViewareTwainUtils.DEFAULT_HTTPS_PORT_64, false);
                return 0;
            }
            Console.Error.WriteLine("usage: DocuViewareTwainExample thumbprint CERTFILE [PORT] | unbind");
            return 2;
        }
    }
}
