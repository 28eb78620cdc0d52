/*
 * Covers the smaller utilities: the order in which Singleton and SingletonManager dispose
 * instances, and ClassLoader creating types from an assembly path. It also covers checksums stored
 * in XML files and checked through a DataSet, AlarmBands classification, and Progress combining
 * several values, raising events and allowing concurrent reads. IPlugin and Plugin give
 * ClassLoader an implementation to find in this assembly. s_astrDisposed records the order in
 * which the singleton fixtures are disposed.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Security.Cryptography;
using System.Threading;
using Xunit;

namespace CALNORA.RS.Calravel.Framework.Utilities.Tests
{
    /// <summary>
    /// ClassLoader.Create&lt;IPlugin&gt; is expected to resolve this interface to Plugin in this
    /// assembly.
    /// </summary>
    public interface IPlugin
    {
        string Name { get; }
    }

    public class Plugin : IPlugin
    {
        public string Name { get { return "plugin"; } }
    }

    public class UtilitiesTests
    {
        /// <summary>
        /// Static so that Dispose calls made through SingletonManager are visible to the test that
        /// checks their order.
        /// </summary>
        private static readonly List<string> s_astrDisposed = new List<string>();

        private sealed class First : IDisposable
        {
            /// <summary>
            /// Private constructors, as Singleton&lt;T&gt; needs. NoPrivateConstructor shows that a
            /// type with only a public one makes Instance throw NotSupportedException.
            /// </summary>
            private First() { }
            public void Dispose() { s_astrDisposed.Add("First"); }
        }

        private sealed class Second : IDisposable
        {
            private Second() { }
            public void Dispose() { s_astrDisposed.Add("Second"); }
        }

        private sealed class NoPrivateConstructor
        {
            public NoPrivateConstructor() { }
        }

        [Fact]
        public void SingletonManagerDisposesNewestFirst()
        {
            Assert.Same(Singleton<First>.Instance(), Singleton<First>.Instance());
            Singleton<Second>.Instance();

            // Disposing the manager disposes the singletons newest first, so Second is disposed
            // before First.
            SingletonManager.Instance().Dispose();

            Assert.Equal(new[] { "Second", "First" }, s_astrDisposed);
            Assert.Throws<NotSupportedException>(() => Singleton<NoPrivateConstructor>.Instance());
        }

        [Fact]
        public void ClassLoaderCreatesTheImplementationFromAnAssemblyPath()
        {
            string strPath = typeof(UtilitiesTests).Assembly.Location;

            // The concrete type is found for both an interface and a class. A missing file yields
            // null rather than an exception.
            Assert.Equal("plugin", ClassLoader.Create<IPlugin>(strPath).Name);
            Assert.IsType<Plugin>(ClassLoader.Create<Plugin>(strPath));
            Assert.Null(ClassLoader.Create<IPlugin>(Path.Combine(Path.GetTempPath(), "missing.dll")));
        }

        [Fact]
        public void ChecksumXmlFileIsValidatedWithTheSecretOnly()
        {
            string strFile = Path.GetTempFileName();
            // CHECKSUM starts as "x". After ChecksumXMLFile succeeds, the file holds a checksum
            // that validates with "secret".
            File.WriteAllText(strFile, "<CONFIG><HEAD><ADDRESS>12</ADDRESS><NAME>Left</NAME><STATE>eWARN</STATE><CHECKSUM>x</CHECKSUM></HEAD></CONFIG>");

            Assert.True(Checksum.ChecksumXMLFile(strFile, "CHECKSUM", "secret"));

            // Each call reads the file into a fresh DataSet, so an edited row does not carry over
            // into the next check.
            Func<DataSet> Read = () => { DataSet ds = new DataSet(); ds.ReadXml(strFile); return ds; };
            DataSet dsData = Read();
            DataRow drHead = dsData.Tables["HEAD"].Rows[0];
            // Typed reads parse the column text, and a missing column returns the supplied
            // default, as the next three lines show.
            Assert.Equal(12, DataSetUtility.ReadInt32("ADDRESS", drHead, 0));
            Assert.Equal("Left", DataSetUtility.ReadStr("NAME", drHead, ""));
            Assert.Equal(AlarmBands.State.eWARN, DataSetUtility.ReadEnum("STATE", drHead, AlarmBands.State.eUNKNOWN));
            Assert.Equal(7, DataSetUtility.ReadInt32("MISSING", drHead, 7));
            Assert.Equal("none", DataSetUtility.ReadStr("MISSING", drHead, "none"));
            Assert.Equal(AlarmBands.State.eBAD, DataSetUtility.ReadEnum("MISSING", drHead, AlarmBands.State.eBAD));
            // Returns without throwing for the right secret and unchanged data.
            DataSetUtility.ValidateChecksum(dsData, drHead, "CHECKSUM", "secret");

            dsData = Read();
            Assert.Throws<CryptographicException>(() => DataSetUtility.ValidateChecksum(dsData, dsData.Tables["HEAD"].Rows[0], "CHECKSUM", "wrong"));
            dsData = Read();
            // Editing ADDRESS after reading also fails validation, so the checksum covers the
            // row's values, not just the secret.
            dsData.Tables["HEAD"].Rows[0]["ADDRESS"] = "13";
            Assert.Throws<CryptographicException>(() => DataSetUtility.ValidateChecksum(dsData, dsData.Tables["HEAD"].Rows[0], "CHECKSUM", "secret"));

            // Reports false instead of throwing, both for an absent column and for a file that no
            // longer exists.
            Assert.False(Checksum.ChecksumXMLFile(strFile, "NO_SUCH_COLUMN", "secret"));
            File.Delete(strFile);
            Assert.False(Checksum.ChecksumXMLFile(strFile, "CHECKSUM", "secret"));
        }

        [Fact]
        public void AlarmStateAcrossTheBands()
        {
            AlarmBands clsBands = new AlarmBands(10.0, 2.0, 0.5, 1.0, 2.0);

            // The expected states get worse with distance from 10.0 on either side, and NaN gives
            // eUNKNOWN.
            Assert.Equal(AlarmBands.State.ePERFECT, clsBands.GetAlarmState(10.0));
            Assert.Equal(AlarmBands.State.ePERFECT, clsBands.GetAlarmState(9.0));
            Assert.Equal(AlarmBands.State.eGOOD, clsBands.GetAlarmState(11.5));
            Assert.Equal(AlarmBands.State.eWARN, clsBands.GetAlarmState(6.5));
            Assert.Equal(AlarmBands.State.eBAD, clsBands.GetAlarmState(14.5));
            Assert.Equal(AlarmBands.State.eUNKNOWN, clsBands.GetAlarmState(double.NaN));

            clsBands.Target = 0.0;
            clsBands.Tolerance = 1.0;
            // After Target and Tolerance change, a value 1.5 from the target is eWARN. In the
            // first band set, 11.5 (also 1.5 away) was eGOOD, so the bands follow the new Target
            // and Tolerance.
            Assert.Equal(AlarmBands.State.eWARN, clsBands.GetAlarmState(-1.5));
        }

        [Fact]
        public void ProgressAggregatesValuesAndRaisesItsEvents()
        {
            Progress clsProgress = new Progress();
            List<string> astrEvents = new List<string>();
            // The log records the percentage carried by the value passed to each progress event.
            clsProgress.OnProgress += clsValue => astrEvents.Add("progress " + clsValue.Percentage);
            clsProgress.OnDone += clsValue => astrEvents.Add("done");
            clsProgress.OnAbort += clsValue => astrEvents.Add("abort");
            Progress.Value clsFirst = new Progress.Value(clsProgress);
            Progress.Value clsSecond = new Progress.Value(clsProgress);
            Assert.Equal(Progress.Status.eNOT_STARTED, clsProgress.State);

            // 150 is clamped to 100. The total is the mean of its values, (100 + 50) / 2 = 75.
            clsFirst.Percentage = 150;
            clsSecond.Percentage = 50;
            // Setting the same percentage again still raises an event, which gives the second
            // "progress 50".
            clsSecond.Percentage = 50;
            clsSecond.Text = "copying";
            Assert.Equal(75, clsProgress.Percentage);
            Assert.Equal("copying", clsProgress.Text);
            // Any change moves the total from eNOT_STARTED to eSTARTED.
            Assert.Equal(Progress.Status.eSTARTED, clsProgress.State);

            clsFirst.State = Progress.Status.eDONE;
            // Setting eABORTED after eDONE raises nothing, and the total stays eSTARTED while the
            // second value is unfinished.
            clsFirst.State = Progress.Status.eABORTED;
            Assert.Equal(Progress.Status.eSTARTED, clsProgress.State);
            clsSecond.State = Progress.Status.eDONE;
            // The total becomes eDONE only once every value is done.
            Assert.Equal(Progress.Status.eDONE, clsProgress.State);
            Assert.Equal(new[] { "progress 100", "progress 50", "progress 50", "done", "done" }, astrEvents);

            Progress.Value clsThird = new Progress.Value(clsProgress);
            // A single aborted value makes the total eABORTED and raises abort.
            clsThird.State = Progress.Status.eABORTED;
            Assert.Equal("abort", astrEvents[astrEvents.Count - 1]);
            Assert.Equal(Progress.Status.eABORTED, clsProgress.State);
            // Disposing the value detaches it, and the total returns to eDONE from the remaining
            // two.
            clsThird.Dispose();
            Assert.Equal(Progress.Status.eDONE, clsProgress.State);

            // Clearing the collection returned by List does not remove values from the total,
            // which still counts two.
            clsProgress.List.Clear();
            Assert.Equal(2, clsProgress.List.Count);
        }

        [Fact]
        public void ProgressValuesWithoutSubscribersRaiseNothing()
        {
            // One value is named and has no Progress, and the other belongs to a Progress with no
            // subscribers. Setting every property on either must not throw.
            Progress.Value clsNamed = new Progress.Value("copy");
            clsNamed.Percentage = 10;
            clsNamed.Text = "copying";
            clsNamed.State = Progress.Status.eDONE;

            Progress clsProgress = new Progress();
            Progress.Value clsAttached = new Progress.Value(clsProgress);
            clsAttached.Percentage = 20;
            clsAttached.Text = "copying";
            clsAttached.State = Progress.Status.eABORTED;
            Assert.Equal(Progress.Status.eABORTED, clsProgress.State);
        }

        [Fact]
        public void ProgressTotalIsReadFromAHandlerWhileAnotherThreadReadsIt()
        {
            Progress clsProgress = new Progress();
            Progress.Value clsValue = new Progress.Value(clsProgress);
            int nTotal = -1;
            // The handler runs on the writer thread while that thread holds the value. A second
            // thread reading Percentage meanwhile must not block the handler's own read.
            clsProgress.OnProgress += clsCaller =>
            {
                // Another thread reads the total while this one holds the value
                Thread clsReader = new Thread(() => { int nRead = clsProgress.Percentage; }) { IsBackground = true };
                clsReader.Start();
                Thread.Sleep(200);
                nTotal = clsProgress.Percentage;
            };

            Thread clsWriter = new Thread(() => clsValue.Percentage = 40) { IsBackground = true };
            clsWriter.Start();
            // Join gives up after 5 s if the two reads block each other.
            Assert.True(clsWriter.Join(5000), "deadlock");
            Assert.Equal(40, nTotal);
        }
    }
}
