namespace XML_Windows.Properties
{
    /// <summary>
    /// The program's resources. The Spider button's art is missing, so its image is a blank 16×16
    /// placeholder.
    /// </summary>
    internal static class Resources
    {
        internal static System.Drawing.Bitmap Index_8287_16x
        {
            get { return new System.Drawing.Bitmap(16, 16); }
        }
    }
}
