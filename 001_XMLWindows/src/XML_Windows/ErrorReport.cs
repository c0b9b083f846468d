using System.Windows.Forms;

namespace XML_Windows
{
    /// <summary>
    /// The dialog that Helpers.SendError opens: it shows the error message and closes on OK.
    /// </summary>
    class ErrorReport : Form
    {
        private TextBox txtMessage = new TextBox { Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Both, Dock = DockStyle.Fill };

        public string errorMessage
        {
            get { return txtMessage.Text; }
            set { txtMessage.Text = value; }
        }

        public ErrorReport()
        {
            Button btnOk = new Button { Text = "OK", Dock = DockStyle.Bottom, DialogResult = DialogResult.OK };
            Text = "Error";
            Controls.Add(txtMessage);
            Controls.Add(btnOk);
            AcceptButton = btnOk;
        }
    }
}
