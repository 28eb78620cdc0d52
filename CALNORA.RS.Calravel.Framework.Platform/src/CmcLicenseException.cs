/*
 * Exception for license failures that can carry a ValidStatus reason and a license ID. Both are
 * set only by the constructors that take a reason; the others leave the defaults in place.
 */
using System;

namespace CALNORA.RS.Calravel.Framework.Platform
{
    public class CmcLicenseException : Exception
    {
        private const string k_strCmcLicenseException = "CmcLicenseException";

        /// <summary>
        /// Stays eINVALID (value 0) when a constructor without a reason is used.
        /// </summary>
        private CmcLicenseProvider.ValidStatus m_eFailureReason;
        private string m_strLicenseId = string.Empty;

        public CmcLicenseException(string strMessage) : base (strMessage)
        {

        }
        /// <summary>
        /// Chains to the three-argument form with an empty license ID.
        /// </summary>
        public CmcLicenseException(string strMessage, CmcLicenseProvider.ValidStatus eFailureReason) : this(strMessage, eFailureReason, string.Empty)
        {

        }
        public CmcLicenseException(string strMessage, CmcLicenseProvider.ValidStatus eFailureReason, string strLicenseId) : base(strMessage)
        {
            FailureReason = eFailureReason;
            LicenseId = strLicenseId;
        }
        public CmcLicenseException(string strMessage, Exception clsInnerException) :base(strMessage, clsInnerException)
        {

        }
        /// <summary>
        /// The parameterless form uses the fixed text "CmcLicenseException" as its message.
        /// </summary>
        public CmcLicenseException() : base(CmcLicenseExceptionString)
        {

        }

        public CmcLicenseProvider.ValidStatus FailureReason
        {
            get
            {
                return m_eFailureReason;
            }
            private set
            {
                m_eFailureReason = value;
            }
        }

        public string LicenseId
        {
            get
            {
                return m_strLicenseId;
            }
            private set
            {
                m_strLicenseId = value;
            }
        }
        private static string CmcLicenseExceptionString
        {
            get
            {
                return k_strCmcLicenseException;
            }
        }
    }
}
