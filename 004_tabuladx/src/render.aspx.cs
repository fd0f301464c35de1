/*
 * Serves files through one of three query parameters: img as a JPEG thumbnail, doc as a PDF, and
 * txt as plain text. Each handler first calls isCollectionPath. That check reads every collection
 * config and accepts the path only if it equals, or lies under, one of the ';'-separated entries
 * in the named element (thumbnailfolder, folderpaths or lastlogfile). If the check fails, the
 * handler throws, and Page_Load replaces any output with an HTML-encoded error. Thumbnails are
 * scaled to a configured width with the aspect ratio kept, unless resizing is turned off in
 * appSettings.
 */
using System;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;


public partial class render : System.Web.UI.Page
{

    /// <summary>
    /// Initial values only; Page_Load overwrites these statics from appSettings on every request. A
    /// missing key converts to 0 or false. A value that fails to parse leaves whatever the previous
    /// request set.
    /// </summary>
    private static int resizeThumbnailWidth = 100;
    private static Boolean resizeThumbnails = true;

    // dummy statement which allows the project clean option in the IDE to work (and avoid file lock on the dll when deleting)
    public Boolean dummy()
    {

        return false;
    }



    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            // If the width parses but the boolean does not, the new width stays and
            // resizeThumbnails keeps its old value, because the catch swallows the error after the
            // first assignment.
            resizeThumbnailWidth = Convert.ToInt32(ConfigurationManager.AppSettings["resizeThumbnailWidth"]);
            resizeThumbnails = Convert.ToBoolean(ConfigurationManager.AppSettings["resizeThumbnails"]);
        }
        catch (Exception) { }

        // Only the first parameter present is handled, in the order img, doc, txt; img is taken
        // even when empty, while doc and txt must be non-empty.
        if (Request["img"] != null)
        {
            try
            {
                renderImage(Request["img"]);
            }
            catch (Exception ex)
            {
                // Clear discards any partly written image or file before the error text goes out
                // as HTML.
                Response.Clear();
                HttpContext.Current.Response.ContentType = "text/html";
                Response.Write("Could not render " + HttpUtility.HtmlEncode(Request["img"]));
                Response.Write("<BR>Error : " + HttpUtility.HtmlEncode(ex.Message));
                Response.End();
            }
        }
        else if (Request["doc"] != null && Request["doc"] != "")
        {
            try
            {
                renderDoc(Request["doc"]);
            }
            catch (Exception ex)
            {
                Response.Clear();
                HttpContext.Current.Response.ContentType = "text/html";
                Response.Write("Could not render " + HttpUtility.HtmlEncode(Request["doc"]));
                Response.Write("<BR>Error : " + HttpUtility.HtmlEncode(ex.Message));
                Response.End();
            }
        }
        else if (Request["txt"] != null && Request["txt"] != "")
        {
            try
            {
                renderTxt(Request["txt"]);
            }
            catch (Exception ex)
            {
                Response.Clear();
                HttpContext.Current.Response.ContentType = "text/html";
                Response.Write("Could not render " + HttpUtility.HtmlEncode(Request["txt"]));
                Response.Write("<BR>Error : " + HttpUtility.HtmlEncode(ex.Message));
                Response.End();
            }
        }


        // Ending here keeps page markup from being appended to file output; a request with no
        // recognised parameter gets an empty response.
        HttpContext.Current.Response.End();
    }


    public static void renderTxt(String txtdoc)
    {

        if (!isCollectionPath(txtdoc, "lastlogfile")) throw new ArgumentException("Not a log of any collection");
        HttpContext.Current.Response.ContentType = "text/plain";
        // The path is written to the response exactly as given once it has passed the collection
        // check.
        HttpContext.Current.Response.WriteFile(txtdoc);
    }

    public static void renderDoc(String doc)
    {

        if (!isCollectionPath(doc, "folderpaths")) throw new ArgumentException("Not in a folder of any collection");
        // The content type is always PDF, whatever the file actually holds.
        HttpContext.Current.Response.ContentType = "Application/pdf";

        HttpContext.Current.Response.WriteFile(doc);
    }


    public static void renderImage(String img)
    {
        if (!isCollectionPath(img, "thumbnailfolder")) throw new ArgumentException("Not in a thumbnail folder of any collection");
        if (resizeThumbnails)
        {
            int maxNewHeight;
            int imgWidth;
            int imgHeight;
            using (System.Drawing.Image orgImg = System.Drawing.Image.FromFile(img))
            {
            imgWidth = orgImg.Width;
            imgHeight = orgImg.Height;

            // Height keeps the aspect ratio: an 800x600 image at width 100 gives 100*600/800 = 75,
            // and the cast to int rounds any fraction down.
            maxNewHeight = (int)((float)resizeThumbnailWidth * (float)imgHeight / (float)imgWidth);

            HttpContext.Current.Response.ContentType = "image/jpeg";
            // The resized bitmap is always encoded as JPEG straight into the output stream, and
            // both images are disposed by the using blocks.
            using (System.Drawing.Image myImg = ImageResizer(orgImg, resizeThumbnailWidth, maxNewHeight))
                myImg.Save(HttpContext.Current.Response.OutputStream, ImageFormat.Jpeg);
            }
        }
        else
        {

            HttpContext.Current.Response.ContentType = "image/jpeg";
            HttpContext.Current.Response.WriteFile(img);
        }
    }


    public static System.Drawing.Image ImageResizer(System.Drawing.Image origImage, int intNewWidth, int intNewHeight)
        {

            // Draws the source stretched onto a new bitmap of exactly the requested size with
            // high-quality interpolation, smoothing, pixel offset and compositing; the caller owns
            // the returned image and must dispose it.
            System.Drawing.Image objImage = new System.Drawing.Bitmap(intNewWidth, intNewHeight);

            System.Drawing.Graphics objGraphics = System.Drawing.Graphics.FromImage(objImage);
            System.Drawing.Imaging.ImageCodecInfo[] objCodecInfo = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders();
            System.Drawing.Imaging.EncoderParameters objEncoderParameters = new System.Drawing.Imaging.EncoderParameters(1);

            objEncoderParameters.Param[0] = new System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 100L);
            objGraphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBilinear;
            objGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
            objGraphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality;
            objGraphics.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality;


            objGraphics.DrawImage(origImage, 0, 0, intNewWidth, intNewHeight);
            objGraphics.Dispose();

            return objImage;

        }

    // True when file is, or lies inside, one of the paths (';' between them) that a collection's config names under element.
    private static bool isCollectionPath(string file, string element)
    {
        string appDir = HttpContext.Current.Server.MapPath("collections.aspx");
        appDir = appDir.Substring(0, appDir.IndexOf(System.IO.Path.DirectorySeparatorChar + "collections.aspx"));
        // GetFullPath resolves relative segments such as .. before comparing, so a path that
        // climbs out of a folder is judged by where it really ends.
        string full = System.IO.Path.GetFullPath(file);
        foreach (string collectionDir in System.IO.Directory.GetDirectories(appDir + "\\collections"))
        {
            string collectionName = System.IO.Path.GetFileName(collectionDir);
            System.Xml.XmlDocument xml = new System.Xml.XmlDocument();
            xml.Load(appDir + "\\collections\\" + collectionName + "\\config_" + collectionName + ".xml");
            // The element must exist in every collection config; the search stops at the first
            // matching entry, and empty entries from a trailing ';' are skipped.
            foreach (string path in xml.SelectSingleNode("/collection/" + element).InnerText.Split(';'))
            {
                if (path == "") continue;
                // Trimming the trailing separator makes C:\docs\ and C:\docs compare equal.
                // Appending one in StartsWith keeps C:\docs2\file from counting as inside C:\docs.
                // Both checks ignore case.
                string folder = System.IO.Path.GetFullPath(path).TrimEnd(System.IO.Path.DirectorySeparatorChar);
                if (full.Equals(folder, StringComparison.OrdinalIgnoreCase) || full.StartsWith(folder + System.IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase))
                    return true;
            }
        }
        return false;
    }
}
