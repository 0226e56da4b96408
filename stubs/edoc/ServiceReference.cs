// Stand-in for the eDoc Organizer On-Premise service connection (the real client library and server are not available here).
// The stand-in server runs in this process and only serves this machine: Address must name localhost or a loopback address.
using System;
using System.Net;
using eDoc.Organizer.OP.Common;

namespace EDoc.Organizer
{
    public static class ServiceReference
    {
        public static string Address { get; set; }
        public static string UserName { get; set; }
        public static string Password { get; set; }

        /// <summary>True when the server has accounts, so a user name and password are needed.</summary>
        public static bool UserCredentialsRequiredToLogin
        {
            get { return eDocOrganizerConfiguration.Instance.Users.Count > 0; }
        }

        internal static bool IsLoggedIn { get; private set; }

        public static bool Login()
        {
            IsLoggedIn = false;
            Uri uri;
            if (!Uri.TryCreate(Address, UriKind.Absolute, out uri))
                return false;
            IPAddress ip;
            bool local = uri.IsLoopback || string.Equals(uri.Host, Dns.GetHostName(), StringComparison.OrdinalIgnoreCase)
                || (IPAddress.TryParse(uri.Host, out ip) && IPAddress.IsLoopback(ip));
            if (!local)
                return false;
            if (UserCredentialsRequiredToLogin)
            {
                string password;
                if (UserName == null || !eDocOrganizerConfiguration.Instance.Users.TryGetValue(UserName, out password)
                    || password != Password)
                    return false;
            }
            IsLoggedIn = true;
            return true;
        }

        internal static void EnsureLoggedIn()
        {
            if (!IsLoggedIn)
                throw new InvalidOperationException("Not logged in to eDoc Organizer.");
        }
    }
}
