// Stand-in for OpenNETCF.Drawing.GraphicsEx (OpenNETCF Smart Device Framework):
// forwards to System.Drawing.Graphics.
using System;
using System.Drawing;

namespace OpenNETCF.Drawing
{
    public sealed class GraphicsEx : IDisposable
    {
        private readonly Graphics m_clsGraphics;

        private GraphicsEx(Graphics clsGraphics)
        {
            m_clsGraphics = clsGraphics;
        }

        public static GraphicsEx FromGraphics(Graphics clsGraphics)
        {
            return new GraphicsEx(clsGraphics);
        }

        public void CopyFromScreen(int nSourceX, int nSourceY, int nDestinationX, int nDestinationY, Size stcBlockRegionSize, CopyPixelOperation eCopyPixelOperation)
        {
            m_clsGraphics.CopyFromScreen(nSourceX, nSourceY, nDestinationX, nDestinationY, stcBlockRegionSize, eCopyPixelOperation);
        }

        /// <summary>The Graphics stays its creator's to dispose.</summary>
        public void Dispose()
        {
        }
    }
}
