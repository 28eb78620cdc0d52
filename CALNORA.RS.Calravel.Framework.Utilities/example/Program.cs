/*
 * Console walk-through of the Utilities library. It initialises logging from the config path given
 * as the first argument, or from log.xml beside the executable. It gives every alarm state a
 * display string and prints the band for several offsets, then reports two progress parts into one
 * Progress object. Finally it checksums a small XML file and validates it with the right secret
 * and a wrong one. The singleton manager is disposed only after the last log entry.
 */
using System;
using System.Data;
using System.IO;
using CALNORA.RS.Calravel.Framework.Utilities;

namespace CALNORA.RS.Calravel.Framework.Utilities.Example
{
    /// <summary>
    /// Example of the Utilities library: logging from an XML config file, alarm bands,
    /// progress, enum display strings and a checksummed XML data file.
    /// Usage: CALNORA.RS.Calravel.Framework.Utilities.Example.exe [log config file]  (the log goes where the config says)
    /// </summary>
    public static class Program
    {
        public static void Main(string[] astrArgs)
        {
            Log.Instance().Init(astrArgs.Length > 0 ? astrArgs[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log.xml"));
            Log.Instance().Info("Utilities example started");

            foreach (AlarmBands.State eState in Enum.GetValues(typeof(AlarmBands.State)))
            {
                // The display string drops the first character of the enum name and lowercases the
                // rest.
                LocalisationManager.Instance().SetEnumDisplayString(eState, eState.ToString().Substring(1).ToLowerInvariant());
            }
            AlarmBands clsBands = new AlarmBands(0.0, 0.1, 0.5, 1.0, 2.0);
            // NaN is included to show how a non-numeric offset is classified.
            foreach (double fValue in new[] { 0.02, 0.08, 0.15, 0.5, double.NaN })
            {
                AlarmBands.State eState = clsBands.GetAlarmState(fValue);
                Console.WriteLine("Offset {0,5} mm: {1}", fValue, LocalisationManager.Instance().GetEnumToString(eState));
            }

            Progress clsProgress = new Progress();
            clsProgress.OnProgress += clsValue => Console.WriteLine("Progress {0}%: {1}", clsProgress.Percentage, clsProgress.Text);
            clsProgress.OnDone += clsValue => Console.WriteLine("A part is done, overall {0}", clsProgress.State);
            clsProgress.OnAbort += clsValue => Console.WriteLine("A part was aborted, overall {0}", clsProgress.State);
            // Both values report into clsProgress, so each assignment below can raise its handlers
            // and change the overall state they print.
            Progress.Value clsHead = new Progress.Value(clsProgress);
            Progress.Value clsRadio = new Progress.Value(clsProgress);
            clsHead.Percentage = 40;
            clsRadio.Text = "radio firmware";
            clsRadio.Percentage = 100;
            clsRadio.State = Progress.Status.eDONE;
            clsHead.State = Progress.Status.eABORTED;

            string strFile = Path.Combine(Path.GetTempPath(), "utilities-example.xml");
            File.WriteAllText(strFile, "<CONFIG><HEAD><SERIAL>1234</SERIAL><CHECKSUM>-</CHECKSUM></HEAD></CONFIG>");
            // Writes into the CHECKSUM element a checksum computed with the given secret.
            Checksum.ChecksumXMLFile(strFile, "CHECKSUM", "example secret");
            foreach (string strSecret in new[] { "example secret", "other secret" })
            {
                // The file is read again on each pass, because ValidateChecksum empties the
                // checksum cell of the row it is given.
                DataSet dsConfig = new DataSet();
                dsConfig.ReadXml(strFile);
                DataRow drHead = dsConfig.Tables["HEAD"].Rows[0];
                try
                {
                    // Hashes the dataset XML with the checksum cleared, plus the secret, and
                    // compares it with the stored Base64 value. With the other secret the hashes
                    // differ, and a CryptographicException is caught below.
                    DataSetUtility.ValidateChecksum(dsConfig, drHead, "CHECKSUM", strSecret);
                    Console.WriteLine("Checksum valid with '{0}': serial {1}", strSecret, DataSetUtility.ReadInt32("SERIAL", drHead, 0));
                }
                catch (Exception clsException)
                {
                    Log.Instance().Err(clsException, "Checksum check with '{0}'", strSecret);
                    Console.WriteLine("Checksum refused with '{0}': {1}", strSecret, clsException.Message);
                }
            }
            File.Delete(strFile);

            Log.Instance().Info("Utilities example finished");
            // Done after the final log entry, so that entry is written before the singletons are
            // disposed.
            SingletonManager.Instance().Dispose();
            Console.WriteLine("Log written as the config file says (example.log in the current directory by default)");
        }
    }
}
