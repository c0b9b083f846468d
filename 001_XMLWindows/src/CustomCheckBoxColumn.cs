/*
 * Checkbox grid column holding two images; each CellTemplate read returns a new
 * CustomCheckBoxCell.
 */
using System.Drawing;
using System.Windows.Forms;

public class CustomCheckBoxColumn : DataGridViewCheckBoxColumn
{
    public Image IconTrue;
    public Image IconFalse;

    public override DataGridViewCell CellTemplate
    {
        get
        {
            return new CustomCheckBoxCell();
        }
    }
}
