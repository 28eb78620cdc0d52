/*
 * Loads a public key stored as an embedded resource of the given assembly, with a resource name
 * built from the namespace twice followed by ".Public.key".
 */
using System;
using System.Reflection;
using System.IO;
using CALNORA.RS.Calravel.Framework.Utilities;

namespace CALNORA.RS.Calravel.Framework.Platform
{
    class CmcLicenseKey
    {
        private const string k_strDot = ".";
        private const string k_strPublicKey = ".Public.key";

        private Assembly m_clsAssembly;
        private string m_strNameSpace = string.Empty;

        public string NameSpace
        {
            get
            {
                return m_strNameSpace;
            }
            set
            {
                m_strNameSpace = value;
            }
        }

        private Assembly KeyAssembly
        {
            get
            {
                return m_clsAssembly;
            }
            set
            {
                m_clsAssembly = value;
            }
        }

        private static string DotConst
        {
            get
            {
                return k_strDot;
            }
        }

        private static string PublicKeyConst
        {
            get
            {
                return k_strPublicKey;
            }
        }

        public CmcLicenseKey(string strNamespace, Assembly clsAssembly)
        {
            NameSpace = strNamespace;
            KeyAssembly = clsAssembly;
        }

        public byte[] GetPublicKey()
        {
            byte[] abySandkasseHemmelig = new byte[0];

            try
            {
                // The resource name is NameSpace + "." + NameSpace + ".Public.key", so "Lic" gives
                // "Lic.Lic.Public.key". A missing resource yields a null stream, BinaryReader then
                // throws, and the catch logs the error.
                BinaryReader reader = new BinaryReader(KeyAssembly.GetManifestResourceStream(NameSpace + DotConst + NameSpace + PublicKeyConst));
                abySandkasseHemmelig = reader.ReadBytes((int)reader.BaseStream.Length);
            }
            catch (Exception ex)
            {
                Log.Instance().Err("Error loading public key: " + ex.Message);
            }

            // Returns an empty array, not null, when loading fails.
            return abySandkasseHemmelig;
        }
    }
}
