using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Threading;
using System.Text;
using System.Data;

namespace CALNORA.RS.Calravel.Framework.Utilities
{
	/// <summary>
	/// Utility class to do a debug log.
	/// Implemented as a singleton, see Log.Instance()
	/// </summary>
    public sealed class Log : IDisposable
    {
        #region Type Declarations 
        /// <summary>
        /// Filter levels on the log output
        /// </summary>
        [Flags]
        public enum FilterLevel
        {
            eALL = eERROR | eWARNING | eINFO | eCOMMS | eDEBUG,
            eERROR = 1 << 0,
            eWARNING = 1 << 1,
            eINFO = 1 << 2,
            [Obsolete("Only call Debug Logging methods during branch development / troubleshooting")]
            eDEBUG = 1 << 3,
            eCOMMS = 1 << 4
        };
        #endregion

        #region Constants
        // Defaults
        private const int k_nDefaultIndentLevel = 0;
		private const int k_nDefaultIndentSize = 2;
		private const int k_nSizePrefix = 30;
        private const FilterLevel k_eDefaultFilterLevel = FilterLevel.eERROR;
        private const bool k_bDefaultAutoFlush = true;

        // Xml config file
        private const string k_strFilterLevelTag = "FILTER_LEVEL";
        private const string k_strAutoFlushTag = "AUTO_FLUSH";
        private const string k_strIndentSizeTag = "INDENT_SIZE";
        private const string k_strTextWriterTag = "TEXT_WRITER";
        private const string k_strMaxSizeAttrib = "max_size";
        private const string k_strOnMaxSizeAttrib = "on_max_size";
        #endregion

        #region Member Variables
        private List<TraceListener> m_aclsListeners = new List<TraceListener>();
        private Stopwatch m_clsStopwatch;
        // Thread-safe instance data
        private int m_nIndentLevel;
        #endregion

        #region Properties
        /// <summary>
        /// The active level of filter on the messages being logged.
        /// If a message being logged does not match the current filter level, it WILL NOT be logged.
        /// </summary>
        public FilterLevel ActiveFilterLevel
        { 
            get; 
            set; 
        }

        /// <summary>
        /// Should the listeners be flushed after writing.
        /// </summary>
        public bool AutoFlush
        {
            get
            {
                return Trace.AutoFlush;
            }
            set
            {
                Trace.AutoFlush = value;
            }
        }

        /// <summary>
        /// The current indent level.
        /// </summary>
        public int IndentLevel
        {
            get
            {
                return m_nIndentLevel;
            }
            set
            {
                Interlocked.Exchange(ref m_nIndentLevel, (value > 0 ? value : 0));
            }
        }

        /// <summary>
        /// The number of spaces in an indent.
        /// </summary>
        public int IndentSize
        {
            get
            {
                return Trace.IndentSize;
            }
            set
            {
                Trace.IndentSize = value;
            }
        }
        #endregion

        #region Construction / Destruction
        /// <summary>
        /// Get the log instance stored by the singleton.
        /// </summary>
        /// <returns>Log instance</returns>
        [DebuggerHidden]
        public static Log Instance()
        {
            return Singleton<Log>.Instance();
        }

        /// <summary>
        /// Default constructor, set to default values.
        /// </summary>
        private Log()
        {
            // Ensure log is initialised to default values
            Init();

            // Create stopwatch to obtain a timestamp
            // on log writes
            m_clsStopwatch = new Stopwatch();
        }

        /// <summary>
        /// Releases all resources used by this instance.
        /// </summary>
        public void Dispose()
        {
            ReleaseListeners();
        }
        #endregion

        #region Operations
        /// <summary>
        /// Reset the log to the default (disabled) state
        /// </summary>
        public void Init()
        {
            ReleaseListeners();

            ActiveFilterLevel = k_eDefaultFilterLevel;
            AutoFlush = k_bDefaultAutoFlush;
            IndentSize = k_nDefaultIndentSize;
            IndentLevel = k_nDefaultIndentLevel;
        }

        /// <summary>
        /// Initialise the log reading settings from an XML config file
        /// </summary>
        /// <param name="strConfigFile">Filename of XML file containing settings</param>
        public void Init(string strConfigFile)
        {
            // Ensure log is initialised to default values
            Init();

            // Retrieve configuration data from XML file
            DataSet clsDataSetConfig = ParseConfigData(strConfigFile);

            // If there is no config data do not attempt to initialise the Log
            if (clsDataSetConfig != null)
            {
                // Iterate rows within config file to determine
                // log initialisation settings
                foreach (DataTable clsDataTableConfig in clsDataSetConfig.Tables)
                {
                    foreach (DataRow clsDataRowConfig in clsDataTableConfig.Rows)
                    {
                        // Iterate all columns checking for log setting tags
                        foreach (DataColumn clsDataColumnConfig in clsDataTableConfig.Columns)
                        {
                            if (clsDataColumnConfig.ColumnName == k_strFilterLevelTag)
                            {
                                // Set the filter level
                                SetFilterLevel(clsDataRowConfig[clsDataColumnConfig].ToString());
                            }
                            else if (clsDataColumnConfig.ColumnName == k_strAutoFlushTag)
                            {
                                // Set auto flush enabled/disable
                                SetAutoFlush(clsDataRowConfig[clsDataColumnConfig].ToString());
                            }
                            else if (clsDataColumnConfig.ColumnName == k_strIndentSizeTag)
                            {
                                // Set indent size
                                SetIndentSize(clsDataRowConfig[clsDataColumnConfig].ToString());
                            }
                            else if (clsDataColumnConfig.ColumnName == k_strTextWriterTag ||
                                     clsDataColumnConfig.ColumnName == DataSetUtility.PostfixTagVal(k_strTextWriterTag))
                            {
                                AddTextWriterListener(clsDataRowConfig, clsDataColumnConfig);
                            }
                        }
                    }
                }

                LogMessage(FilterLevel.eALL, "Log Initialised {0}", DateTime.UtcNow.ToString(CultureInfo.InvariantCulture));
            }
        }

        /// <summary>
        /// Open a log file
        /// </summary>
        /// <param name="strFilename">File path.  If it does not exist it is created and not truncated.</param>
        public TextWriterLogListener AddTextWriterListener(string strFilename)
        {
            TextWriterLogListener clsTextWriterLogListener = null;

            try
            {
                // Create a log listener
                clsTextWriterLogListener = new TextWriterLogListener(strFilename);

                // Start logging
                Trace.Listeners.Add(clsTextWriterLogListener);
                
                // Save track of listeners
                m_aclsListeners.Add(clsTextWriterLogListener);
            }
            catch (Exception) 
            {
                // By design, just fail quietly
                clsTextWriterLogListener = null;
            }

            return clsTextWriterLogListener;
        }

        /// <summary>
        /// Log an error message if a condition is false.
        /// <para>
        /// Assert only operates in DEBUG builds.
        /// </para>
        /// </summary>
        /// <param name="bCondition">ASSERT if false</param>
        /// <param name="strDesc">Message to log including formatting markers</param>
        /// <param name="aclsArgs">Additional parameters</param>
        [Conditional("DEBUG")]
        public void Assert(bool bCondition, string strDesc, params object[] aclsArgs)
        {
            if (!bCondition)
            {
                // Time since the last entry, as LogMessage gives it
                m_clsStopwatch.Stop();
                string strMsg = CreateMsgPrefix(FilterLevel.eERROR, m_clsStopwatch.ElapsedMilliseconds);
                strMsg = strMsg.PadRight(strMsg.Length + IndentLevel * IndentSize);

                Trace.Write(strMsg);
                strMsg = string.Format(LocalisationManager.Instance().GetCulture(), strDesc, aclsArgs) +
                         string.Format(LocalisationManager.Instance().GetCulture(), " ({0})", System.DateTime.Now);
                Trace.WriteLine(strMsg);
                m_clsStopwatch.Reset();
                m_clsStopwatch.Start();
            }
        }

        /// <summary>
        /// Log an error message if a condition is false.
        /// <para>
        /// Verify occurs in any build.
        /// </para>
        /// </summary>
        /// <param name="bCondition">Called if false</param>
        /// <param name="strDesc">Message to log including formatting markers</param>
        /// <param name="aclsArgs">Additional parameters</param>
        public void Verify(bool bCondition, string strDesc, params object[] aclsArgs)
        {
            if (!bCondition)
            {
                Err(strDesc, aclsArgs);
            }
        }

        /// <summary>
        /// Log an exception
        /// </summary>
        /// <param name="excpToLog"></param>
        public void Err(System.Exception excpToLog)
        {
            Err(excpToLog, string.Empty, null);
        }

        /// <summary>
        /// Log an exception with additional descriptive information.
        /// </summary>
        /// <param name="excpToLog"></param>
        /// <param name="strDesc"></param>
        /// <param name="aclsArgs"></param>
        public void Err(System.Exception excpToLog, string strDesc, params object[] aclsArgs)
        {
            StringBuilder clsStringBuilder = new StringBuilder();

            string strStackTrace = (excpToLog.StackTrace ?? string.Empty).TrimStart(new char[] { ' ' });
            string strSpacePrefix = new string(' ', Log.k_nSizePrefix);

            if (!string.IsNullOrEmpty(strDesc))
            {
                clsStringBuilder.AppendLine();
            }
            clsStringBuilder.AppendLine("Exception:".PadRight(k_nSizePrefix) + excpToLog.GetType());
            clsStringBuilder.AppendLine("Message:".PadRight(k_nSizePrefix) + excpToLog.Message);
            for (Exception clsInnerException = excpToLog.InnerException; clsInnerException != null; clsInnerException = clsInnerException.InnerException)
            {
                clsStringBuilder.AppendLine("InnerException:".PadRight(k_nSizePrefix) + clsInnerException.GetType());
                clsStringBuilder.AppendLine("Message:".PadRight(k_nSizePrefix) + clsInnerException.Message);
            }
            strStackTrace = "Stack:".PadRight(k_nSizePrefix) + strStackTrace.Replace("\n   ", "\n" + strSpacePrefix);
            clsStringBuilder.AppendLine(strStackTrace);
            clsStringBuilder.Append(strSpacePrefix);

            // The exception's text is no format string: escape it when the description is formatted
            string strException = clsStringBuilder.ToString();
            Err(strDesc + ((aclsArgs != null && aclsArgs.Length > 0) ? strException.Replace("{", "{{").Replace("}", "}}") : strException), aclsArgs);
        }

        /// <summary>
        /// Log an error message
        /// </summary>
        /// <param name="strDesc">Message to log including formatting markers</param>
        /// <param name="aclsArgs">Additional parameters</param>
        public void Err(string strDesc, params object[] aclsArgs)
        {
            LogMessage(FilterLevel.eERROR, strDesc, aclsArgs);
        }

        /// <summary>
        /// Log a warning
        /// </summary>
        /// <param name="strDesc">Message to log including formatting markers</param>
        /// <param name="aclsArgs">Additional parameters</param>
        public void Warn(string strDesc, params object[] aclsArgs)
        {
            LogMessage(FilterLevel.eWARNING, strDesc, aclsArgs);
        }

        /// <summary>
        /// Log an info message
        /// </summary>
        /// <param name="strDesc">Message to log including formatting markers</param>
        /// <param name="aclsArgs">Additional parameters</param>
        public void Info(string strDesc, params object[] aclsArgs)
        {
            LogMessage(FilterLevel.eINFO, strDesc, aclsArgs);
        }

        /// <summary>
        /// Log a comms message
        /// </summary>
        /// <param name="strDesc">Message to log including formatting markers</param>
        /// <param name="aclsArgs">Additional parameters</param>
        public void Comms(string strDesc, params object[] aclsArgs)
        {
            LogMessage(FilterLevel.eCOMMS, strDesc, aclsArgs);
        }

        /// <summary>
        /// Log a debug message.
        /// <para>
        /// This will only occur in debug builds and should only be used in
        /// branch development (not in main code base).
        /// </para>
        /// </summary>
        /// <param name="strDesc">Message to log including formatting markers</param>
        /// <param name="aclsArgs">Additional parameters</param>
        [Obsolete("Only call Debug Logging methods during branch development / troubleshooting")]
        [Conditional("DEBUG")]
        public void Debug(string strDesc, params object[] aclsArgs)
        {
            LogMessage(FilterLevel.eDEBUG, strDesc, aclsArgs);
        }

        /// <summary>
        /// Indent
        /// </summary>
        public void Indent()
        {
            Interlocked.Increment(ref m_nIndentLevel);
        }

        /// <summary>
        /// Unindent
        /// </summary>
        public void Unindent()
        {
            int nIndentLevel;
            do
            {
                nIndentLevel = m_nIndentLevel;
            } while (nIndentLevel > 0 && Interlocked.CompareExchange(ref m_nIndentLevel, nIndentLevel - 1, nIndentLevel) != nIndentLevel);
        }

        /// <summary>
        /// Flushes the output buffer for all log listeners
        /// </summary>
        public void Flush()
        {
            Trace.Flush();
        }
        #endregion

        #region Support
        /// <summary>
        /// Parse XML config data stored in passed file
        /// </summary>
        /// <param name="strConfigFile">Config XML file to be parsed</param>
        /// <returns>Parsed config file data</returns>
        private DataSet ParseConfigData(string strConfigFile)
        {
            // Create a schema that can be used to verify/ parse config file.
            DataSet clsDataSetConfig = null;

            try
            {
                // Create structures
                clsDataSetConfig = new DataSet();
                clsDataSetConfig.Locale = CultureInfo.InvariantCulture;

                // Read schema and data from xml file
                clsDataSetConfig.ReadXml(strConfigFile);
            }
            catch (Exception)
            {
                // Continue, return empty result.
                clsDataSetConfig = null;
            }

            return clsDataSetConfig;
        }

        /// <summary>
        /// Set the auto flush setting based on value passed
        /// </summary>
        /// <param name="strAutoFlush">Value representing true or false</param>
        private void SetAutoFlush(string strAutoFlush)
        {
            try
            {
                AutoFlush = Boolean.Parse(strAutoFlush);
            }
            catch (Exception)
            {
                AutoFlush = k_bDefaultAutoFlush;
            }
        }

        /// <summary>
        /// Set the filter level based on value passed
        /// </summary>
        /// <param name="strFilterLevel">Value representing filter level</param>
        private void SetFilterLevel(string strFilterLevel)
        {
            try
            {
                ActiveFilterLevel = (FilterLevel)Enum.Parse(typeof(FilterLevel), strFilterLevel, true);
            }
            catch (Exception)
            {
                ActiveFilterLevel = k_eDefaultFilterLevel;
            }
        }

        /// <summary>
        /// Set the indent size based on value passed
        /// </summary>
        /// <param name="strIndentSize">Value representing indent size</param>
        private void SetIndentSize(string strIndentSize)
        {
            try
            {
                IndentSize = Int32.Parse(strIndentSize, LocalisationManager.Instance().GetCulture());
            }
            catch (Exception)
            {
                IndentSize = k_nDefaultIndentSize;
            }
        }

        private void AddTextWriterListener(DataRow clsDataRowConfig, DataColumn clsDataColumnTextWriter)
        {
            TextWriterLogListener clsListener = AddTextWriterListener(clsDataRowConfig[clsDataColumnTextWriter].ToString());
            if (clsListener != null)
            {
                try
                {
                    if (DataSetUtility.HasColumnData(k_strMaxSizeAttrib, clsDataRowConfig))
                    {
                        clsListener.MaxFilesize =
                            Double.Parse(clsDataRowConfig[k_strMaxSizeAttrib].ToString(),
                                         LocalisationManager.Instance().GetCulture());
                    }
                    clsListener.OnMaxSizeBehaviour = DataSetUtility.ReadEnum(k_strOnMaxSizeAttrib, clsDataRowConfig,
                                                                             clsListener.OnMaxSizeBehaviour);
                }
                catch (Exception)
                {
                    // Keep the listener defaults if the attributes are missing or invalid
                }
            }
        }

        /// <summary>
        /// Log string message with formatting embedded within passed parameters
        /// </summary>
        /// <param name="eFilterLevel">The filter level of log message.</param>
        /// <param name="strDesc">The message.</param>
        /// <param name="aclsArgs">Additional argument data for parse into message string</param>
        private void LogMessage(FilterLevel eFilterLevel, string strDesc, params object[] aclsArgs)
        {
            // Only log message if within correct log level
            if ((eFilterLevel & ActiveFilterLevel) != 0)
            {
                try
                {
                    // Frame the message
                    m_clsStopwatch.Stop();
                    string strPrefix = CreateMsgPrefix(eFilterLevel, m_clsStopwatch.ElapsedMilliseconds);
                    strPrefix = strPrefix.PadRight(strPrefix.Length + IndentLevel * IndentSize);
                    string strMsg;

                    // If we have additional data reference in the log message, substitute it
                    if (((aclsArgs != null) && (aclsArgs.Length > 0)))
                    {
                        // Special handling for <null> values
                        if ((aclsArgs.Length == 1) && (aclsArgs[0] == null))
                        {
                            strMsg = string.Format(LocalisationManager.Instance().GetCulture(),
                                strDesc, "<null>");
                        }
                        else
                        {
                            strMsg = string.Format(LocalisationManager.Instance().GetCulture(),
                                strDesc, aclsArgs);
                        }
                    }
                    else
                    {
                        strMsg = strDesc;
                    }

					// Make sure embedded linefeeds are properly indented
					strMsg = strMsg.Replace("\r\n", "\r\n" + new String(' ', strPrefix.Length));

                    strMsg = string.Format("{0}{1}", strPrefix, strMsg);

                    // Write the message
                    Trace.Write(strMsg + Environment.NewLine);

                    Trace.WriteLineIf(strMsg.Length > 254, "...");
                }
                catch (Exception)
                {
                    // After logging has failed alot, try to catch and ignore exceptions...
                }
                finally // Restart the normal stopwatch
                {
                    m_clsStopwatch.Reset();
                    m_clsStopwatch.Start();
                }
            }
        }

        /// <summary>
        /// Apply log header information
        /// <para>Specifically, add message filter level, threadID
        /// and TimeStamp - at this stage, we also pad the string
        /// to *always* ahve the same length (so they can be read
        /// down the 3rd column easily in Excel)
        /// </para>
        /// </summary>
        /// <param name="eFilterLevel">Message filter level</param>
        /// <param name="nElapsedMilliseconds">Elapsed milliseconds timer</param>
        /// <returns>Log message</returns>
        private string CreateMsgPrefix(FilterLevel eFilterLevel, long nElapsedMilliseconds)
        {
            return (String.Format("{0} 0x{1:X} ({2})",
                                  eFilterLevel.ToString().PadRight("eWARNING  ".Length),
                                  Thread.CurrentThread.ManagedThreadId,
                                  nElapsedMilliseconds)).

                        PadRight(k_nSizePrefix) + ":";
        }

        private void ReleaseListeners()
        {
            foreach (TraceListener clsListener in m_aclsListeners)
            {
                try
                {
                    Trace.Listeners.Remove(clsListener);
                    DisposeUtility.SafeDispose(clsListener);
                }
                catch (Exception clsException)
                {
                    Trace.Assert(false, GetType().Name + ".ReleaseListeners", clsException.Message);
                }
            }
            m_aclsListeners.Clear();
        }
        #endregion
    }

    public class TextWriterLogListener : TextWriterTraceListener
    {
        public enum OnMaxSize
        {
            eSTOP,
            eOVERWRITE,
        }

        #region Constants
        private const double k_fDefaultMaxFilesizeMB = 2.0;
        private const OnMaxSize k_eDefaultOnMaxSize = OnMaxSize.eOVERWRITE;
        #endregion

        #region Member Variables
        private double m_fMaxFilesizeMB;
        private OnMaxSize m_eOnMaxSize;
        private System.IO.FileStream m_clsLogFileStream;
        #endregion

        #region Construction
        /// <summary>
        /// Constructor.
        /// </summary>
        private TextWriterLogListener()
        {
            InitToDefaults();
        }

        /// <summary>
        /// Open or create a log file and start logging to it.
        /// </summary>
        /// <param name="strLogFnm">Filename</param>
        public TextWriterLogListener(string strLogFnm)
            :
                this()
        {
            CreateStreamWriter(strLogFnm);
        }
        #endregion

        #region Operations
        /// <summary>
        /// Write a message to the log file.
        /// </summary>
        /// <param name="strMessage">Message to write</param>
        public override void Write(string strMessage)
        {
            try
            {
                double fFilesizeMB = m_clsLogFileStream.Length / 1024.0 / 1024.0;
                if (fFilesizeMB > MaxFilesize)
                {
                    switch (OnMaxSizeBehaviour)
                    {
                        case OnMaxSize.eSTOP:
                            break;
                        case OnMaxSize.eOVERWRITE:
                        default:
                            TruncateLogFile();
                            base.Write(strMessage);
                            break;
                    }
                }
                else
                {
                    base.Write(strMessage);
                }
            }
            catch (Exception excp)
            {
                excp.ToString();
            }
        }
        #endregion

        #region Properties
        /// <summary>
        /// Size (in Mb) at which on size behaviour will be invoked.
        /// </summary>
        public double MaxFilesize
        {
            get
            {
                return m_fMaxFilesizeMB;
            }
            set
            {
                if (value > 0)
                {
                    m_fMaxFilesizeMB = value;
                }
                else
                {
                    m_fMaxFilesizeMB = k_fDefaultMaxFilesizeMB; //default
                }
            }
        }

        /// <summary>
        /// Action to take when max file size is hit.
        /// </summary>
        public OnMaxSize OnMaxSizeBehaviour
        {
            get
            {
                return m_eOnMaxSize;
            }
            set
            {
                m_eOnMaxSize = value;
            }
        }
        #endregion

        #region Support
        /// <summary>
        /// Initialise to sensible defaults.
        /// </summary>
        private void InitToDefaults()
        {
            MaxFilesize = k_fDefaultMaxFilesizeMB;
            OnMaxSizeBehaviour = k_eDefaultOnMaxSize;
        }

        /// <summary>
        /// Set-up file stream to write to this file.
        /// </summary>
        /// <param name="strLogFnm">Filename</param>
        private void CreateStreamWriter(string strLogFnm)
        {
            DisposeUtility.SafeDispose(m_clsLogFileStream);
            m_clsLogFileStream = new System.IO.FileStream(strLogFnm, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.ReadWrite);
            m_clsLogFileStream.Position = m_clsLogFileStream.Length;
            Writer = new System.IO.StreamWriter(m_clsLogFileStream);
        }

        /// <summary>
        /// Truncate log file when it gets too big:
        /// By writing chunks of it onto itself.
        /// </summary>
        private void TruncateLogFile()
        {
            string strLogFnm = m_clsLogFileStream.Name;
            try
            {
                string strTempFnm = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(strLogFnm), "tmp" + System.IO.Path.GetFileName(strLogFnm));

                using (System.IO.FileStream f = new System.IO.FileStream(strTempFnm, System.IO.FileMode.Create, System.IO.FileAccess.Write))
                {
                    m_clsLogFileStream.Position = m_clsLogFileStream.Length/2;
                    long nBytesToWrite = m_clsLogFileStream.Length - m_clsLogFileStream.Position;
                    byte[] abyData = new byte[1024];
                    while (nBytesToWrite > 0)
                    {
                        int nNumBytes = (nBytesToWrite > 1024) ? 1024 : (int)nBytesToWrite;
                        m_clsLogFileStream.Read(abyData, 0, nNumBytes);
                        f.Write(abyData, 0, nNumBytes);
                        nBytesToWrite -= nNumBytes;
                    }
                }
                //Close the old log file
                Writer.Dispose();
                m_clsLogFileStream = null;
                //Delete it
                System.IO.File.Delete(strLogFnm);
                //Now rename the temp file
                System.IO.File.Move(strTempFnm, strLogFnm);
                //Now open the new file for writing
                CreateStreamWriter(strLogFnm);
            }
            catch
            {
                // Keep logging to the file, truncated or not
                if (m_clsLogFileStream == null)
                {
                    CreateStreamWriter(strLogFnm);
                }
            }
        }
        #endregion
    }
}
