// Stand-in for a PDF page renderer: it draws no page, it writes a blank white JPEG of the page's shape.
using System.Drawing;
using System.Drawing.Imaging;

namespace PdfThumbnail
{
    public static class Thumbnail
    {
        public static void Save(string pdfFile, int page, string imageFile, int width, int height)
        {
            using (var b = new Bitmap(width, height))
            {
                using (var g = Graphics.FromImage(b)) g.Clear(Color.White);
                b.Save(imageFile, ImageFormat.Jpeg);
            }
        }
    }
}
