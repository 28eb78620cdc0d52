/*
 * Tests that the licence provider refuses features when no valid signed licence exists. The
 * constructor initialises the provider with a fixed namespace and version, resets it, and deletes
 * every .lic file in the shared test user folder, so each test starts with no licence present. Two
 * RegistryRestore fields snapshot the product key under HKLM and the CLSID key, and Dispose puts
 * them back, undoing whatever a test leaves there. The non-public CmcLicenseVerifier and
 * CmcLicenseClock types are reached through reflection by their full names.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Reflection;
using Microsoft.Win32;
using Xunit;
using CmcLicenseFile = CALNORA.RS.Calravel.Framework.Platform.CmcLicenseFile;

namespace CALNORA.RS.Calravel.Framework.Platform.Tests
{
    /// <summary>
    /// Carries a LicenseProvider attribute naming CmcLicenseProvider, so RegisterClass and
    /// GetLicense treat it as a licensed class. LicensingTests itself has no such attribute and is
    /// used below as the unregistered case.
    /// </summary>
    [LicenseProvider(typeof(CmcLicenseProvider))]
    public class LicensedFeature
    {
    }

    /// <summary>Licensing refuses whatever is not genuinely licensed (no key or signed licence exists here).</summary>
    public class LicensingTests : IDisposable
    {
        private const string k_strNamespace = "CALNORA.PlatformTests";
        /// <summary>
        /// Written into every test licence and passed to Initialise, so a licence fails on version
        /// only when a test sets another one, such as "0.9" below.
        /// </summary>
        private const string k_strVersion = "1.0";
        /// <summary>
        /// xUnit builds a new instance for each test, so each test takes fresh snapshots here and
        /// has them restored in Dispose.
        /// </summary>
        private readonly RegistryRestore m_clsActive = new RegistryRestore(Registry.LocalMachine, @"SOFTWARE\CALNORA\PlatformTests");
        private readonly RegistryRestore m_clsClsid = new RegistryRestore(Registry.ClassesRoot, "CLSID");

        public LicensingTests()
        {
            // Calling any static member of TestSetup runs its static constructor first, which
            // creates the user folder and points CMCPath at it before the provider looks there.
            TestSetup.Once();
            CmcLicenseProvider.Initialise(k_strNamespace, k_strVersion, "licence error");
            // Reset is called here and again after each licence file is written, so the next check
            // reflects the files now in the folder.
            CmcLicenseProvider.Reset();
            // The user folder is shared by every test in the run, so a licence written by an
            // earlier test would otherwise still be found.
            foreach (string strFile in Directory.GetFiles(TestSetup.UserPath, "*.lic"))
            {
                File.Delete(strFile);
            }
        }

        public void Dispose()
        {
            m_clsActive.Dispose();
            m_clsClsid.Dispose();
        }

        /// <summary>
        /// Builds a minimal licence granting only the Report feature at k_strVersion. strKey is
        /// appended unescaped just before the closing tag, so an empty string gives an unsigned
        /// licence. Returns the full path of the file.
        /// </summary>
        private static string WriteLicence(string strName, string strApplication, string strKey)
        {
            string strFile = Path.Combine(TestSetup.UserPath, strName);
            File.WriteAllText(strFile,
                "<License version=\"1\"><Application>" + strApplication + "</Application><SoftwareVersion>" + k_strVersion +
                "</SoftwareVersion><IssueDate>2020-01-01</IssueDate><Features><Feature>Report</Feature></Features>" + strKey + "</License>");
            return strFile;
        }

        /// <summary>
        /// CmcLicenseVerifier is not public. It is therefore loaded by name, its static Instance
        /// method is invoked with no arguments, and ValidateLicense is called on the result. An
        /// exception thrown inside reaches the caller wrapped in a TargetInvocationException.
        /// </summary>
        private static CmcLicenseProvider.ValidStatus Validate(CmcLicenseFile.License clsLicence)
        {
            Type clsVerifier = typeof(CmcLicenseProvider).Assembly.GetType("CALNORA.RS.Calravel.Framework.Platform.CmcLicenseVerifier");
            object clsInstance = clsVerifier.GetMethod("Instance").Invoke(null, null);
            return (CmcLicenseProvider.ValidStatus)clsVerifier.GetMethod("ValidateLicense").Invoke(clsInstance, new object[] { clsLicence });
        }

        [Fact]
        public void CheckFeatureRefusesWithoutAGenuinelySignedLicence()
        {
            Assert.Equal(CmcLicenseProvider.ValidStatus.eLICENSE_NOT_FOUND, CmcLicenseProvider.CheckFeature("Report"));

            // A licence with no Key element is still reported as not found rather than as a read
            // error.
            WriteLicence("unsigned.lic", "PlatformTests", string.Empty);
            CmcLicenseProvider.Reset();
            Assert.Equal(CmcLicenseProvider.ValidStatus.eLICENSE_NOT_FOUND, CmcLicenseProvider.CheckFeature("Report"));

            // A Key element that does not verify is reported as eFILE_READ_ERROR. After that,
            // IsFeatureValid is false and GetFeatures returns an empty list.
            WriteLicence("altered.lic", "PlatformTests", "<Key>" + Convert.ToBase64String(new byte[128]) + "</Key>");
            CmcLicenseProvider.Reset();
            Assert.Equal(CmcLicenseProvider.ValidStatus.eFILE_READ_ERROR, CmcLicenseProvider.CheckFeature("Report"));
            Assert.False(CmcLicenseProvider.IsFeatureValid("Report"));
            Assert.Empty(CmcLicenseProvider.GetFeatures("yyyy-MM-dd"));
        }

        [Fact]
        public void ValidateLicenseRefusesTheWrongVersion()
        {
            // Every field except SoftwareVersion is left unset, yet the expected result is the
            // version error, because "0.9" differs from "1.0".
            Assert.Equal(CmcLicenseProvider.ValidStatus.eVERSION_ERROR, Validate(new CmcLicenseFile.License { SoftwareVersion = "0.9" }));
        }

        [Fact]
        public void ValidateLicenseRefusesAClockSetBack()
        {
            Type clsClock = typeof(CmcLicenseProvider).Assembly.GetType("CALNORA.RS.Calravel.Framework.Platform.CmcLicenseClock");
            object clsInstance = Activator.CreateInstance(clsClock, k_strNamespace, typeof(LicensingTests).Assembly);
            // Sets the non-public stored date to ten days after today, so the current system date
            // is earlier than a date already recorded. Initialise is then called again so the
            // provider runs with that state.
            clsClock.GetProperty("RegistryDate", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(clsInstance, DateTime.Today.AddDays(10));
            CmcLicenseProvider.Initialise(k_strNamespace, k_strVersion, "licence error");

            // The expiry far in the future and the matching version leave the clock as the only
            // possible reason for refusal.
            CmcLicenseFile.License clsLicence = new CmcLicenseFile.License { SoftwareVersion = k_strVersion, ExpiryDate = "2999-01-01" };
            Assert.Equal(CmcLicenseProvider.ValidStatus.eSYSTEM_DATE_ERROR, Validate(clsLicence));
        }

        [Fact]
        public void GetLicenseAndRegisterClassThrowWhenNotLicensed()
        {
            // LicensingTests has no LicenseProvider attribute and was never registered, so the
            // failure reason is eFEATURE_NOT_REGISTERED.
            CmcLicenseException clsException = Assert.Throws<CmcLicenseException>(() =>
                new CmcLicenseProvider().GetLicense(typeof(LicensingTests), typeof(LicensingTests).Assembly, OpenNETCF.ComponentModel.LicenseResourceType.Embedded, true));
            Assert.Equal(CmcLicenseProvider.ValidStatus.eFEATURE_NOT_REGISTERED, clsException.FailureReason);

            // RegisterClass throws because no licence grants Report. GetLicense on LicensedFeature
            // afterwards fails with eLICENSE_NOT_FOUND instead of eFEATURE_NOT_REGISTERED.
            Assert.Throws<CmcLicenseException>(() => CmcLicenseProvider.RegisterClass(typeof(LicensedFeature), "Report"));
            clsException = Assert.Throws<CmcLicenseException>(() =>
                new CmcLicenseProvider().GetLicense(typeof(LicensedFeature), typeof(LicensedFeature).Assembly, OpenNETCF.ComponentModel.LicenseResourceType.Embedded, true));
            Assert.Equal(CmcLicenseProvider.ValidStatus.eLICENSE_NOT_FOUND, clsException.FailureReason);
        }
    }
}
