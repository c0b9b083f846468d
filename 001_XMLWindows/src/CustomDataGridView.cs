/*
 * Grid that keeps its vertical scroll bar shown. Whenever the bar hides itself, the handler places
 * it on the right edge below the caption band and shows it again.
 */
using System.Windows.Forms;

public class CustomDataGridView : DataGridView
{
    private const int CAPTIONHEIGHT = 21;
    private const int BORDERWIDTH = 2;

    public CustomDataGridView()
    {
        VerticalScrollBar.Visible = true;
        VerticalScrollBar.VisibleChanged += new System.EventHandler(ShowScrollBars);
    }

    private void ShowScrollBars(object sender, System.EventArgs e)
    {
        if (!VerticalScrollBar.Visible)
        {
            var scrollWidth = VerticalScrollBar.Width;
            // The bar sits BORDERWIDTH in from the right edge and starts CAPTIONHEIGHT down. For
            // example, a 400-wide client and a 17-wide bar give x = 381.
            VerticalScrollBar.Location = new System.Drawing.Point(ClientRectangle.Width - scrollWidth - BORDERWIDTH, CAPTIONHEIGHT);
            VerticalScrollBar.Size = new System.Drawing.Size(scrollWidth, ClientRectangle.Height - CAPTIONHEIGHT - BORDERWIDTH);
            VerticalScrollBar.Show();
        }
    }
}
