// Stand-in for EO.WebBrowser.WebView (EO.WebBrowser): the browser engine behind a WebControl. There is no
// engine here: the view keeps the address or HTML it is given and loads nothing.
namespace EO.WebBrowser
{
    public class WebView
    {
        public event EventHandler<BeforeNavigateEventArgs> BeforeNavigate;

        public event EventHandler<LoadFailedEventArgs> LoadFailed;

        /// <summary>The address last given to LoadUrl, or the base address of the HTML given to LoadHtml.</summary>
        public string Url { get; private set; } = string.Empty;

        /// <summary>The HTML last given to LoadHtml.</summary>
        public string Html { get; private set; } = string.Empty;

        public void LoadUrl(string url)
        {
            Url = url;
            Html = string.Empty;
        }

        public void LoadHtml(string html, string baseUrl)
        {
            Html = html;
            Url = baseUrl;
        }
    }
}
