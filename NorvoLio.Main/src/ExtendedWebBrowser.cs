using System.Windows.Forms;

namespace Vornext.exBrowser
{
    /// <summary>
    /// The browser control of a tab and of the market window.
    /// </summary>
    public class ExtendedWebBrowser : WebBrowser
    {
    }
}
