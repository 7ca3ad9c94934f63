// Stand-in for EO.WinForm.WebControl (EO.WebBrowser.WinForm): the control that shows a WebView. Here it is
// a plain control that draws nothing of the page.
using System.Windows.Forms;
using EO.WebBrowser;

namespace EO.WinForm
{
    public class WebControl : Control
    {
        public WebView WebView { get; set; }
    }
}
