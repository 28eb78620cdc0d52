using System;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;
using CALNORA.RS.Calravel.Framework.Platform;

namespace CALNORA.RS.Calravel.Framework.Utilities
{
    /// <summary>Factory for common font sizes.
    ///
    /// Replaces the DotNet Compact Framework control AutoScaleDimensions
    /// which doesn't auto scale when running on a device with a high res display.
    /// 
    /// Automatically scales when the display changes, or when a culture switch alters 
    /// the language.
    /// </summary>
    public sealed class FontFactory : IDisposable
    {
        private const string k_strChineseFont = "MS Hei";
        private const string k_strChineseFontFilename = @"\Windows\MSHei.ttf";
        private const string k_strDefaultFontFilename = @"\Windows\Tahoma.ttf";
        
        private Label m_ctlDefault = new Label();
        private float m_fFontSize;
        private string m_strFontName;

        /// <summary>
        /// Font smart interface.
        /// </summary>
        /// <returns>Instance</returns>
        [DebuggerHidden]
        public static FontFactory Instance()
        {
            return Singleton<FontFactory>.Instance();
        }
        
        /// <summary>Disposer.</summary>            
        public void Dispose()
        {
            DisposeUtility.SafeDispose(m_ctlDefault);
            m_ctlDefault = null;
            
            LocalisationManager.Instance().LocaleChangedEvent -= OnLocaleChanged;
        }

        /// <summary>
        /// Font of the current screen size with normal style.
        /// </summary> 
        /// <returns>Normal font of current screen dim</returns>           
        public static Font CreateFont()
        {
            return CreateFont(FontStyle.Regular);
        }
        
        /// <summary>
        /// Font of the current screen size with the specified style.
        /// </summary>
        /// <param name="eStyle">Font style flag</param>  
        /// <returns>Style font of current screen dim</returns>     
        public static Font CreateFont(FontStyle eStyle)
        {
            return CreateFont(Instance().m_fFontSize, eStyle);
        }

        /// <summary>
        /// Font of the specified size with normal style.
        /// </summary>
        /// <param name="fSize">Font size</param> 
        /// <returns>Font of specified size and normal style</returns>             
        public static Font CreateFont(float fSize)
        {
            return CreateFont(fSize, FontStyle.Regular);
        }
        
        /// <summary>
        /// Font of the specified size with the specified style.
        /// </summary>
        /// <param name="fSize">Font size</param>
        /// <param name="eStyle">Font style flag</param> 
        /// <returns>Font of specified size and style</returns>                 
        public static Font CreateFont(float fSize, FontStyle eStyle)
        {
            return new Font(Instance().m_strFontName, fSize, eStyle);
        }

        /// <summary>Symbol used to identify a Chinese font</summary>         
        public static string ChineseFont
        {
            get
            {
                return k_strChineseFont;
            }
        }

        /// <summary>Full filename of the Chinese font </summary> 
        public static string ChineseFontFilename
        {
            get
            {
                return k_strChineseFontFilename;
            }
        }

        /// <summary>Get the name of the default font</summary>        
        public string DefaultFont
        {
            get
            {
                return m_ctlDefault.Font.Name;
            }
        }

        /// <summary>Get the full filename of the font</summary>        
        public static string DefaultFontFilename
        {
            get
            {
                return k_strDefaultFontFilename;
            }
        }

        /// <summary>Determines the font to use from the specified locale name.</summary>
        /// <returns>Name of the font</returns>
        private string GetFontNameForLanguage()
        {
            string strFontName;
            
            if (LocalisationManager.Instance().CultureName == LocalisationManager.ChinaChineseCulture)
            {
                strFontName = ChineseFont;
            }
            else
            {
                strFontName = DefaultFont;
            }
            
            return strFontName;
        }

        /// <summary>Scales the font based on current screen dimensions.</summary>
        /// <returns>Suggested font size</returns>
        private float GetFontSizeForCurrentScreen()
        {
            float fFontSize;
            Rectangle clsSize = Platform.Screen.ClientArea;
            
            if ((clsSize.Width == 480 && clsSize.Height == 272) || // CW1200
                (clsSize.Width == 320 && clsSize.Height == 240)) // CW1100
            {
                fFontSize = m_ctlDefault.Font.Size; // no need to scale
            }
            else if (clsSize.Width == 800 && clsSize.Height == 480)  // CW1500
            { 
                fFontSize = m_ctlDefault.Font.Size * 1.667f;
            }
            else if (clsSize.Width == 640 && clsSize.Height == 480)  // CW1600
            { 
                fFontSize = m_ctlDefault.Font.Size * 1.333f;
            }
            else
            { 
                // Use default font and log instance
                fFontSize = m_ctlDefault.Font.Size;
                Log.Instance().Err("Unsupported screen size: {0}x{1}", clsSize.Width, clsSize.Height);
            }
            
            return fFontSize;
        }
        
        /// <summary>Constructor</summary>
        private FontFactory()
        {
            m_fFontSize = GetFontSizeForCurrentScreen();
            m_strFontName = GetFontNameForLanguage();
            
            LocalisationManager.Instance().LocaleChangedEvent += OnLocaleChanged;
        }
        
         /// <summary>Callback to handle the culture being changed.</summary>
         /// <param name="strCulture">New culture info</param>
        private void OnLocaleChanged(string strCulture)
        {
            m_strFontName = GetFontNameForLanguage();
        }
    }
}
