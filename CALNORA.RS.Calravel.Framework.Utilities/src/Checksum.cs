using System;
using System.Text;
using System.IO;
using System.Security.Cryptography;
using System.Data;
using System.Globalization;

namespace CALNORA.RS.Calravel.Framework.Utilities
{
    public static class Checksum
    {
        public static bool ChecksumXMLFile(string strFilename, string strChecksumAttrib, string strSecretHashVal)
        {
            bool bRet = false;
            DataSet dsResults = null;
            try
            {
                dsResults = new DataSet();
                dsResults.Locale = CultureInfo.InvariantCulture;
                dsResults.ReadXml(strFilename);

                for (int iTable = 0; iTable < dsResults.Tables.Count && bRet == false; ++iTable)
                {
                    foreach (DataRow drRow in dsResults.Tables[iTable].Rows)
                    {
                        if (DataSetUtility.HasColumnData(strChecksumAttrib, drRow))
                        {
                            drRow[strChecksumAttrib] = string.Empty;

                            string strVal = dsResults.GetXml();
                            if (strSecretHashVal != null) { strVal += strSecretHashVal; }

                            using (MemoryStream msMemStream = new MemoryStream(Encoding.Unicode.GetBytes(strVal)))
                            {
                                using (SHA1Managed sha1 = new SHA1Managed())
                                {
                                    byte[] result = sha1.ComputeHash(msMemStream);
                                    drRow[strChecksumAttrib] = Convert.ToBase64String(result);

                                    dsResults.WriteXml(strFilename);
                                    bRet = true;

                                }
                            }
                            break;
                        }
                    }
                }
            }
            catch (Exception exInst)
            {
                Log.Instance().Err(exInst);
                bRet = false;
            }
            finally
            {
                if(dsResults != null)
                { dsResults.Dispose(); }
            }
            return bRet;
        }
    }
}
