using System.Configuration;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;

namespace bhtaFramework
{
    /// <summary>
    /// The program's settings that the business objects and the socket server read.
    /// </summary>
    public class bhtaFramework
    {
        /// <summary>The address of the server that holds the applications' databases (setting SupportURL).</summary>
        public string SupportURL
        {
            get { return ConfigurationManager.AppSettings["SupportURL"] ?? ""; }
        }

        /// <summary>The decimal separator of the running culture.</summary>
        public string DecimaSeperator
        {
            get { return CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator; }
        }
    }

    /// <summary>
    /// Draws on a picture: text, filled shapes and other pictures, and gives the result back as PNG bytes.
    /// </summary>
    public class ImageHandler
    {
        private Bitmap _CurrentBitmap;

        public void ByteArrayToCurrentBitmap(byte[] picture)
        {
            using (MemoryStream ms = new MemoryStream(picture))
            using (Image image = Image.FromStream(ms))
                _CurrentBitmap = new Bitmap(image);
        }

        /// <summary>Style is a FontStyle name ("Bold"); colours are colour names; a BackColour fills the text's box.</summary>
        public void InsertText(string text, int x, int y, string fontName, float size, string style, string colour, string BackColour)
        {
            using (Graphics g = Graphics.FromImage(_CurrentBitmap))
            using (Font font = new Font(fontName, size, (FontStyle)System.Enum.Parse(typeof(FontStyle), style)))
            {
                if (BackColour.Length > 0)
                    g.FillRectangle(new SolidBrush(Color.FromName(BackColour)), new RectangleF(new PointF(x, y), g.MeasureString(text, font)));
                g.DrawString(text, font, new SolidBrush(Color.FromName(colour)), x, y);
            }
        }

        /// <summary>Shape is "FilledRectangle" or "FilledEllipse".</summary>
        public void InsertShape(string shape, int x, int y, int width, int height, string colour)
        {
            using (Graphics g = Graphics.FromImage(_CurrentBitmap))
            using (SolidBrush brush = new SolidBrush(Color.FromName(colour)))
            {
                if (shape == "FilledEllipse")
                    g.FillEllipse(brush, x, y, width, height);
                else
                    g.FillRectangle(brush, x, y, width, height);
            }
        }

        public void InsertImage(byte[] picture, int x, int y)
        {
            using (MemoryStream ms = new MemoryStream(picture))
            using (Image image = Image.FromStream(ms))
            using (Graphics g = Graphics.FromImage(_CurrentBitmap))
                g.DrawImage(image, x, y, image.Width, image.Height);
        }

        public byte[] CurrentBitmapToByteArray()
        {
            using (MemoryStream ms = new MemoryStream())
            {
                _CurrentBitmap.Save(ms, ImageFormat.Png);
                return ms.ToArray();
            }
        }
    }
}
