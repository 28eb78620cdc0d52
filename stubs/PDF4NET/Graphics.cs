// Stand-in for PDF4NET's drawing types (O2S.Components.PDF4NET.Graphics, a commercial library no registry serves):
// only what EvriRen calls, drawn with PDFsharp's XGraphics. Coordinates are points from the page's top left.
// Text is filled with the brush; the pen's outline around the glyphs is not drawn.
using System;
using O2S.Components.PDF4NET.Graphics.Fonts;
using O2S.Components.PDF4NET.Graphics.Shapes;
using PdfSharp.Drawing;
using PdfSharp.Drawing.Layout;
using PdfSharp.Pdf;

namespace O2S.Components.PDF4NET.Graphics
{
    public enum PDFTextAlign { PDFTextAlign_TopLeft, PDFTextAlign_TopCenter, PDFTextAlign_TopRight }

    public enum PDFKeepAspectRatio { PDFKeepAspectRatio_No }

    public enum PDFContentMirroring { PDFContentMirroring_None }

    public class PDFRgbColor
    {
        internal readonly XColor Color;

        public PDFRgbColor(int red, int green, int blue)
        {
            Color = XColor.FromArgb(red, green, blue);
        }
    }

    public class PDFPen
    {
        public PDFPen(PDFRgbColor color, double width)
        {
        }
    }

    public class PDFBrush
    {
        internal readonly XSolidBrush Brush;

        public PDFBrush(PDFRgbColor color)
        {
            Brush = new XSolidBrush(color.Color);
        }
    }

    public class PDFTextFormatOptions
    {
        public PDFTextAlign Align { get; set; }
    }

    public class PDFCanvas
    {
        private readonly XGraphics graphics;

        internal PDFCanvas(PdfPage page)
        {
            graphics = XGraphics.FromPdfPage(page);
        }

        /// <summary>
        /// Here the angle argument is ignored and text is always drawn level, unlike PDF4NET, which
        /// turns it by that angle.
        /// </summary>
        public void DrawText(string text, PDFFontBase font, PDFPen pen, PDFBrush brush,
            double x, double y, double angle, PDFTextAlign align)
        {
            var format = (XStringFormat)typeof(XStringFormats)
                .GetProperty(align.ToString().Substring("PDFTextAlign_".Length)).GetValue(null, null);
            graphics.DrawString(text, font.Font, brush.Brush, x, y, format);
        }

        public void DrawTextBox(string text, PDFFontBase font, PDFPen pen, PDFBrush brush,
            double x, double y, double width, double height, PDFTextFormatOptions options)
        {
            var formatter = new XTextFormatter(graphics);
            formatter.Alignment = (XParagraphAlignment)Enum.Parse(typeof(XParagraphAlignment),
                options.Align.ToString().Substring("PDFTextAlign_Top".Length));
            formatter.DrawString(text, font.Font, brush.Brush, new XRect(x, y, width, height));
        }

        /// <summary>
        /// Here the angle argument is ignored and the image is never turned, unlike PDF4NET; the
        /// image is stretched to fill width by height.
        /// </summary>
        public void DrawImage(PDFImage image, double x, double y, double width, double height,
            double angle, PDFKeepAspectRatio keepAspectRatio, PDFContentMirroring mirroring)
        {
            graphics.DrawImage(image.Image, x, y, width, height);
        }

        internal void Close()
        {
            graphics.Dispose();
        }
    }
}
