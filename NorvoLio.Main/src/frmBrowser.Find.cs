/*
 * Implements the find bar for the hosted page. FindBefore and FindNext turn the Match case and
 * Whole word checkboxes into an MSHTML search flag. Each takes a text range from the page's
 * current selection, searches backwards from its start or forwards from its end, and selects the
 * match so the next call continues from there. The previous and next buttons pass the bar's text
 * and wbBrowser to them, and a failed search shows a message and returns false.
 */
using mshtml;
using System;
using System.Windows.Forms;

namespace NorvoLio.Main
{
    public partial class frmBrowser : Form
    {
        public ToolStrip searchBar;

        private ToolStripTextBox txtSearchBar;
        private ToolStripButton btnFindPrevious;
        private ToolStripButton btnFindNext;
        private ToolStripSeparator toolStripSeparator1;
        private ToolStripCheckedBox chkMatchCase;
        private ToolStripCheckedBox chkWholeWordOnly;
        private ToolStripButton closeFind;

        public bool FindBefore(string text, WebBrowser webBrowser1)
        {
            // The flags combine as bits, 2 for whole word and 4 for match case, so both checked
            // gives 6 and neither gives 0.
            int flags = 0;

            if (chkMatchCase.MyCheckBox.Checked && chkWholeWordOnly.MyCheckBox.Checked)
            {
                flags = 6;
            }
            else if (chkWholeWordOnly.MyCheckBox.Checked)
            {
                flags = 2;
            }
            else if (chkMatchCase.MyCheckBox.Checked)
            {
                flags = 4;
            }
            else
            {
                flags = 0;
            }

            if (webBrowser1.Document == null) return false; // no page yet, as in a new tab
            // The range starts as the current selection, so each search is relative to the last
            // match that was selected.
            IHTMLTxtRange textRange = (webBrowser1.Document.DomDocument as IHTMLDocument2).selection.createRange() as IHTMLTxtRange;
        
            // Collapsing to the start and passing a count of -1 searches backwards from the
            // selection, so repeated calls walk toward the top of the page.
            textRange.collapse(true);
            if (textRange.findText(text, -1, flags))
            {
                textRange.select();
                return true;
            }
            
            MessageBox.Show("Finished searching in the document","NorvoLio",MessageBoxButtons.OK,MessageBoxIcon.Warning);
            return false;
        }

        public bool FindNext(string text, WebBrowser webBrowser1)
        {
            int flags = 0;

            if (chkMatchCase.MyCheckBox.Checked && chkWholeWordOnly.MyCheckBox.Checked)
            {
                flags = 6;
            }
            else if (chkWholeWordOnly.MyCheckBox.Checked)
            {
                flags = 2;
            }
            else if (chkMatchCase.MyCheckBox.Checked)
            {
                flags = 4;
            }
            else
            {
                flags = 0;
            }

            if (webBrowser1.Document == null) return false; // no page yet, as in a new tab
            IHTMLTxtRange textRange = (webBrowser1.Document.DomDocument as IHTMLDocument2).selection.createRange() as IHTMLTxtRange;

            // Collapsing to the end of the selection keeps the current match out of the search,
            // and the count of 1000000 lets the search run up to that many characters forward.
            textRange.collapse(false);
            if (textRange.findText(text, 1000000, flags))
            {
                textRange.select();
                return true;
            }

            MessageBox.Show("Finished searching in the document", "NorvoLio", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            return false;
        }

        private void btnFindNext_Click(object sender,EventArgs e)
        {
            FindNext(txtSearchBar.Text, wbBrowser);
        }

        private void btnFindPrevious_Click(object sender, EventArgs e)
        {
            FindBefore(txtSearchBar.Text, wbBrowser);
        }

        private void closeFind_Click(object sender, EventArgs e)
        {
            searchBar.Visible = false;
        }

    }
}
