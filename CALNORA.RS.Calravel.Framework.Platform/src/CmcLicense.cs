/*
 * License object built from an XML license file. The constructor reads the whole file into Data
 * and deserializes that text into a CmcLicenseFile.License. Validity is decided by
 * CmcLicenseVerifier each time IsValid is read. Errors while reading or parsing propagate out of
 * the constructor.
 */
using System.IO;
using System.Xml.Serialization;
using CmcLicenseFile = CALNORA.RS.Calravel.Framework.Platform.CmcLicenseFile;
using OpenNETCF.ComponentModel;

namespace CALNORA.RS.Calravel.Framework.Platform
{
    class CmcLicense : License
    {
        private CmcLicenseFile.License m_clsLicenseFile;
        private string m_strData = string.Empty;

        public CmcLicense(string strFilePath)
        {
            using (StreamReader clsSource = new StreamReader(strFilePath))
            {
                m_strData = clsSource.ReadToEnd();
            }
            // Parses the cached text rather than reopening the file, so Data and LicenseFile come
            // from the same read.
            using (StringReader clsSource = new StringReader(Data))
            {
                XmlSerializer clsXmlSerializer = new XmlSerializer(typeof(CmcLicenseFile.License));
                m_clsLicenseFile = (CmcLicenseFile.License)clsXmlSerializer.Deserialize(clsSource);
            }
        }

        #region License
        public override void Dispose()
        {
        }

        public override string LicenseKey
        {
            get
            {
                return LicenseFile.Key;
            }
        }

        public override bool IsValid
        {
            get
            {
                // Validation runs on every access and is not cached. Any status other than eVALID
                // is logged as a warning, and false is returned.
                CmcLicenseProvider.ValidStatus eValid = CmcLicenseVerifier.Instance().ValidateLicense(LicenseFile);
                if (eValid != CmcLicenseProvider.ValidStatus.eVALID)
                {
                    Utilities.Log.Instance().Warn("License Invalid: " + eValid.ToString());
                }
                return (eValid == CmcLicenseProvider.ValidStatus.eVALID);
            }
        }
        #endregion License

        #region Properties
        public CmcLicenseFile.License LicenseFile
        {
            get
            {
                return m_clsLicenseFile;
            }
        }

        public string Data
        {
            get
            {
                return m_strData;
            }
        }
        #endregion Properties
    }
}
