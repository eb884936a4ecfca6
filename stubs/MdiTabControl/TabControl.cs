// Stand-in for MdiTabControl, a third-party tab control that no registry serves. It shows each
// Form handed to TabPages.Add as a tab page; a closed form leaves its tab. The look properties that
// the designer sets are only kept.
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace MdiTabControl
{
    public class TabControl : UserControl
    {
        private readonly System.Windows.Forms.TabControl tabs = new System.Windows.Forms.TabControl();

        public TabControl()
        {
            tabs.Dock = DockStyle.Fill;
            Controls.Add(tabs);
            TabPages = new TabPageCollection(tabs);
        }

        public TabPageCollection TabPages { get; private set; }

        /// <summary>
        /// The form of the selected tab, or null when there is none.
        /// </summary>
        public Form SelectedForm
        {
            get { return tabs.SelectedTab == null ? null : (Form)tabs.SelectedTab.Controls[0]; }
        }

        public bool AllowTabReorder { get; set; }
        public Color BorderColor { get; set; }
        public bool DropButtonVisible { get; set; }
        public bool FontBoldOnSelect { get; set; }
        public bool KeyCloseEnabled { get; set; }
        public ToolStripRenderer MenuRenderer { get; set; }
        public SmoothingMode SmoothingMode { get; set; }
        public Color TabBackHighColor { get; set; }
        public Color TabBackLowColor { get; set; }
        public bool TabBorderEnhanced { get; set; }
        public Image TabCloseButtonImage { get; set; }
        public Image TabCloseButtonImageDisabled { get; set; }
        public Image TabCloseButtonImageHot { get; set; }
        public bool TabCloseButtonVisible { get; set; }
        public bool TabGlassGradient { get; set; }
        public int TabHeight { get; set; }
        public Size TabIconSize { get; set; }
    }

    public class TabPageCollection
    {
        private readonly System.Windows.Forms.TabControl tabs;

        internal TabPageCollection(System.Windows.Forms.TabControl tabs)
        {
            this.tabs = tabs;
        }

        public int Count
        {
            get { return tabs.TabPages.Count; }
        }

        /// <summary>
        /// Shows form inside a new tab page and selects it.
        /// </summary>
        public void Add(Form form)
        {
            TabPage page = new TabPage(form.Text);
            form.TopLevel = false;
            form.FormBorderStyle = FormBorderStyle.None;
            form.Dock = DockStyle.Fill;
            page.Controls.Add(form);
            form.TextChanged += (s, e) => page.Text = form.Text;
            form.Disposed += (s, e) => tabs.TabPages.Remove(page);
            tabs.TabPages.Add(page);
            tabs.SelectedTab = page;
            form.Show();
        }
    }
}
