/*
 * Keeps an "active date" in the registry so that a system date earlier than the last one seen can
 * be detected. Stored values are a blob of DES-encrypted text plus its SHA1 hash, with the key
 * derived from the device unit ID. The constructor uses a per-namespace value under LocalMachine.
 * If that value still equals the assembly GUID's text, it is replaced by a fresh encrypted GUID,
 * and today's date is written under a ClassesRoot CLSID subkey named by that GUID. CheckSystemDate
 * then compares today with the stored date and moves it forward each new day.
 */
using System;
using System.Text;
using Microsoft.Win32;
using System.Reflection;
using System.IO;
using System.Security.Cryptography;
using CALNORA.RS.Calravel.Framework.Utilities;

namespace CALNORA.RS.Calravel.Framework.Platform
{
    class CmcLicenseClock
    {
        /// <summary>
        /// The per-application key is this prefix plus the last dot-separated part of the
        /// namespace; see RegKeyName.
        /// </summary>
        private const string k_strRegKeyName = "SOFTWARE\\CALNORA\\";

        private const string k_strRegValueName = "Active";
        private const string k_strGuidStringFormat = "B";

        private const string k_strClsidKey = "CLSID";
        private const string k_strDefault = "Default";

        /// <summary>
        /// Cached active date held as yyyy-MM-dd text through CmcLicenseProvider.FormatDate and
        /// read back with ParseDate.
        /// </summary>
        private string m_strDateActive;
        private Assembly m_clsApplicationAssembly;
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

        public CmcLicenseClock(string strNamespace, Assembly clsAssembly)
        {
            ApplicationAssembly = clsAssembly;

            // Extract the namespace from the provided string
            string[] strParts = strNamespace.Split('.');
            // Only the last segment is kept, so "A.B.Licensing" makes the key this prefix plus
            // "Licensing".
            NameSpace = strParts[strParts.Length - 1];

            // Writing registry
            RegistryKey clsLocalMachineKey = Registry.LocalMachine.CreateSubKey(RegKeyName);

            // When emulating, a missing value is seeded with the assembly GUID's ASCII text, so
            // the first-run branch below is taken.
            if (Emulation.Instance().IsEmulating && (clsLocalMachineKey.GetValue(RegValueNameConst) == null))
            {
                byte[] abyData = new ASCIIEncoding().GetBytes(AssemblyGuid.ToString());
                clsLocalMachineKey.SetValue(RegValueNameConst, abyData, RegistryValueKind.Binary);
            }

            // Read registry -RegValueNameConst
            byte[] abyGuid = (byte[])clsLocalMachineKey.GetValue(RegValueNameConst);

            // A value equal to the plain assembly GUID text marks a first run. It is overwritten
            // with an encrypted random GUID, and today's date is then stored under that GUID's
            // CLSID subkey. The GUID must be written first because the date setter reads it to
            // find its key. On later runs the stored date is decrypted into DateActive. A missing
            // value, or one whose hash does not match, makes the constructor throw.
            if (ByteArrayEqual(abyGuid, new ASCIIEncoding().GetBytes(AssemblyGuid.ToString())))
            {
                // Regenerate GUID
                RegistryGuid = Guid.NewGuid();

                //Write regsitry date
                RegistryDate = DateTime.Today;
            }

            // Lazy - read from registry
            DateActive = RegistryDate;
        }

        public bool CheckSystemDate()
        {
            bool bValid = true;
            try
            {
                // This allows one day of slack. With an active date of the 10th, a today of the
                // 9th passes (9+1 is not below 10) and the 8th fails (8+1 is below 10).
                if (DateTime.Today + TimeSpan.FromDays(1.0) < DateActive.Date)
                {
                    // A day extra just in case the time zone or something is off.
                    // Date not in error but clock has been altered to past
                    bValid = false;
                }
                else if (DateTime.Today > DateActive.Date)
                {
                    // Next day! update registry date
                    DateActive = DateTime.Today;
                    // A later day moves the stored date forward in memory and in the registry, so
                    // the reference date only advances.
                    RegistryDate = DateActive;
                }
            }
            catch (Exception ex)
            {
                // Registry, decryption or hash failures all count as an invalid date.
                Log.Instance().Err("Error accessing active date: " + ex.Message);
                bValid = false;
            }
            return bValid;
        }

        /// <summary>
        /// Encrypt
        /// </summary>
        /// <param name="strValue">String value</param>
        /// <returns>Byte array</returns>
        private static byte[] RegistryExport(string strValue)
        {
            // Encrypt
            byte[] encryptedData = Encrypt(strValue, DesKey);

            // Calculate
            byte[] hashData = GetHash(strValue);

            // Data stored as: Encrypt + Hash.
            // Prepend Encrypt length for decryption
            byte[] blob = new byte[encryptedData.Length + hashData.Length + 1];
            // The layout is [length byte][cipher text][SHA1 of the plain text]. Because the length
            // fits in one byte, the cipher text must stay within 255 bytes to read back correctly.
            blob[0] = (byte)encryptedData.Length;
            Buffer.BlockCopy(encryptedData, 0, blob, 1, encryptedData.Length);
            Buffer.BlockCopy(hashData, 0, blob, encryptedData.Length + 1, hashData.Length);
            return blob;
        }

        private static string RegistryImport(byte[] abyValue)
        {
            // The first byte gives the cipher length n. Bytes 1 to n are the cipher text and the
            // rest is the hash.
            int nBlobAesbyLength = abyValue[0];

            byte[] encryptedData = new byte[nBlobAesbyLength];
            Buffer.BlockCopy(abyValue, 1, encryptedData, 0, encryptedData.Length);

            byte[] hashData = new byte[abyValue.Length - nBlobAesbyLength - 1];
            Buffer.BlockCopy(abyValue, nBlobAesbyLength + 1, hashData, 0, hashData.Length);

            // Decrypt
            string strValue = Decrypt(encryptedData, DesKey);

            // Checksum
            byte[] abyHashCheck = GetHash(strValue);
            // The hash of the decrypted text must equal the stored hash; otherwise the value is
            // rejected with FormatException.
            if (!ByteArrayEqual(hashData, abyHashCheck))
            {
                throw new FormatException();
            }

            return strValue;
        }

        /// <summary>
        /// Reads and writes the encrypted GUID under the per-namespace LocalMachine key, using the
        /// braced "B" GUID format.
        /// </summary>
        private Guid RegistryGuid
        {
            get
            {
                RegistryKey rkey = Registry.LocalMachine.CreateSubKey(RegKeyName);
                byte[] abyValue = (byte[])rkey.GetValue(RegValueNameConst);
                string strValue = RegistryImport(abyValue);
                return new Guid(strValue);
            }
            set
            {
                RegistryKey rkey = Registry.LocalMachine.CreateSubKey(RegKeyName);
                byte[] abyValue = RegistryExport(value.ToString(GuidStringFormat));
                rkey.SetValue(RegValueNameConst, abyValue, RegistryValueKind.Binary);
            }
        }

        /// <summary>
        /// The date lives in value "Default" under ClassesRoot\CLSID\{guid}. Each get or set first
        /// decrypts RegistryGuid to locate that subkey, so a bad GUID blob also breaks date access.
        /// </summary>
        private DateTime RegistryDate
        {
            get
            {
                RegistryKey key32Bit = Registry.ClassesRoot.CreateSubKey(ClsidKey);
                RegistryKey keyVendor = key32Bit.CreateSubKey(RegistryGuid.ToString(GuidStringFormat));
                byte[] abyValue = (byte[])keyVendor.GetValue(Default);
                string strValue = RegistryImport(abyValue);
                return CmcLicenseProvider.ParseDate(strValue);
            }
            set
            {
                RegistryKey key32Bit = Registry.ClassesRoot.CreateSubKey(ClsidKey);
                RegistryKey keyVendor = key32Bit.CreateSubKey(RegistryGuid.ToString(GuidStringFormat));
                byte[] abyValue = RegistryExport(CmcLicenseProvider.FormatDate(value));
                keyVendor.SetValue(Default, abyValue, RegistryValueKind.Binary);
            }
        }

        /// <summary>
        /// Returns false on a length mismatch; otherwise it compares byte by byte and stops at the
        /// first difference.
        /// </summary>
        private static bool ByteArrayEqual(byte[] abyArray1, byte[] abyArray2)
        {
            bool bEquals = true;
            int nArrayLength = abyArray1.Length;
            if (nArrayLength != abyArray2.Length)
            {
                bEquals = false;
            }
            for (int i = 0; (bEquals && (i < nArrayLength)); ++i)
            {
                if (abyArray1[i] != abyArray2[i])
                {
                    bEquals = false;
                }
            }
            return bEquals;
        }

        /// <summary>
        /// Builds a new DES provider on every call. BlockSize 64 divided by 8 gives 8 characters,
        /// and the key is the last 8 characters of the unit ID, left-padded with '0'. For example,
        /// "1234" becomes "00001234" and "ABCDEFGHIJ" becomes "CDEFGHIJ". The IV is set to the same
        /// bytes as the key.
        /// </summary>
        private static DESCryptoServiceProvider DesKey
        {
            get
            {
                DESCryptoServiceProvider des = new DESCryptoServiceProvider();

                // 64bit key for DES is 8 characters
                int n64 = des.BlockSize / 8;

                // Unit ID can be less than 8 characters so pad the string
                string strKey = PdkApi.Platform.GetUnitIdStr().PadLeft(n64, '0');

                // prefer last 8 characters
                strKey = strKey.Substring(strKey.Length - n64);

                des.Key = new ASCIIEncoding().GetBytes(strKey);
                des.IV = des.Key;
                return des;
            }
        }

        /// <summary>
        /// Encrypt
        /// </summary>
        /// <param name="strText">Text to encrypt</param>
        /// <param name="clsKey">Algorithm</param>
        /// <returns>Encrypted text</returns>
        private static byte[] Encrypt(string strText, SymmetricAlgorithm clsKey)
        {
            // Open the streams and encrypt the data.
            MemoryStream clsMS = new MemoryStream();
            // WriteLine appends a newline that ReadLine in Decrypt strips, so the round trip
            // returns the original text. Closing the writer flushes the final padded block before
            // ToArray.
            CryptoStream clsCryptoStream = new CryptoStream(clsMS, clsKey.CreateEncryptor(), CryptoStreamMode.Write);
            StreamWriter clsWriter = new StreamWriter(clsCryptoStream);
            clsWriter.WriteLine(strText);
            clsWriter.Close();

            // Return the encrypted buffer.
            return clsMS.ToArray();
        }

        /// <summary>
        /// Decrypt
        /// </summary>
        /// <param name="abyEncrypted">Byte array to decode</param>
        /// <param name="clsKey">Decryption algorithm</param>
        /// <returns>Decrypted string</returns>
        private static string Decrypt(byte[] abyEncrypted, SymmetricAlgorithm clsKey)
        {
            // Open the streams and decrypt the data
            MemoryStream clsMS = new MemoryStream(abyEncrypted);
            // Reads only the first line, which matches the single WriteLine in Encrypt.
            CryptoStream clsCryptoStream = new CryptoStream(clsMS, clsKey.CreateDecryptor(), CryptoStreamMode.Read);
            StreamReader clsReader = new StreamReader(clsCryptoStream);
            return clsReader.ReadLine();
        }

        /// <summary>
        /// Hash
        /// </summary>
        /// <param name="strDataToHash">Data to be hashed</param>
        /// <returns>Byte array of the hash</returns>
        private static byte[] GetHash(string strDataToHash)
        {
            // Hashes the ASCII bytes of the plain text rather than the cipher text; SHA1 yields 20
            // bytes.
            MemoryStream clsMS = new MemoryStream(new ASCIIEncoding().GetBytes(strDataToHash));
            SHA1Managed clsSHA = new SHA1Managed();
            return clsSHA.ComputeHash(clsMS);
        }

        private Guid AssemblyGuid
        {
            get
            {
                // When the assembly has no GuidAttribute, this logs the problem and returns
                // Guid.Empty.
                Guid clsGuid = new Guid();
                object[] r_clsAttributes = ApplicationAssembly.GetCustomAttributes(typeof(System.Runtime.InteropServices.GuidAttribute), false);
                if (r_clsAttributes.Length > 0)
                {
                    System.Runtime.InteropServices.GuidAttribute clsGuidAttr = (System.Runtime.InteropServices.GuidAttribute)r_clsAttributes[0];
                    string strAssemblyGuid = clsGuidAttr.Value;
                    clsGuid = new Guid(strAssemblyGuid);
                }
                else
                {
                    Log.Instance().Err("No assembly GUID");
                }
                return clsGuid;
            }
        }

        private string RegKeyName
        {
            get
            {
                return k_strRegKeyName + NameSpace;
            }
        }

        private static string RegValueNameConst
        {
            get
            {
                return k_strRegValueName;
            }
        }

        /// <summary>
        /// Parsed on each read; a value never set parses to DateTime.MinValue through ParseDate.
        /// </summary>
        private DateTime DateActive
        {
            get
            {
                return CmcLicenseProvider.ParseDate(m_strDateActive);
            }
            set
            {
                m_strDateActive = CmcLicenseProvider.FormatDate(value);
            }
        }

        private Assembly ApplicationAssembly
        {
            get
            {
                return m_clsApplicationAssembly;
            }
            set
            {
                m_clsApplicationAssembly = value;
            }
        }

        private static string GuidStringFormat
        {
            get
            {
                return k_strGuidStringFormat;
            }
        }

        private static string ClsidKey
        {
            get
            {
                return k_strClsidKey;
            }
        }

        private static string Default
        {
            get
            {
                return k_strDefault;
            }
        }
    }
}
