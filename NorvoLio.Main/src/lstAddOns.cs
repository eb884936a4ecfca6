/*
 * Panel that holds a selected AddOnItem and raises IndexChanged when OnIndexChanged is called.
 */
using System;
using System.Windows.Forms;
using NorvoLio.Main;

public class lstAddOns : Panel {
    public AddOnItem SelectedAddOn;
    public event EventHandler IndexChanged;
    
    public void OnIndexChanged() {
        // Copied to a local so the null check and the call use the same delegate.
        EventHandler h = IndexChanged;
        if (h != null) h(this, EventArgs.Empty);
    }
}
