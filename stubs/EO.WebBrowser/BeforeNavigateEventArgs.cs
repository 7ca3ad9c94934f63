// Stand-in for EO.WebBrowser.BeforeNavigateEventArgs (EO.WebBrowser): a navigation about to start, which the
// handler may cancel.
namespace EO.WebBrowser
{
    public class BeforeNavigateEventArgs : EventArgs
    {
        public BeforeNavigateEventArgs(string newUrl)
        {
            NewUrl = newUrl;
        }

        public string NewUrl { get; }

        public bool Cancel { get; set; }
    }
}
