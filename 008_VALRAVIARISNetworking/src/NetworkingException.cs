/*
 * An exception that carries an ErrorCodes value. The message gets the code's name appended, e.g.
 * "Failed to connect. (ConnectFailed)".
 */
using System;

namespace VALRAVIA.RIS.Networking
{
    public class NetworkingException : Exception
    {
        public NetworkingException(string message, ErrorCodes code) :
            this(message, code, null)
        {
            Code = code;
        }

        public NetworkingException(string message, ErrorCodes code, Exception innerException) :
            base(string.Format("{0} ({1})", message, code), innerException)
        {
            Code = code;
        }

        public ErrorCodes Code { get; set; }
    }
}
