/*
 * Exercises the LocalisationManager singleton twice: once against .resources files written to a
 * temporary folder, and once against resources embedded under the test assembly's Strings base
 * name. Both switch the culture from en-US to zh-CN. ChangeCulture subscribes to
 * LocaleChangedEvent only around a single SetCulture call, so each test sees just the events that
 * call raised. Other checks cover the "xxx-" text returned for missing strings and enum names, and
 * the mapping of display strings back to enum values of a given type.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Resources;
using Xunit;

namespace CALNORA.RS.Calravel.Framework.Utilities.Tests
{
    public class LocalisationTests
    {
        private static List<string> ChangeCulture(string strCulture)
        {
            List<string> astrRaised = new List<string>();
            // The method group astrRaised.Add serves as the handler, so each raised culture name
            // is appended in order.
            LocalisationManager.LocaleChangedEventHandler clsHandler = astrRaised.Add;
            LocalisationManager.Instance().LocaleChangedEvent += clsHandler;
            LocalisationManager.Instance().SetCulture(strCulture);
            // Unsubscribes before returning, so later culture changes on the shared instance do
            // not reach this list.
            LocalisationManager.Instance().LocaleChangedEvent -= clsHandler;
            return astrRaised;
        }

        private static void WriteResources(string strFile, string strHello)
        {
            // ResourceWriter writes the file when disposed, so the resource exists only after the
            // using block ends.
            using (ResourceWriter clsWriter = new ResourceWriter(strFile))
            {
                clsWriter.AddResource("Hello", strHello);
            }
        }

        [Fact]
        public void FileBasedResourcesFollowTheCulture()
        {
            string strDir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
            // One neutral file and one file per culture, each holding a single "Hello" string.
            WriteResources(Path.Combine(strDir, "Strings.resources"), "Hello");
            WriteResources(Path.Combine(strDir, "Strings.en-US.resources"), "Hello");
            WriteResources(Path.Combine(strDir, "Strings.zh-CN.resources"), "你好");
            LocalisationManager clsManager = LocalisationManager.Instance();

            Assert.True(clsManager.InitForFileBasedResources("Strings", LocalisationManager.USEnglishCulture, strDir));
            Assert.Equal(strDir, clsManager.ResourceDir);
            Assert.Equal("Hello", clsManager.GetString("Hello"));

            // The switch must raise the event exactly once, carrying the new culture's name.
            Assert.Equal(new[] { "zh-CN" }, ChangeCulture(LocalisationManager.ChinaChineseCulture));
            Assert.Equal("zh-CN", clsManager.CultureName);
            Assert.Equal("你好", clsManager.GetString("Hello"));
            // A key with no resource comes back as the key prefixed with "xxx-", not null.
            Assert.Equal("xxx-Missing", clsManager.GetString("Missing"));

            // fr-FR has no file in the folder, and initialising for it is expected to return
            // false.
            Assert.False(clsManager.InitForFileBasedResources("Strings", "fr-FR", strDir));
            Directory.Delete(strDir, true);
        }

        [Fact]
        public void EmbeddedResourcesFollowTheCulture()
        {
            LocalisationManager clsManager = LocalisationManager.Instance();

            // Embedded resources are looked up by the namespace-qualified base name inside the
            // test assembly.
            Assert.True(clsManager.InitForEmbeddedResources("CALNORA.RS.Calravel.Framework.Utilities.Tests.Strings", LocalisationManager.USEnglishCulture));
            Assert.Equal("Hello", clsManager.GetString("Hello"));
            Assert.Equal(new[] { "zh-CN" }, ChangeCulture(LocalisationManager.ChinaChineseCulture));
            Assert.Equal("你好", clsManager.GetString("Hello"));
        }

        [Fact]
        public void InvalidCultureIsRefusedWithoutEvent()
        {
            // Starts from en-US, so the refused change has a known culture to keep.
            LocalisationManager.Instance().SetCulture(LocalisationManager.USEnglishCulture);

            // An unknown culture name raises no event and leaves CultureName unchanged.
            Assert.Empty(ChangeCulture("no-such-culture-x"));
            Assert.Equal("en-US", LocalisationManager.Instance().CultureName);
        }

        [Fact]
        public void EnumDisplayStringsBothWays()
        {
            LocalisationManager clsManager = LocalisationManager.Instance();
            clsManager.SetEnumDisplayString(AlarmBands.State.eGOOD, "Good");
            // Two enum types get the same display string. The reverse lookup is per requested
            // type, so "Good" maps to eGOOD or eWARNING depending on T.
            clsManager.SetEnumDisplayString(Log.FilterLevel.eWARNING, "Good");

            Assert.Equal("Good", clsManager.GetEnumToString(AlarmBands.State.eGOOD));
            Assert.Equal(AlarmBands.State.eGOOD, clsManager.GetEnumFromDisplayString<AlarmBands.State>("Good"));
            Assert.Equal(Log.FilterLevel.eWARNING, clsManager.GetEnumFromDisplayString<Log.FilterLevel>("Good"));
            Assert.Equal(AlarmBands.State.eUNKNOWN, clsManager.GetEnumFromDisplayString<AlarmBands.State>("Nothing"));
            // An enum value with no display string is shown as "xxx-", then its type's full name,
            // a dot and the member name.
            Assert.Equal("xxx-" + typeof(AlarmBands.State).FullName + ".eBAD", clsManager.GetEnumToString(AlarmBands.State.eBAD));
        }
    }
}
