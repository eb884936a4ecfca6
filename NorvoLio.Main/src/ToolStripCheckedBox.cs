using System.Windows.Forms;

namespace NorvoLio.Main
{
    /// <summary>
    /// A check box on a ToolStrip.
    /// </summary>
    public class ToolStripCheckedBox : ToolStripControlHost
    {
        public ToolStripCheckedBox() : base(new CheckBox())
        {
        }

        public CheckBox MyCheckBox
        {
            get { return (CheckBox)Control; }
        }
    }
}
