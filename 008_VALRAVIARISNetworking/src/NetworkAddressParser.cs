using System;
using System.Net;

namespace VALRAVIA.RIS.Networking
{
    public class NetworkAddressParser
    {
        public string Address { get; private set; }
        public int Port { get; private set; }

        public NetworkAddressParser(string address)
        {
            address = address.Replace("localhost", "127.0.0.1");

            if (AddressLooksLikeAHostname(address))
            {
                ParseHostnameAndPort(address);
            }
            else
            {
                IPAddress ipAddress;
                if (TryParseIpAddressWithoutPort(address, out ipAddress))
                {
                    Address = ipAddress.ToString();
                }
                else
                {
                    // Splitting at the last colon keeps the IPv6 colons in the host part. Parse
                    // and ToInt32 throw on text that is not an address or a number.
                    var seperatorIndex = GetPortSeperatorIndex(address);
                    Address = IPAddress.Parse(address.Substring(0, seperatorIndex)).ToString();
                    Port = Convert.ToInt32(address.Substring(seperatorIndex + 1));
                }

            }
            Address = Address.Replace("127.0.0.1", "localhost");
        }

        private static bool AddressLooksLikeAHostname(string address)
        {
            // A name with at most one colon whose host part is not dotted IPv4 text. "server:23232"
            // and "host.example:23232" qualify, but dotted IPv4 text and IPv6 text such as "::1" do not.
            IPAddress parsedHost;
            return !string.IsNullOrWhiteSpace(address) && address.Split(':').Length <= 2 &&
                   (!address.Contains(".") || !IPAddress.TryParse(address.Split(':')[0], out parsedHost));
        }

        private void ParseHostnameAndPort(string address)
        {
            // Example: "server:23232" gives Address "server" and Port 23232, while "server" alone
            // leaves Port at 0.
            var parts = address.Split(':');
            Address = parts[0];

            if (parts.Length == 2)
            {
                Port = int.Parse(parts[1]);
            }
        }

        private static bool TryParseIpAddressWithoutPort(string address, out IPAddress ipAddress)
        {
            if (!IPAddress.TryParse(address, out ipAddress))
                return false;

            // Text containing "]:" is a bracketed IPv6 address with a port, so it is sent on to
            // the split that reads the port even when TryParse accepted it.
            if (address.Contains("]:")) //IPv6
                return false;

            return true;
        }

        private static int GetPortSeperatorIndex(string address)
        {
            var seperatorIndex = address.LastIndexOf(':');
            if (seperatorIndex < 0)
            {
                // No colon at all means the text was neither an address nor address:port.
                throw new FormatException("An invalid IP address was specified.");
            }

            return seperatorIndex;
        }
    }
}
