// Stand-in for PDF4NET's document and page (O2S.Components.PDF4NET, a commercial library no registry serves):
// only what EvriRen calls; the PDF itself is written by the NuGet package PDFsharp.
using System;
using System.Collections.Generic;
using O2S.Components.PDF4NET.Graphics;
using PdfSharp;
using PdfSharp.Pdf;

namespace O2S.Components.PDF4NET
{
    public enum PDFPageSize { PDFPageSize_A4 }

    public enum PDFPageOrientation { PDFPageOrientation_Portrait, PDFPageOrientation_Landscape }

    public class PDFDocument
    {
        private readonly PdfDocument document = new PdfDocument();
        private readonly List<PDFPage> pages = new List<PDFPage>();

        public PDFPage AddPage()
        {
            var page = new PDFPage(document.AddPage());
            pages.Add(page);
            return page;
        }

        public void Save(string fileName)
        {
            foreach (var page in pages)
                page.CloseCanvas();
            document.Save(fileName);
        }
    }

    public class PDFPage
    {
        private readonly PdfPage page;
        private PDFCanvas canvas;

        internal PDFPage(PdfPage page)
        {
            this.page = page;
        }

        public PDFPageSize Size
        {
            set { page.Size = (PageSize)Enum.Parse(typeof(PageSize), value.ToString().Substring("PDFPageSize_".Length)); }
        }

        public PDFPageOrientation Orientation
        {
            set { page.Orientation = (PageOrientation)Enum.Parse(typeof(PageOrientation), value.ToString().Substring("PDFPageOrientation_".Length)); }
        }

        public PDFCanvas Canvas
        {
            get { return canvas ?? (canvas = new PDFCanvas(page)); }
        }

        internal void CloseCanvas()
        {
            if (canvas != null)
                canvas.Close();
        }
    }
}
