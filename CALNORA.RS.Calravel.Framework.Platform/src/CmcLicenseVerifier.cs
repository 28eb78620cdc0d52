namespace CALNORA.RS.Calravel.Framework.Platform
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.IO;
    using System.Reflection;
    using System.Security.Cryptography;
    using System.Text;
    using System.Xml;
    using OpenNETCF.ComponentModel;
    using CALNORA.RS.Calravel.Framework.Utilities;

    /// <summary>
    /// Manages licensing, finds applicable license files, and validates 
    /// against features in those files.
    /// </summary>
    internal class CmcLicenseVerifier : IDisposable, IPowerNotify
    {
        private const string k_strKey = "Key";
        private object m_clsLock = new object(); // Lock to give thread safety to the list of license files 

        private Dictionary<string, CmcLicense> m_aclsFeatureLicenses = new Dictionary<string, CmcLicense>(); // Features for which a license is required -- matched against license files 
        private Dictionary<Type, string> m_aclsTypeFeatures = new Dictionary<Type, string>();    // Keep a record so multiple instances don't generate exceptions 
        private string m_strExceptionError = string.Empty;
        private string m_strSoftwareVersion = string.Empty;
        private CmcLicenseKey m_clsCmcLicenseKey;
        private CmcLicenseClock m_clsCmcLicenseClock;
        
        //A sorted list of license objects each one associated with a license file.
        //The list is sorted on file Issue Date with the most recently issued files first.
        private List<CmcLicense> m_aclsLicenseInfo = new List<CmcLicense>();
        
        /// <summary>
        /// LicenceState smart interface.
        /// </summary>
        /// <returns>LicenceState smart instance</returns>
        [System.Diagnostics.DebuggerHidden]
        public static CmcLicenseVerifier Instance()
        {
            return Singleton<CmcLicenseVerifier>.Instance();
        }
        
        /// <summary>Disposer</summary>        
        public void Dispose()
        {
            PowerHandler.Instance().Deregister(this);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Clear out the cached licenses and associated file contents.
        /// </summary>
        public void Reset()
        {
            lock (ThreadLock)
            {
                m_aclsFeatureLicenses.Clear();
                m_aclsLicenseInfo.Clear();
            }
        }

        /// <summary>Implementation of callback from base class.</summary>
        public void OnPowerUp()
        {
            Reset();
        }

        /// <summary>Implementation of callback from base class</summary>            
        public void OnPowerDown()
        {
        }

        /// <summary>Initialise the licensing with the embedded key and clock.</summary>        
        /// <param name="strNamespace">Application namespace</param>
        /// <param name="strVersion">Software version</param>
        [SuppressMessage("Microsoft.Reliability", "CA2000:Dispose objects before losing scope", Justification = "Fix later")]
        public void Initialise(string strNamespace, string strVersion, string strError, System.Reflection.Assembly clsAssembly)
        {
            try
            {
                ExceptionError = strError;
                SoftwareVersion = strVersion;
                PublicKey = new CmcLicenseKey(strNamespace, clsAssembly);
                LicenseClock = new CmcLicenseClock(strNamespace, clsAssembly);
            }
            catch (Exception clsException)
            {
                Log.Instance().Err(clsException, "Error initialising licensing");
                PublicKey = null;
                LicenseClock = null;
            }
        }
        
        /// <summary>
        /// Check if the feature has been registered, and is available with 
        /// current license.
        /// </summary>
        /// <param name="strFeatureName">Name of feature</param>
        /// <returns>Status</returns>
        public CmcLicenseProvider.ValidStatus CheckFeature(string strFeatureName)
        {
            CmcLicenseProvider.ValidStatus eValid = CmcLicenseProvider.ValidStatus.eVALID;
            
            lock (ThreadLock)
            {  
                //First check if the feature is in the cached list            
                if (FeatureLicenses.ContainsKey(strFeatureName))
                {
                    if (FeatureLicenses[strFeatureName] == null)
                    {
                        eValid = CmcLicenseProvider.ValidStatus.eFEATURE_NOT_AVAILABLE;
                    }
                    else
                    {
                        eValid = ValidateLicense(FeatureLicenses[strFeatureName].LicenseFile);
                    }
                }
                else
                {
                    //Feature not in cache -- so try and find it in the license folders...
                    
                    try
                    {
                        if (m_aclsLicenseInfo.Count == 0)
                        {
                            //We only read the license files if they haven't been read already.
                            //A Reset call will force a reread if required.
                            AddFiles(Directory.GetFiles(CMCPath.UserPath, "*.lic"));
                            AddFiles(Directory.GetFiles(CMCPath.AppPath, "*.lic"));
                        }
                        
                        if (m_aclsLicenseInfo.Count == 0)
                        {
                            eValid = CmcLicenseProvider.ValidStatus.eLICENSE_NOT_FOUND;
                        }
                        else
                        {
                            //Search the license files for the required feature...
                            CmcLicense clsFeatureLicense = null;
                            
                            for (int i = 0; clsFeatureLicense == null && i < m_aclsLicenseInfo.Count; i++)
                            {
                                CmcLicense clsLicenseInfo = m_aclsLicenseInfo[i];
                                
                                for (int j = 0; clsFeatureLicense == null && j < clsLicenseInfo.LicenseFile.Features.Length; j++)
                                {
                                    if (strFeatureName == clsLicenseInfo.LicenseFile.Features[j])
                                    {
                                        clsFeatureLicense = clsLicenseInfo;
                                    }
                                }
                            }

                            if (clsFeatureLicense == null)
                            {
                                eValid = CmcLicenseProvider.ValidStatus.eFEATURE_NOT_AVAILABLE;
                            }
                            else
                            {
                                eValid = ValidateLicense(clsFeatureLicense.LicenseFile);
                            }

                            FeatureLicenses.Add(
                                strFeatureName, 
                                clsFeatureLicense);
                        }
                    }
                    catch (Exception clsException)
                    {
                        eValid = CmcLicenseProvider.ValidStatus.eFILE_READ_ERROR;
                        Log.Instance().Err(clsException, "Error reading license file");
                    }
                    
                    if (eValid != CmcLicenseProvider.ValidStatus.eVALID)
                    {
                        Log.Instance().Info("License Not Found: "+ strFeatureName + ", "+ eValid);
                    }
                }
            }

            return eValid;
        }
        
        /// <summary>
        /// Return the date at which the feature expires if it has been 
        /// registered as valid by the license file.
        /// </summary>
        /// <param name="strFeatureName">Name of feature</param>
        /// <param name="rclsDateTimeExpire">Expiry date</param>
        /// <returns>Status</returns>
        public CmcLicenseProvider.ValidStatus GetExpiryDate(String strFeatureName, ref DateTime rclsDateTimeExpire)
        {
            rclsDateTimeExpire = DateTime.MinValue;

            CmcLicenseProvider.ValidStatus eValid = CheckFeature(strFeatureName);

            try
            {
                if (eValid == CmcLicenseProvider.ValidStatus.eVALID)
                {
                    string strDate = FeatureLicenses[strFeatureName].LicenseFile.ExpiryDate;

                    if (!string.IsNullOrEmpty(strDate))
                    {
                        rclsDateTimeExpire = CmcLicenseProvider.ParseDate(strDate);
                    }
                }
            }
            catch (Exception clsException)
            {
                eValid = CmcLicenseProvider.ValidStatus.eINVALID;
                Log.Instance().Err("Invalid license: " + clsException.Message);
            }

            return eValid;
        }

        /// <summary>
        /// Return a list of valid features from the license files
        /// </summary>
        /// <returns>List of valid features</returns>
        public string[] GetFeatures(string strDateFormat)
        {
            CmcLicenseProvider.ValidStatus eValid = CmcLicenseProvider.ValidStatus.eVALID;
            List<string> aclsFeatureList = new List<string>();
            
            
            Dictionary<string, CmcLicense> clsFeatures = new Dictionary<string, CmcLicense>();

            lock(ThreadLock)
            {
                try
                {
                    if (m_aclsLicenseInfo.Count == 0)
                    {
                        AddFiles(Directory.GetFiles(CMCPath.UserPath, "*.lic"));
                        AddFiles(Directory.GetFiles(CMCPath.AppPath, "*.lic"));
                    }
            
                    if (m_aclsLicenseInfo.Count > 0)
                    {
                        foreach (CmcLicense clsLicenseInfo in m_aclsLicenseInfo)
                        {
                            eValid = ValidateLicense(clsLicenseInfo.LicenseFile);
                            
                            if (eValid == CmcLicenseProvider.ValidStatus.eVALID || eValid == CmcLicenseProvider.ValidStatus.eFEATURE_EXPIRED)
                            {
                                foreach (string strFeatureName in clsLicenseInfo.LicenseFile.Features)
                                {
                                    if (!clsFeatures.ContainsKey(strFeatureName))
                                    {
                                        //ContainsKey ensures that association with a license is the most recent.
                                        //Note: This doesn't actually check for duplicates in a valid situation
                                        //because duplicate features in different files aren't allowed.
                                        clsFeatures.Add(strFeatureName, clsLicenseInfo);

                                        if (!String.IsNullOrEmpty(clsLicenseInfo.LicenseFile.ExpiryDate))
                                        {
                                            string strDisplayText = clsLicenseInfo.LicenseFile.ExpiryDate;
                                            
                                            DateTime clsDateTimeExpire = CmcLicenseProvider.ParseDate(strDisplayText);
                                            System.Globalization.CultureInfo clsCurrentLocale = LocalisationManager.Instance().GetCulture();
                                            
                                            strDisplayText = clsDateTimeExpire.ToString(strDateFormat, clsCurrentLocale);
                                            aclsFeatureList.Add(strFeatureName + " (" + strDisplayText + ")");
                                        }
                                        else if (aclsFeatureList.IndexOf(strFeatureName) == -1)
                                        {
                                            aclsFeatureList.Add(strFeatureName);
                                        }
                                    }
                                }
                            }
                        }
                    } 
                }
                catch (Exception clsException)
                {
                    Log.Instance().Err(clsException, "Error reading license file");
                }
            }  

            aclsFeatureList.Sort();
            
            return aclsFeatureList.ToArray();
        }

        /// <summary>
        /// Get the license for the feature.
        /// </summary>
        /// <param name="clsType">Type</param>
        /// <returns>License</returns>
        public License GetLicense(Type clsType)
        {
            CmcLicense clsLicense = null;
            CmcLicenseProvider.ValidStatus eValid;

            lock (ThreadLock)
            {                        
                eValid = CmcLicenseProvider.ValidStatus.eVALID;

                if (TypeFeatures.ContainsKey(clsType))
                {
                    eValid = CheckFeature(TypeFeatures[clsType]);
                }
                else
                {
                    eValid = CmcLicenseProvider.ValidStatus.eFEATURE_NOT_REGISTERED;
                }

                if (eValid == CmcLicenseProvider.ValidStatus.eVALID)
                {
                    clsLicense = FeatureLicenses[TypeFeatures[clsType]]; 
                }
                else
                {
                    Log.Instance().Err("License Error: " + clsType +", "+ eValid);
                    
                    if (eValid ==  CmcLicenseProvider.ValidStatus.eFEATURE_NOT_REGISTERED)
                    {
                        throw new CmcLicenseException(ExceptionError, eValid);
                    }
                    else
                    {
                       throw new CmcLicenseException(ExceptionError, eValid, TypeFeatures[clsType]);
                        
                    }
                }
            }
            
            return clsLicense;
        }

        /// <summary>
        /// Remove a license
        /// </summary>
        /// <param name="clsCmcLicense">CmcLicense</param>
        public void RemoveLicence(CmcLicense clsCmcLicense)
        {
            lock (ThreadLock)
            {
                foreach (KeyValuePair<string, CmcLicense> clsKeyValuePair in FeatureLicenses)
                {
                    if (clsCmcLicense == clsKeyValuePair.Value)
                    {
                        FeatureLicenses.Remove(clsKeyValuePair.Key);
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Validate the information in a license file
        /// </summary>
        /// <param name="clsLicenseFile">License file info</param>
        /// <returns>Validation status</returns>
        public CmcLicenseProvider.ValidStatus ValidateLicense(CmcLicenseFile.License clsLicenseFile)
        {
            CmcLicenseProvider.ValidStatus eValid = CmcLicenseProvider.ValidStatus.eVALID;

            if (!string.IsNullOrEmpty(clsLicenseFile.ExpiryDate))
            {
                if (LicenseClock.CheckSystemDate())
                {
                    try
                    {
                        DateTime clsExpiry = CmcLicenseProvider.ParseDate(clsLicenseFile.ExpiryDate);
                        if (clsExpiry < DateTime.Today)
                        {
                            eValid = CmcLicenseProvider.ValidStatus.eFEATURE_EXPIRED;
                        } 
                    }      
                    catch (Exception clsException)
                    {
                        eValid = CmcLicenseProvider.ValidStatus.eFEATURE_EXPIRED;
                        Log.Instance().Err("Invalid license date: " + clsException.Message);
                    }
                }
                else
                {
                    eValid = CmcLicenseProvider.ValidStatus.eSYSTEM_DATE_ERROR;
                }
            }
            
            if (eValid == CmcLicenseProvider.ValidStatus.eVALID && 
             !Emulation.Instance().IsEmulating && 
             !String.IsNullOrEmpty(clsLicenseFile.DeviceId))
            {
                //Keep only the hex digits of the device id                    
                string strDeviceIdCompare = String.Empty;

                foreach (char chQ in clsLicenseFile.DeviceId.ToCharArray())
                {
                    if (Uri.IsHexDigit(chQ))
                    {
                        strDeviceIdCompare += chQ.ToString();
                    }
                }

                if (strDeviceIdCompare != PdkApi.Platform.GetUnitIdStr())
                {
                    eValid = CmcLicenseProvider.ValidStatus.eDEVICE_ID_ERROR;
                }

            }

            if (eValid == CmcLicenseProvider.ValidStatus.eVALID)
            {
                if (clsLicenseFile.SoftwareVersion == null || clsLicenseFile.SoftwareVersion != SoftwareVersion)
                {
                    eValid = CmcLicenseProvider.ValidStatus.eVERSION_ERROR;                    
                }
            }

            return eValid;
        }
        
        public void RegisterClass(Type clsType, string strFeatureName)
        {
            if (!TypeFeatures.ContainsKey(clsType))
            {
                TypeFeatures.Add(clsType, strFeatureName);
            }

            if (!LicenseManager.IsValid(clsType))
            {
                Log.Instance().Err("License Invalid: " + clsType);
                throw new CmcLicenseException(ExceptionError);
            }
        }

        /// <summary>
        /// Add a set of files to the CmcLicenseInfos.
        /// </summary>
        /// <param name="astrFiles">set of files</param>
        private void AddFiles(string[] astrFiles)
        { 
            foreach (string strFile in astrFiles)
            {
                CmcLicenseProvider.ValidStatus eValid = CmcLicenseProvider.ValidStatus.eVALID;
                CmcLicense clsLicenseInfo = null;
                DateTime clsIssueDateTime = DateTime.MaxValue;
                
                try
                {
                    clsLicenseInfo = new CmcLicense(strFile);
                }
                catch (Exception clsException)
                {
                    eValid = CmcLicenseProvider.ValidStatus.eFILE_READ_ERROR;
                    Log.Instance().Err(clsException, "Error reading: " + strFile);
                }
            
                if (eValid == CmcLicenseProvider.ValidStatus.eVALID)
                {
                    //Check the file is valid with the embedded public key
                    eValid = CheckValidFile(clsLicenseInfo);

                    if (eValid != CmcLicenseProvider.ValidStatus.eVALID)
                    {
                        Log.Instance().Err(eValid + " Invalid File: " + strFile);
                    }
                }

                if (eValid == CmcLicenseProvider.ValidStatus.eVALID && String.IsNullOrEmpty(clsLicenseInfo.LicenseFile.IssueDate))
                {
                    eValid = CmcLicenseProvider.ValidStatus.eISSUE_DATE_ERROR;
                    Log.Instance().Err("No Issue date: " + strFile);
                }
                
                if (eValid == CmcLicenseProvider.ValidStatus.eVALID)
                {
                    //Validate the the file is issued on or before today
                    try
                    {
                        clsIssueDateTime = CmcLicenseProvider.ParseDate(clsLicenseInfo.LicenseFile.IssueDate);
                        if (clsIssueDateTime > DateTime.Today)
                        {
                            eValid = CmcLicenseProvider.ValidStatus.eISSUE_DATE_ERROR;
                            Log.Instance().Err("Issue date not yet reached: " + strFile);
                        }
                    }
                    catch (Exception clsException)
                    {
                        eValid = CmcLicenseProvider.ValidStatus.eISSUE_DATE_ERROR;
                        Log.Instance().Err(clsException, "Invalid issue date: " + strFile);
                    }
                }

                if (eValid == CmcLicenseProvider.ValidStatus.eVALID 
                 && clsLicenseInfo.LicenseFile.Application != null 
                 && clsLicenseInfo.LicenseFile.Application == PublicKey.NameSpace)
                {
                    //Insert license file in the sorted list of CmcLicenseInfos
                    bool bIsInserted = false;

                    for (int i = 0; i < m_aclsLicenseInfo.Count; i++)
                    {
                        CmcLicense clsCurrentLicenseInfo = m_aclsLicenseInfo[i];
                      
                        if (clsIssueDateTime > CmcLicenseProvider.ParseDate(clsCurrentLicenseInfo.LicenseFile.IssueDate))
                        {
                            m_aclsLicenseInfo.Insert(i, clsLicenseInfo);
                            bIsInserted = true;
                            break;
                        }
                    }

                    if (!bIsInserted)
                    {
                       m_aclsLicenseInfo.Add(clsLicenseInfo);
                    }
                }
            }
        }

       /// <summary>
       /// Validate the license file. The public key from the library is used to validate 
       /// the file contents.
       /// </summary>
       /// <param name="clsLicenseInfo">license file</param>
       /// <returns>Validation status</returns>
        private CmcLicenseProvider.ValidStatus CheckValidFile(CmcLicense clsLicenseInfo)
        {
            CmcLicenseProvider.ValidStatus eValid = CmcLicenseProvider.ValidStatus.eVALID;
            XmlDocument clsLicenseXml = new XmlDocument();
            clsLicenseXml.XmlResolver = null;

            clsLicenseXml.LoadXml(clsLicenseInfo.Data);

            XmlNode clsSignatureNode = null;

            //Detach signature before calculating checksum
            foreach (XmlNode clsNode in clsLicenseXml.DocumentElement.ChildNodes)
            {
                if (clsNode.Name == KeyConst)
                {
                    clsSignatureNode = clsNode;
                    clsNode.ParentNode.RemoveChild(clsNode);
                    break;
                }
            }

            if (clsSignatureNode == null || PublicKey == null)
            {
                // Error during initialisation 
                eValid = CmcLicenseProvider.ValidStatus.eNOT_INITIALISED;
            }
            else
            {
                // Use SHA-1
                using (SHA1 clsSHA1 = new SHA1CryptoServiceProvider())
                {
                    // Asymmetric verification -- use the public key to validate the license
                    using (RSACryptoServiceProvider clsRSA = new RSACryptoServiceProvider())
                    {
                        //Get the license checksum
                        byte[] buf = Encoding.UTF8.GetBytes(clsLicenseXml.InnerXml);

                        //Initialise the key with the embedded public key
                        clsRSA.ImportCspBlob(PublicKey.GetPublicKey());

                        //Check the checksum created with the public key against the checksum in the file
                        //(i.e. a checksum created with the private key)
                        if (!clsRSA.VerifyData(buf, clsSHA1, Convert.FromBase64String(clsSignatureNode.InnerText)))
                        {
                            eValid = CmcLicenseProvider.ValidStatus.eINVALID;
                        }
                    }
                }
            }

            return eValid;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        private CmcLicenseVerifier()
        {
            PowerHandler.Instance().Register(this);
        }

        /// <summary>
        /// Lock applied between getting a set of features from license files.
        /// </summary>
        private object ThreadLock
        {
            get
            {
                return m_clsLock;
            }
        }
        
        /// <summary>
        /// Exception error tag -- defined by user
        /// </summary>
        private string ExceptionError
        {
            get
            {
                return m_strExceptionError;
            }
            
            set
            {
                m_strExceptionError = value;
            }
        }

        /// <summary>
        /// CMC public key
        /// </summary>
        private CmcLicenseKey PublicKey
        {
            get
            {
                return m_clsCmcLicenseKey;
            }
            
            set
            {
                m_clsCmcLicenseKey = value;
            }
        }

        /// <summary>
        /// Cached License dictionary ordered by featurename
        /// </summary>
        private Dictionary<string, CmcLicense> FeatureLicenses
        {
            get
            {
                return m_aclsFeatureLicenses;
            }
        }

        /// <summary>
        /// Cached type dictionary ordered by type
        /// </summary>
        private Dictionary<Type, string> TypeFeatures
        {
            get
            {
                return m_aclsTypeFeatures;
            }
        }
        
        /// <summary>
        /// Nodeset element name to store license checksum
        /// </summary>
        private static string KeyConst
        {
            get
            {
                return k_strKey;
            }
        }

        /// <summary>
        /// Software version check.
        /// </summary>
        private string SoftwareVersion
        {
            get
            {
                return m_strSoftwareVersion;
            }
            
            set
            {
                m_strSoftwareVersion = value;
            }
        }

        /// <summary>
        /// Clock used to check the system date.
        /// </summary>
        [SuppressMessage("Microsoft.Usage", "CA1806:DoNotIgnoreMethodResults", MessageId = "OpenNETCF.ComponentModel.License")]
        private CmcLicenseClock LicenseClock
        {
            get
            {
                return m_clsCmcLicenseClock;
            }
            
            set
            {
                m_clsCmcLicenseClock = value;
            }
        }
    }
}
