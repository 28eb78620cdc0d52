// Stand-in for the licensing classes of OpenNETCF.ComponentModel (OpenNETCF Smart Device Framework).
// LicenseManager.IsValid asks the licence provider named by the type's
// System.ComponentModel.LicenseProviderAttribute; a type without one has no valid licence.
using System;
using System.Reflection;

namespace OpenNETCF.ComponentModel
{
    public enum LicenseResourceType
    {
        Embedded
    }

    public abstract class License : IDisposable
    {
        public abstract string LicenseKey { get; }
        public abstract bool IsValid { get; }
        public abstract void Dispose();
    }

    public abstract class LicenseProvider
    {
        public abstract License GetLicense(Type type, Assembly typeAssembly, LicenseResourceType resourceType, bool allowExceptions);
    }

    public static class LicenseManager
    {
        public static bool IsValid(Type type)
        {
            try
            {
                var attribute = (System.ComponentModel.LicenseProviderAttribute)Attribute.GetCustomAttribute(type, typeof(System.ComponentModel.LicenseProviderAttribute));
                if (attribute == null || attribute.LicenseProvider == null)
                {
                    return false;
                }
                var provider = (LicenseProvider)Activator.CreateInstance(attribute.LicenseProvider);
                License license = provider.GetLicense(type, type.Assembly, LicenseResourceType.Embedded, false);
                return license != null && license.IsValid;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
