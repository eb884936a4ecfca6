using System.Collections.Generic;
using System.Windows.Forms;

namespace NorvoLio.Main
{
    /// <summary>
    /// Panel that holds the DownloadItem rows of the download manager.
    /// </summary>
    public class lstDownload : Panel
    {
        public lstDownload()
        {
            AutoScroll = true;
        }

        /// <summary>
        /// The rows whose Selected is set.
        /// </summary>
        public List<DownloadItem> selectedItems
        {
            get
            {
                List<DownloadItem> items = new List<DownloadItem>();
                foreach (Control control in Controls)
                {
                    DownloadItem item = control as DownloadItem;
                    if (item != null && item.Selected)
                        items.Add(item);
                }
                return items;
            }
        }
    }
}
