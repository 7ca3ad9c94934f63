// Stand-in for EO.WebBrowser.LoadFailedEventArgs (EO.WebBrowser): a page failed to load; the handler may
// ask for the browser's own error message.
namespace EO.WebBrowser
{
    public class LoadFailedEventArgs : EventArgs
    {
        public bool DefaultMessageUsed { get; private set; }

        public void UseDefaultMessage()
        {
            DefaultMessageUsed = true;
        }
    }
}
