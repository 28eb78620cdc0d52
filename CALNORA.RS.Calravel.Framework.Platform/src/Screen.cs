/*
 * Works out a client rectangle from Width and Height values in the current user's registry, falls
 * back to the system working area when they are missing, and caches the result for later calls. It
 * also grabs any screen region into a bitmap. When a watermark has been set, it tiles that
 * watermark over the capture, treating the watermark's top-left pixel colour as transparent. It
 * then scales the result to 90% and saves it as JPEG. Capture and lookup failures are logged
 * rather than thrown.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using OpenNETCF.Drawing;
using OpenNETCF.Windows.Forms;
using Microsoft.Win32;
using CALNORA.RS.Calravel.Framework.Utilities;

namespace CALNORA.RS.Calravel.Framework.Platform
{
	public static class Screen  
    {
        #region public members

        /// <summary>
        /// Returns the client area, taken from the stored screen settings or, failing that, the system working area
        /// </summary>
        public static Rectangle ClientArea
        {
	        get 
	        { 
                // The lookup runs only while the cached rectangle is empty, so later registry
                // changes are not picked up once a size has been stored.
                if( c_rectScreen.IsEmpty )
                {
                    bool bUseDefaultSK = false ;
                    try
                    {
                        // The scan needs at least two values under the key; otherwise, or if the
                        // key is absent, the working area is used.
                        using( RegistryKey RKScreenInfo = Registry.CurrentUser.OpenSubKey( @"Software\CMCCalravel\Framework\Screen" ) )
                        if( null != RKScreenInfo && RKScreenInfo.ValueCount >= 2 )
                        {
                            bool bWidthFound = false ;
                            bool bHeightFound = false ;
                            string[] rgnames = RKScreenInfo.GetValueNames() ;

                            // The value is unboxed with an int cast, so a Width or Height stored
                            // as a string throws here and lands in the catch, giving the fallback.
                            for( int i = 0 ; i < rgnames.Length ; ++i )
                            {
                                if( "Width" == rgnames[ i ] )
                                {
                                    c_rectScreen.Width = (int)RKScreenInfo.GetValue("Width" ) ;
                                    bWidthFound = true ;
                                }
                                if( "Height" == rgnames[ i ] )                            
                                {
                                    c_rectScreen.Height = (int)RKScreenInfo.GetValue("Height" ) ;                            
                                    bHeightFound = true ;
                                }
                            }
                            // Both values must be present; with only Width=480 found, the partly
                            // filled rectangle is replaced wholesale by the working area below.
                            bUseDefaultSK = !(bWidthFound && bHeightFound) ;
                        }
                        else
                        {
                            bUseDefaultSK = true ;
                        }
                    }
                    catch (Exception exc)
                    {
                        Log.Instance().Info("Screen.ClientArea: Exception: {0}", exc.Message);
                        bUseDefaultSK = true ;
                    }
                    catch
                    {
                        Log.Instance().Info("Screen.ClientArea: Non-CLS compliant exception!");
                        bUseDefaultSK = true ;
                    }

                    if( bUseDefaultSK )
                    {                
                        // Assigning the whole working area also resets any Width already copied
                        // from the registry, and its X and Y offsets apply only on this path.
                        c_rectScreen = SystemInformation2.WorkingArea;
                    }
                }
                // A registry origin is always 0,0. If both stored values are 0, the rectangle
                // stays empty and the registry is read again on the next access.
                return c_rectScreen;
	        }
        }

        /// <summary>
        /// true if SIP is currently enabled
        /// </summary>
        public static bool IsSIPEnabled
        {
            // Plain stored flag; setting it has no other effect in this class.
            get { return c_bIsSIPEnabled;}
            set { c_bIsSIPEnabled = value;}
        }

        /// <summary>
        /// Sets the bitmap to be the foreground watermark for the captured screen
        /// If not set, no watermark will be added to the captured image
        /// </summary>
        /// <param name="bmpWaterMark">A masked image to be used as a watermark</param>
        public static void SetWaterMark(Bitmap bmpWaterMark)
        {
            // The reference is kept and used by every later capture; passing null turns the
            // watermark off, and Screen never disposes it.
            c_bmpWatermark = bmpWaterMark;
        }

        /// <summary>
        /// Creates a resample of the source bitmap with the given dimensions
        /// </summary>
        private static Bitmap Resize(Bitmap bmpSource , int nDestWidth , int nDestHeight )
        {
            // The whole source is stretched onto the destination, so differing aspect ratios
            // distort the image; the caller must dispose the returned bitmap.
            Rectangle rectSource = new Rectangle( 0 , 0 , bmpSource.Width , bmpSource.Height ) ;
            Rectangle rectDest = new Rectangle( 0 , 0 , nDestWidth , nDestHeight ) ;

            Bitmap bmpDest = new Bitmap( nDestWidth , nDestHeight ) ;

            using ( Graphics g = Graphics.FromImage( bmpDest ) )
            {
                g.DrawImage( bmpSource , rectDest , rectSource , GraphicsUnit.Pixel ) ;
            }
            return bmpDest ;
        }

        /// <summary>
        /// Captures the specified screen area ( in device native resolution ) and saves the image to file
        /// </summary>
        public static void CaptureScreenImage( string strFilename , Rectangle rectScreen )
        {
            // Every failure, including a zero-size rectangle or an unwritable path, is only
            // logged, so callers cannot tell whether a file was written.
            try
            {
                using ( Bitmap bmpWork = new Bitmap( rectScreen.Width , rectScreen.Height ) )
                {
                    using ( Graphics g = Graphics.FromImage( bmpWork ) )
                    {
                        using (GraphicsEx gr2 = GraphicsEx.FromGraphics(g))
                        {
                            // Screen pixels starting at the region's X,Y are copied into the
                            // bitmap's top-left corner.
                            gr2.CopyFromScreen(rectScreen.X, rectScreen.Y, 0, 0, rectScreen.Size, CopyPixelOperation.SourceCopy);
                            if ( null != c_bmpWatermark )
                            {
                                using ( Bitmap bmpTextured = new Bitmap( rectScreen.Width , rectScreen.Height ) )
                                {
                                    using ( Graphics gttd = Graphics.FromImage( bmpTextured ) )
                                    {
                                        // The texture brush repeats the watermark across the full
                                        // capture, whatever its own size.
                                        using ( TextureBrush tb = new TextureBrush( c_bmpWatermark ) )
                                        {
                                            using (ImageAttributes iA = new ImageAttributes())
                                            {
                                                // Every pixel matching the watermark's top-left
                                                // colour is keyed out, so the capture shows through
                                                // wherever that colour appears.
                                                Color cTransparent = c_bmpWatermark.GetPixel(0, 0);
                                                iA.SetColorKey(cTransparent, cTransparent);

                                                gttd.FillRectangle(tb, 0, 0, rectScreen.Width, rectScreen.Height);
                                                g.DrawImage(bmpTextured, new Rectangle(0, 0, rectScreen.Width, rectScreen.Height),
                                                    0, 0, rectScreen.Width, rectScreen.Height, GraphicsUnit.Pixel, iA);
                                            }
                                        }   
                                    }
                                }                            
                            }                        

                            // Both sides are scaled to 90% with truncation: 480x640 becomes
                            // 432x576, and a width of 241 gives 216.
                            using (Bitmap bmpResized = Resize(bmpWork, ((int)(bmpWork.Width * .9)), ((int)(bmpWork.Height * .9))))
                            {
                                bmpResized.Save(strFilename, ImageFormat.Jpeg);
                            }
                       }
                    }
                }
            }
            catch( Exception exc )
            {
                Log.Instance().Err( exc ) ;
            }
        }

        /// <summary>
        /// Captures the SDK client area ( the available work area after the SDK tray has been calculated ) and saves
        /// the image to file
        /// </summary>
        public static void CaptureScreenImage( string strFilename )
        {
            // Reads ClientArea, so the first capture may trigger the registry lookup and cache the
            // rectangle.
            CaptureScreenImage( strFilename , ClientArea ) ;
        }
        #endregion        

        #region private members
        private static Bitmap c_bmpWatermark = null;
        private static bool c_bIsSIPEnabled = false ;
        /// <summary>
        /// An empty rectangle signals that the client area has not yet been resolved.
        /// </summary>
        private static Rectangle c_rectScreen = Rectangle.Empty ;
        #endregion
	}
}
