// Stand-in for PDF4NET's image (O2S.Components.PDF4NET.Graphics.Shapes, a commercial library no registry serves):
// an image file loaded by PDFsharp (PNG, JPEG, BMP); a missing file throws.
using PdfSharp.Drawing;

namespace O2S.Components.PDF4NET.Graphics.Shapes
{
    public class PDFImage
    {
        internal readonly XImage Image;

        public PDFImage(string fileName)
        {
            Image = XImage.FromFile(fileName);
        }

        public PDFImage(string fileName, int index) : this(fileName)
        {
        }

        public double Width
        {
            get { return Image.PixelWidth; }
        }

        public double Height
        {
            get { return Image.PixelHeight; }
        }
    }
}
