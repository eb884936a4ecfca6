using System.Drawing;
using System.Windows.Forms;
using NorvoLio.Main;

namespace ACE
{
    /// <summary>
    /// What an add-on assembly (*.gbo in addons\) implements. The Add-Ons window finds the
    /// implementing types by this interface's name.
    /// </summary>
    public interface AddOn
    {
        string AddOn_Code();
        string AddOn_Name();
        string AddOn_Description();
        string AddOn_Copyright();
        string AddOn_Author();
        Image AddOn_Logo();
        void enableAddOn(frmMain frmMain);
        void disableAddOn(frmMain frmMain);
        ToolStripItem[] addOnItems();
    }

    /// <summary>
    /// What a theme assembly (*.gbt in themes\) implements.
    /// </summary>
    public interface Theme
    {
        string Theme_Code();
    }
}
