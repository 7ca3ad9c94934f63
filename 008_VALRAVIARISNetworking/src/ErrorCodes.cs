/*
 * Defines an enum-like set of failure codes carried by NetworkingException. Each code is one
 * shared instance that wraps its own name. Because the constructor is private, the static fields
 * are the only instances, so codes compare by reference.
 */
namespace VALRAVIA.RIS.Networking
{
    public class ErrorCodes
    {
        private readonly string _Code;

        private ErrorCodes(string code)
        {
            _Code = code;
        }

        /// <summary>
        /// NetworkingException appends this name text, in parentheses, to its message.
        /// </summary>
        public override string ToString()
        {
            return _Code;
        }


        public static ErrorCodes NotConnectedOrAuthenticated = new ErrorCodes("NotConnectedOrAuthenticated");
        public static ErrorCodes ConnectFailedAlreadyDisconnecting = new ErrorCodes("ConnectFailedAlreadyDisconnecting");
        public static ErrorCodes Timeout = new ErrorCodes("Timeout");
        public static ErrorCodes ConnectFailed = new ErrorCodes("ConnectFailed");
        public static ErrorCodes AuthenticationFailed = new ErrorCodes("AuthenticationFailed");
        public static ErrorCodes FailedDisconnect = new ErrorCodes("FailedDisconnect");
        public static ErrorCodes FailedDisconnectNotConnected = new ErrorCodes("FailedDisconnectNotConnected");
        public static ErrorCodes ResponseException = new ErrorCodes("ResponseException");
    }
}
