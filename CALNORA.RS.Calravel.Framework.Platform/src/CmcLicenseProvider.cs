/*
 * Static facade over the CmcLicenseVerifier singleton for license setup, feature checks and expiry
 * queries. It also provides a LicenseProvider override that hands out licenses per type. The class
 * owns the invariant yyyy-MM-dd text format used for stored license dates.
 */
using System;
using System.Globalization;
using System.Reflection;
using System.Security.Cryptography;
using System.Xml.Serialization;
using CmcLicenseFile = CALNORA.RS.Calravel.Framework.Platform.CmcLicenseFile;
using OpenNETCF.ComponentModel;
using CALNORA.RS.Calravel.Framework.Utilities;

namespace CALNORA.RS.Calravel.Framework.Platform
{
    public class CmcLicenseProvider : LicenseProvider
    {
        public enum ValidStatus
        {
            /// <summary>
            /// eINVALID is pinned to 0, so it is also the value of any ValidStatus field left
            /// unset.
            /// </summary>
            eINVALID = 0,
            eVALID,
            eFILE_READ_ERROR,
            eISSUE_DATE_ERROR,
            eFEATURE_NOT_AVAILABLE,
            eFEATURE_NOT_REGISTERED,
            eFEATURE_EXPIRED,
            eLICENSE_NOT_FOUND,
            eDEVICE_ID_ERROR,
            eVERSION_ERROR,
            eSYSTEM_DATE_ERROR,
            eNOT_INITIALISED
        };

        public static void Initialise(string strNamespace, string strVersion, string strError)
        {
            // Captured here so the assembly passed on is the one that called Initialise, not this
            // assembly.
            CmcLicenseVerifier.Instance().Initialise(strNamespace, strVersion, strError, Assembly.GetCallingAssembly());
        }

        public static void Reset()
        {
            CmcLicenseVerifier.Instance().Reset();
        }

        public static bool IsLicenseFileValid(string strFilePath)
        {
            bool bValid = false;
            try
            {
                // Any exception from reading, parsing or validating the file yields false instead
                // of propagating.
                CmcLicense clsCmcLicense = new CmcLicense(strFilePath);
                bValid = clsCmcLicense.IsValid;
            }
            catch 
            {
            }
            return bValid;
        }

        public static ValidStatus CheckFeature(string strFeatureName)
        {
            return (CmcLicenseVerifier.Instance().CheckFeature(strFeatureName));
        }

        /// <summary>
        /// True only for eVALID; any other status gives false.
        /// </summary>
        public static bool IsFeatureValid(string strFeatureName)
        {
            return (CmcLicenseProvider.CheckFeature(strFeatureName) == ValidStatus.eVALID);
        }

        public static string[] GetFeatures(string strDateFormat)
        {
            return (CmcLicenseVerifier.Instance().GetFeatures(strDateFormat));
        }

        public static ValidStatus GetExpiryDate(string strFeatureName, ref DateTime rclsDateTimeExpire)
        {
            return (CmcLicenseVerifier.Instance().GetExpiryDate(strFeatureName, ref rclsDateTimeExpire));
        }

        public static void RegisterClass(Type clsType, string strFeatureName)
        {
            CmcLicenseVerifier.Instance().RegisterClass(clsType, strFeatureName);
        }

        #region LicenseProvider
        public override License GetLicense(Type clsType, Assembly clsTypeAssembly, LicenseResourceType clsResourceType, bool bAllowExceptions)
        {
            // The assembly, resource type and exception flag are ignored; the verifier decides
            // from the type alone.
            return CmcLicenseVerifier.Instance().GetLicense(clsType);
        }
        #endregion LicenseProvider

        internal static string FormatDate(DateTime clsDateTime)
        {
            // Uses a four-digit year and two-digit month and day, unaffected by the device
            // culture.
            return clsDateTime.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
        }
        internal static DateTime ParseDate(string strDateTime)
        {
            DateTime clsDateTime = DateTime.MinValue;
            // Null or empty text gives DateTime.MinValue; any other text not in exactly this
            // format makes ParseExact throw FormatException.
            if (!string.IsNullOrEmpty(strDateTime))
            {
                clsDateTime = DateTime.ParseExact(strDateTime, "yyyy-MM-dd", CultureInfo.InvariantCulture);
            }
            return clsDateTime;
        }
    }
}
