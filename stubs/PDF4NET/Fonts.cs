// Stand-in for PDF4NET's fonts (O2S.Components.PDF4NET.Graphics.Fonts, a commercial library no registry serves):
// a TrueType font loaded from its file by PDFsharp and written as Unicode. Where the device's font file
// is not on this machine, Debian's DejaVu Sans (fonts-dejavu-core) stands in, and AR PL SungtiL GB
// (fonts-arphic-gbsn00lp, Chinese and Latin letters) for the Chinese SimSun.
using System.IO;
using PdfSharp.Drawing;
using PdfSharp.Fonts;
using PdfSharp.Pdf;

namespace O2S.Components.PDF4NET.Graphics.Fonts
{
    public abstract class PDFFontBase
    {
        internal XFont Font;
    }

    public class TrueTypeFont : PDFFontBase
    {
        private const string Latin = "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf";
        private const string Chinese = "/usr/share/fonts/truetype/arphic-gbsn00lp/gbsn00lp.ttf";

        static TrueTypeFont()
        {
            GlobalFontSettings.FontResolver = new FileFontResolver();
        }

        public TrueTypeFont(string fileName, double size, bool embed, bool subset)
        {
            if (!File.Exists(fileName))
                fileName = fileName.ToLowerInvariant().Contains("simsun") ? Chinese : Latin;
            Font = new XFont(fileName, size, XFontStyleEx.Regular, new XPdfFontOptions(PdfFontEncoding.Unicode));
        }

        /// <summary>The family name PDFsharp asks for is the font's file path.</summary>
        private class FileFontResolver : IFontResolver
        {
            public FontResolverInfo ResolveTypeface(string familyName, bool bold, bool italic)
            {
                return new FontResolverInfo(familyName);
            }

            public byte[] GetFont(string faceName)
            {
                return File.ReadAllBytes(faceName);
            }
        }
    }
}
