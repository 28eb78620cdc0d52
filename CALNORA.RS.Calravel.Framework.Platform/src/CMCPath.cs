namespace CALNORA.RS.Calravel.Framework.Platform
{
    using System;
    using System.IO;
    using System.Reflection;
    using System.Windows.Forms;
    using CALNORA.RS.Calravel.Framework.Platform;   
    using CALNORA.RS.Calravel.Framework.Utilities;

    /// <summary>
    /// Default path for user and application files.
    /// </summary>
    public sealed class CMCPath : IDisposable
    {
        private string m_strUserPath = @"\Internal Disk\System";
        private string m_strResourcesPath = @"\Internal Disk\System\Resources";

        /// <summary>Path smart interface.</summary>        
        /// <returns>Instance</returns>
        [System.Diagnostics.DebuggerHidden]
        public static CMCPath Instance()
        {
            return Singleton<CMCPath>.Instance();
        }
        
        /// <summary>Disposer.</summary>
        public void Dispose()
        {
        }

        /// <summary>
        /// The path to the directory containing the applications' assemblies
        /// </summary>
        public static string AppPath
        {
            get
            {
                return Path.GetDirectoryName(new Uri(Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath);
            }
        }
        
        /// <summary>The path to the directory containing the user files</summary>        
        public static string UserPath
        {
            get
            {
                return Instance().m_strUserPath;
            }
            
            set
            {
                Instance().m_strUserPath = value;
            }
        }
        
        /// <summary>The path to the directory containing the resource files</summary>        
        public static string ResourcesPath
        {
            get
            {
                return Instance().m_strResourcesPath;
            }
            
            set
            {
                Instance().m_strResourcesPath = value;
            }
        }

        /// <summary>Get the filename subdirectory in the AppPath</summary>
        /// <param name="strPath">filename</param>
        /// <returns>combined path</returns>
        public static string CombineWithAppPath(string strPath)
        {
            return Path.Combine(AppPath, strPath);
        }

        /// <summary>Get the filename subdirectory in the UserPath</summary>
        /// <param name="strPath">filename</param>
        /// <returns>combined path</returns>
        public static string CombineWithUserPath(string strPath)
        {
            return Path.Combine(UserPath, strPath);
        }

        /// <summary>Get the filename subdirectory in the ResourcesPath</summary>
        /// <param name="strPath">filename</param>
        /// <returns>combined path</returns>
        public static string CombineWithResourcesPath(string strPath)
        {
            return Path.Combine(ResourcesPath, strPath);
        }
        
        /// <summary>Constructor.</summary>
        private CMCPath()
        {
        }
    }
}
