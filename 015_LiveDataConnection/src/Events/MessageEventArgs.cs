/*
 * Carries a message text and a flag marking it as an error; the constructor sets both.
 */
namespace LiveDataConnection.Events
{
    public class MessageEventArgs
    {
        public string Message { get; set; }
        public bool ErrorMessage { get; set; }
        public MessageEventArgs(string message, bool errorMessage)
        {
            Message = message;
            ErrorMessage = errorMessage;
        }
    }
}
