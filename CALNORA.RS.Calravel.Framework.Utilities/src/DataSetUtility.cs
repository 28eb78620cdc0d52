using System;
using System.Data;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.IO;

namespace CALNORA.RS.Calravel.Framework.Utilities
{   
    public static class DataSetUtility
    {

        private const string k_strTagValPostfix = "_Text";              // DatabaseName_TableName_FieldDisplayName

        private const string k_strTableIdPostfix = "_Id";               // DatabaseName_TableName_Id

        private const string k_strParentIdPostfix = "_Id_0";            // DatabaseName_DBTableParentColumnRelation_Id_0

        /// <summary>
        /// Postfix given text with value tag.
        /// </summary>
        /// <param name="strTag"></param>
        /// <returns></returns>
        public static string PostfixTagVal(string strTag)
        {
            return strTag + k_strTagValPostfix;
        }

        /// <summary>
        /// Postfix given text with table id tag.
        /// </summary>
        /// <param name="strTable"></param>
        /// <returns></returns>
        public static string PostfixTableId(string strTable)
        {
            return strTable + k_strTableIdPostfix;
        }

        /// <summary>
        /// Postfix given text with table parent id tag.
        /// </summary>
        /// <param name="strTable"></param>
        /// <returns></returns>
        public static string PostfixParentId(string strTable)
        {
            return strTable + k_strParentIdPostfix;
        }

        /// <summary>
        /// Check if given row has data noted by given column.
        /// </summary>
        /// <param name="strCol"></param>
        /// <param name="rsRow"></param>
        /// <returns></returns>
        public static bool HasColumnData(string strCol, DataRow rsRow)
        {
            return ((rsRow.Table.Columns.Contains(strCol)) && (rsRow[strCol] != DBNull.Value));
        }

        /// <summary>
        /// Read value from the selected column of a row and return it as enumeration.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="strCol"></param>
        /// <param name="rsRow"></param>
        /// <returns></returns>
        public static T ReadEnum<T>(string strCol, DataRow rsRow, T eDefaultVal)
        {
            T tResult;
            if (HasColumnData(strCol, rsRow))
            {
                tResult = (T)(Enum.Parse(typeof(T), rsRow[strCol].ToString(), true));
            }
            else
            {
                tResult = eDefaultVal;
            }
            return tResult;
        }

        /// <summary>
        /// Read integer value from the selected column of a row.
        /// </summary>
        /// <param name="strCol"></param>
        /// <param name="rsRow"></param>
        /// <param name="nDefaultVal"></param>
        /// <returns></returns>
        public static int ReadInt32(string strCol, DataRow rsRow, int nDefaultVal)
        {
            int nResult;
            if (HasColumnData(strCol, rsRow))
            {
                nResult = int.Parse(rsRow[strCol].ToString(), CultureInfo.InvariantCulture);
            }
            else
            {
                nResult = nDefaultVal;
            }
            return nResult;
        }

        /// <summary>
        /// Read string value from the selected column of a row.
        /// </summary>
        /// <param name="strCol"></param>
        /// <param name="rsRow"></param>
        /// <param name="strDefaultVal"></param>
        /// <returns></returns>
        public static string ReadStr(string strCol, DataRow rsRow, string strDefaultVal)
        {
            string strResult;
            if (HasColumnData(strCol, rsRow))
            {
                strResult = rsRow[strCol].ToString();
            }
            else
            {
                strResult = strDefaultVal;
            }
            return strResult;
        }

        public static void ValidateChecksum(DataSet dbPlainText, DataRow rsChecksum, string strChecksumAttrib, string strSecretHashVal)
        {
            string strChecksumString = rsChecksum[strChecksumAttrib].ToString();
            byte[] ChecksumRef = Convert.FromBase64String(strChecksumString);
            Log.Instance().Info("Checksum = {0}", strChecksumString);
            rsChecksum[strChecksumAttrib] = string.Empty;

            Byte[] inArr;
            UnicodeEncoding clsUnicode = new UnicodeEncoding();
            inArr = clsUnicode.GetBytes(dbPlainText.GetXml() + strSecretHashVal);

            byte[] HashVal;
            using (MemoryStream msInput = new MemoryStream(inArr))
            using (var hashAlg = new SHA1Managed())
            {
                HashVal = hashAlg.ComputeHash(msInput);
            }

            if (!FixedTimeEquals(ChecksumRef, HashVal))
            {
                throw new CryptographicException("Invalid checksum");
            }
        }

        private static bool FixedTimeEquals(byte[] left, byte[] right)
        {
            if (left.Length != right.Length)
            {
                return false;
            }
            int nDiff = 0;
            for (int idx = 0; idx < left.Length; idx++)
            {
                nDiff |= left[idx] ^ right[idx];
            }
            return nDiff == 0;
        }
    }
}
