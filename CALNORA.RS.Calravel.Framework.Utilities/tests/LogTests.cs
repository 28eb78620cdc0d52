/*
 * Drives the Log singleton from XML config files written to a temporary folder for each test. The
 * files set the filter level, auto-flush, indent size and a text writer with an optional maximum
 * size and overflow behaviour. Each test configures Log, writes entries, then calls Close, which
 * re-initialises Log with no arguments before reading the log file. Dispose repeats that reset and
 * deletes the folder, so every test starts from Log's defaults.
 */
using System;
using System.IO;
using Xunit;

namespace CALNORA.RS.Calravel.Framework.Utilities.Tests
{
    public class LogTests : IDisposable
    {
        /// <summary>
        /// xUnit creates a new instance for each test, so every test gets its own folder.
        /// </summary>
        private readonly string m_strDir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;

        public void Dispose()
        {
            Log.Instance().Init();
            Directory.Delete(m_strDir, true);
        }

        private string InitFromConfig(string strSettings, string strWriterAttributes)
        {
            string strLogFile = Path.Combine(m_strDir, "test.log");
            string strConfig = Path.Combine(m_strDir, "log.xml");
            // Builds the config as LOG, then SETTINGS, then a TEXT_WRITER element. The element's
            // attributes come from the caller, and its text is the log file path.
            File.WriteAllText(strConfig, "<LOG><SETTINGS>" + strSettings + "<TEXT_WRITER " + strWriterAttributes + ">" + strLogFile + "</TEXT_WRITER></SETTINGS></LOG>");
            Log.Instance().Init(strConfig);
            return strLogFile;
        }

        private static string Close(string strLogFile)
        {
            Log.Instance().Init();
            return File.ReadAllText(strLogFile);
        }

        [Fact]
        public void InitFromXmlConfigLogsFilteredEntriesToFile()
        {
            // Filter levels are comma-separated flag names combined with bitwise OR, so only
            // warnings and errors pass and the Info line below is dropped.
            string strLogFile = InitFromConfig("<FILTER_LEVEL>eERROR, eWARNING</FILTER_LEVEL><AUTO_FLUSH>false</AUTO_FLUSH><INDENT_SIZE>4</INDENT_SIZE>", "max_size=\"1\" on_max_size=\"eSTOP\"");
            Assert.Equal(Log.FilterLevel.eERROR | Log.FilterLevel.eWARNING, Log.Instance().ActiveFilterLevel);
            Assert.False(Log.Instance().AutoFlush);
            Assert.Equal(4, Log.Instance().IndentSize);

            Log.Instance().Warn("warned {0}", 42);
            Log.Instance().Info("not logged");
            // A null format argument must be written as "<null>" rather than failing.
            Log.Instance().Err("null arg {0}", (object)null);

            string strText = Close(strLogFile);
            Assert.Contains("eWARNING", strText);
            Assert.Contains("warned 42", strText);
            Assert.Contains("null arg <null>", strText);
            Assert.DoesNotContain("not logged", strText);
        }

        [Fact]
        public void InvalidOrMissingConfigKeepsDefaults()
        {
            // eNONE, "maybe" and "x" are each rejected, leaving the defaults eERROR, true and 2.
            InitFromConfig("<FILTER_LEVEL>eNONE</FILTER_LEVEL><AUTO_FLUSH>maybe</AUTO_FLUSH><INDENT_SIZE>x</INDENT_SIZE>", "");
            Assert.Equal(Log.FilterLevel.eERROR, Log.Instance().ActiveFilterLevel);
            Assert.True(Log.Instance().AutoFlush);
            Assert.Equal(2, Log.Instance().IndentSize);

            // A config path that does not exist also leaves the defaults in place.
            Log.Instance().Init(Path.Combine(m_strDir, "missing.xml"));
            Assert.Equal(Log.FilterLevel.eERROR, Log.Instance().ActiveFilterLevel);
        }

        [Fact]
        public void MaxSizeStopKeepsTheFileAndDropsLaterEntries()
        {
            // With eSTOP the earliest lines stay and later ones are dropped once the limit is
            // reached. The test expects the file to end between 1000 and 1300 characters.
            string strLogFile = InitFromConfig("<FILTER_LEVEL>eALL</FILTER_LEVEL>", "max_size=\"0.001\" on_max_size=\"eSTOP\"");
            for (int nLine = 0; nLine < 100; nLine++)
            {
                Log.Instance().Info("line {0:D3} of the log", nLine);
            }

            string strText = Close(strLogFile);
            Assert.Contains("line 000", strText);
            Assert.DoesNotContain("line 099", strText);
            Assert.InRange(strText.Length, 1000, 1300);
        }

        [Fact]
        public void MaxSizeOverwriteKeepsTheNewestHalf()
        {
            string strLogFile = InitFromConfig("<FILTER_LEVEL>eALL</FILTER_LEVEL>", "max_size=\"0.001\" on_max_size=\"eOVERWRITE\"");
            for (int nLine = 0; nLine < 100; nLine++)
            {
                Log.Instance().Info("line {0:D3} of the log", nLine);
            }

            string strText = Close(strLogFile);
            Assert.DoesNotContain("line 000", strText);
            Assert.Contains("line 099", strText);
            Assert.InRange(strText.Length, 400, 1300);
        }

        [Fact]
        public void ErrWithExceptionKeepsBracesOfTheException()
        {
            string strLogFile = InitFromConfig("<FILTER_LEVEL>eALL</FILTER_LEVEL>", "");
            try
            {
                throw new InvalidOperationException("bad {json} value");
            }
            catch (Exception clsException)
            {
                // The exception message contains braces. It has to be written as plain text,
                // because treating "{json}" as a format item would make formatting fail.
                Log.Instance().Err(clsException, "Failed to parse {0}", "reply");
                Log.Instance().Err(clsException);
            }
            // This exception was never thrown, so it has no stack trace; its message must still be
            // logged.
            Log.Instance().Err(new InvalidOperationException("never thrown"));

            string strText = Close(strLogFile);
            Assert.Contains("Failed to parse reply", strText);
            // Splitting on the message and counting separators shows it appears exactly twice,
            // once for each Err call inside the catch.
            Assert.Equal(2, strText.Split(new[] { "bad {json} value" }, StringSplitOptions.None).Length - 1);
            Assert.Contains("never thrown", strText);
        }
    }
}
