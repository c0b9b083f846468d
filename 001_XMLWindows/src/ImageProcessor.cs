/*
 * Downloads the images listed in a table's Url column into a folder, one row after another. Rows
 * whose file already exists are skipped, and each new image is saved as a JPEG that fits 300x300.
 * GetImages builds each target name with getFilename and calls GetImage to fetch, resize and save
 * the image. It raises ImagesDownloaded once the loop ends. The instance's preserveAspectRatio
 * decides whether ResizeImage keeps proportions.
 */
using System;
using System.Data;
using System.Drawing;
using System.IO;
using System.Net;
using System.Threading.Tasks;

public class ImageProcessor
{
    public delegate void ImagesDownloadedEventHandler();
    public event ImagesDownloadedEventHandler ImagesDownloaded;

    public bool preserveAspectRatio { get; set; } = true;

    public static string getFilename(string ImageUrl)
    {
        ImageUrl = ImageUrl.ToLower();
        ImageUrl = ImageUrl.Replace("http://", "");
        ImageUrl = ImageUrl.Replace("https://", "");
        ImageUrl = ImageUrl.Replace(".", "_");
        ImageUrl = ImageUrl.Replace("/", "_");

        ImageUrl = ImageUrl + ".jpg";

        return ImageUrl;
    }

    public void GetImages(string domain, DataTable dt, string targetFolder)
    {
        int rc = dt.Rows.Count;
        // A MaxDegreeOfParallelism of 1 makes Parallel.For handle the rows one at a time.
        ParallelOptions options = new ParallelOptions
        {
            MaxDegreeOfParallelism = 1,
        };

        _ = Parallel.For(0, rc, options, i => {
            var ImageUrl = dt.Rows[i]["Url"].ToString();

            var destpath = getFilename(ImageUrl);
            // targetFolder is joined by plain concatenation, so it must end with a path separator.
            destpath = targetFolder + destpath;

            if (!File.Exists(destpath))
            {
                GetImage(ImageUrl, destpath);
            }
        });

        // Raised after every row has been handled, whether or not each download succeeded.
        ImagesDownloaded?.Invoke();
    }

    /// <summary>
    /// Returns true once the image is downloaded, decoded, shrunk to fit 300x300 and written as a
    /// JPEG to Target. Any exception in those steps yields false.
    /// </summary>
    public bool GetImage(string Source, string Target)
    {
        using (var wc = new WebClient())
        try
        {
            using (var im = Image.FromStream(new MemoryStream(wc.DownloadData(Source))))
            {
                var siz = new Size(300, 300);
                using (var i2 = ResizeImage(im, siz, preserveAspectRatio))
                {
                    i2.Save(Target, System.Drawing.Imaging.ImageFormat.Jpeg);
                }
            }
        }
        catch (Exception)
        {
            return false;
        }

        return true;
    }

    /// <summary>
    /// Images that fit within size keep their dimensions. Larger ones scale by the smaller of the
    /// width and height ratios, or stretch to exactly size when preserveAspectRatio is false. For
    /// example, 600x400 into 300x300 gives ratios 0.5 and 0.75, so 0.5 is used and the result is
    /// 300x200.
    /// </summary>
    public static Image ResizeImage(Image image, Size size, bool preserveAspectRatio = true)
    {
        int newWidth;
        int newHeight;
        int originalWidth = image.Width;
        int originalHeight = image.Height;
        // Resizing happens when either dimension exceeds its limit.
        if (originalHeight > size.Height | originalWidth > size.Width)
        {
            if (preserveAspectRatio)
            {
                float percentWidth = (float)size.Width / (float)originalWidth;
                float percentHeight = (float)size.Height / (float)originalHeight;
                float percent = percentHeight < percentWidth ? percentHeight : percentWidth;
                newWidth = (int)Math.Round(originalWidth * percent);
                newHeight = (int)Math.Round(originalHeight * percent);
            }
            else
            {
                newWidth = size.Width;
                newHeight = size.Height;
            }
        }
        else
        {
            newWidth = originalWidth;
            newHeight = originalHeight;
        }
        // The caller owns and must dispose the returned Bitmap. The source image is left to its
        // owner.
        Image newImage = new Bitmap(newWidth, newHeight);
        using (Graphics graphicsHandle = Graphics.FromImage(newImage))
        {
            graphicsHandle.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
            // The gray fill shows only where the drawn image leaves the canvas uncovered, such as
            // under transparent source pixels.
            graphicsHandle.Clear(Color.Gray);
            graphicsHandle.DrawImage(image, 0, 0, newWidth, newHeight);
        }
        return newImage;
    }
}
