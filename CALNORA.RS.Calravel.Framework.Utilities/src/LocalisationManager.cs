using System;
using System.Collections.Generic;
using System.Linq;
using System.Resources;
using System.Globalization;
using System.Reflection;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.IO;

namespace CALNORA.RS.Calravel.Framework.Utilities
{
	/// <summary>
	/// Class to manage the retrieval of translated strings from resource file(s).
	/// </summary>
    public sealed class LocalisationManager : IDisposable
    {
        #region Type Declarations 
        public delegate void LocaleChangedEventHandler(string strCulture);
        #endregion

        #region Event Declarations
        public event LocaleChangedEventHandler LocaleChangedEvent;
        #endregion

        #region Constants
        private const string k_strInvalidStringIdPrefix = "xxx-";
        private const string k_strUSEnglishCulture = "en-US";
        private const string k_strChinaChineseCulture = "zh-CN";
        #endregion

        #region Member Variables
        private ResourceManager m_clsResourceManager;
        private CultureInfo m_clsCurrentCulture;
        private string m_strResourceDir = null;
        // Enum Dictionary
        private Dictionary<string, string> m_aclsEnumDictionary = new Dictionary<string, string>();
        #endregion

        #region Properties
        /// <summary>
        /// US English culture name.
        /// </summary>
        public static string USEnglishCulture
        {
            get
            {
                return k_strUSEnglishCulture;
            }
        }

        /// <summary>
        /// China Chinese culture name.
        /// </summary>
        public static string ChinaChineseCulture
        {
            get
            {
                return k_strChinaChineseCulture;
            }
        }

        /// <summary>
        /// Culture name of the current culture.
        /// Eg. en-US.
        /// </summary>
        public string CultureName
        {
            get
            {
                return m_clsCurrentCulture.Name;
            }
        }

        /// <summary>
        /// String that should be used to separate integral and decimal parts of a number.
        /// Eg. en-US => "."
        ///     fr-FR => ","
        /// </summary>
        public string DecimalSeparator
        {
            get
            {
                return m_clsCurrentCulture.NumberFormat.NumberDecimalSeparator;
            }
        }

        /// <summary>
        /// Symbol that should be used to indicate a negative number.
        /// Eg. en-US => "-"
        /// </summary>
        public string NegativeSign
        {
            get
            {
                return m_clsCurrentCulture.NumberFormat.NegativeSign;
            }
        }

        /// <summary>
        /// Is there are "file" resource manager running, then this will
        /// return the path of the ".resources" file
        /// </summary>
        public string ResourceDir
        {
            get { return m_strResourceDir; }
        }
        #endregion

        #region Construction / Destruction
        /// <summary>
        /// Get the localisation manager instance stored by the singleton.
        /// </summary>
        /// <returns>Localisation manager instance</returns>
        [DebuggerHidden]
        public static LocalisationManager Instance()
        {
            return Singleton<LocalisationManager>.Instance();
        }

        /// <summary>
        /// Default constructor
        /// </summary>
        private LocalisationManager()
        {
            // Default to invariant culture, so even if we mess up the initialisation, we will
            // still get some resources, albeit english ones :-(
            m_clsCurrentCulture = CultureInfo.InvariantCulture;
        }

        /// <summary>
        /// Releases all resources used by this instance.
        /// </summary>
        public void Dispose()
        {
        }
        #endregion

        #region Operations
        /// <summary>
        /// Initialise from embedded resources in the entry assembly
        /// </summary>
        /// <param name="strBaseName">Base name across culture versions</param>
        /// <param name="strCulture">Culture name</param>
        public bool InitForEmbeddedResources(string strBaseName, string strCulture)
        {
            bool bReturn = false;
            try
            {
                Log.Instance().Info("Initialising resources {0}", strBaseName);

                m_clsResourceManager = new ResourceManager(strBaseName, Assembly.GetCallingAssembly());

                bReturn = SetCulture(strCulture);
            }
            catch (Exception clsException)
            {
                bReturn = false;
                Log.Instance().Err(clsException);
            }

            return bReturn;
        }

        /// <summary>
        /// Initialise from .resouces files in given directory
        /// </summary>
        /// <param name="strBaseName">Base name across culture versions</param>
        /// <param name="strCulture">Culture name</param>
        /// <param name="strResourceDir">Directory where .resources files exist</param>
        public bool InitForFileBasedResources(string strBaseName, string strCulture, string strResourceDir)
        {
            bool bReturn = false;
            try
            {
                // Check that there is a resource file for the culture
                string strResFnm = string.Format("{0}.{1}.resources", strBaseName, strCulture);
                strResFnm = Path.Combine(strResourceDir, strResFnm);
                if (!File.Exists(strResFnm))
                {
                    throw new ArgumentException(strResFnm + " doesn't exist");
                }

                Log.Instance().Info("Initialising resources {0}", strBaseName);

                m_clsResourceManager = ResourceManager.CreateFileBasedResourceManager(strBaseName, strResourceDir, null);
                m_strResourceDir = strResourceDir;
                
                bReturn = SetCulture(strCulture);
            }
            catch (Exception clsException)
            {
                bReturn = false;
                
                Log.Instance().Err(clsException);
            }

            return bReturn;
        }

        /// <summary>
        /// Set the culture to be used.
        /// </summary>
        /// <param name="strCulture">Culture name.  Eg. en-US, fr-FR.</param>
        public bool SetCulture(string strCulture)
        {
            bool bReturn = false;
            try
            {
                Log.Instance().Info("Setting culture = {0}", strCulture);
                m_clsCurrentCulture = new CultureInfo(strCulture);
                bReturn = true;

                if (LocaleChangedEvent != null)
                {
                    LocaleChangedEvent(strCulture);
                }
            }
            catch (Exception clsException)
            {
                Log.Instance().Err(clsException);
                bReturn = false;
            }

            return bReturn;
        }

        /// <summary>
        /// Return the curernt culture
        /// </summary>
        /// <returns></returns>
        public CultureInfo GetCulture()
        {
            return m_clsCurrentCulture;
        }

        /// <summary>
        /// Return the resource manager
        /// </summary>
        /// <returns></returns>
        public ResourceManager GetResourceManager()
        {
            return m_clsResourceManager;
        }

        /// <summary>
        /// Retrieve a translated string
        /// </summary>
        /// <param name="strName">Name of string to retrieve</param>
        /// <returns>Translated string, or invalid prefix if translation couldn't be found</returns>
        public string GetString(string strName)
        {
            string strValue;
            try
            {
                strValue = m_clsResourceManager.GetString(strName, m_clsCurrentCulture) ?? k_strInvalidStringIdPrefix + strName;
                Log.Instance().Info("Translated value of {0} = {1}", strName, strValue);
            }
            catch (Exception clsException)
            {
                Log.Instance().Err(clsException, "Failed to retrieve string {0}", strName);
                strValue = k_strInvalidStringIdPrefix + strName;
            }

            return strValue;
        }

        /// <summary>
        /// Retrieve a value for a give enumerator
        /// </summary>
        /// <param name="eValue">Enumerator to be translated</param>
        /// <returns>Translated value, or invalid prefix if translation couldn't be found</returns>
        public string GetEnumToString(Enum eValue)
        {            
            // Create dictionary key                     
            string strEnumKey = string.Format("{0}.{1}", eValue.GetType().FullName, eValue);
                                                            
            // Retrieve enumerator value
            string strValue;

            if (!m_aclsEnumDictionary.TryGetValue(strEnumKey, out strValue))
            {
                // If no enumerator val exists then
                // return invalid enumerator message
                strValue = k_strInvalidStringIdPrefix + strEnumKey;
            }

            return strValue;
        }

        /// <summary>
        /// Retrieve the enumerator name for a respective display value
        /// </summary>
        /// <param name="strDisplayString">Display string to be given the respective enum name</param>
        /// <returns>Name of enum, or empty enum if the value could not be found from display value</returns>
        public T GetEnumFromDisplayString<T>(string strDisplayString)
        {
            // Search for key containing given enumerator type and 
            // associated value
            var colQuery = from eItem in m_aclsEnumDictionary
                           where eItem.Value.Equals(strDisplayString)
                           select eItem;

            // Set return value
            T eReturn = default(T);
            
            // Extract result
            foreach(KeyValuePair<string, string> clsResultItem in colQuery)
            {
                // Ensure key is of the enumerator type
                if (clsResultItem.Key.Substring(0, clsResultItem.Key.LastIndexOf('.')) == typeof(T).FullName)
                {
                    // Extract key value
                    // eg [e_SomeEnum].[e_SomeEnumType]
                    string strKey = clsResultItem.Key.Substring(clsResultItem.Key.LastIndexOf('.') + 1);

                    // Convert key value to type enumerator
                    eReturn = (T)Enum.Parse(typeof(T), strKey, true);

                    // Stop - item retrieved
                    break;
                }
            }

            return eReturn;
        }
        
        /// <summary>
        /// Set the display string to a given Enum
        /// </summary>
        /// <param name="eSource">Source Enum</param>
        /// <param name="strValue">Display string</param>
        public void SetEnumDisplayString(Enum eSource, string strValue)
        {
            // Create dictionary key                     
            string strEnumKey = string.Format("{0}.{1}", eSource.GetType().FullName, eSource);

            // Ensure string is not null
            strValue = strValue ?? string.Empty;

            // Set/Update key/display string pair
            m_aclsEnumDictionary[strEnumKey] = strValue;
        }
        #endregion
    }


}
