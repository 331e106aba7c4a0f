/*
 * Tests VTolerantResourceManager on the test assembly's Strings resources. The tests cover the
 * satellite string for a culture, fallback to the neutral string, and token expansion in parsed
 * strings. Every read saves the thread's UI culture and puts it back afterwards, so no culture set
 * by one test leaks into another.
 */
using System.Threading;
using Xunit;

namespace WelriLia.Tests
{
    public class VTolerantResourceManagerTests
    {
        /// <summary>
        /// Builds a new manager, applies the culture unless it is null, and runs the read. The
        /// previous UI culture is restored even if the read throws.
        /// </summary>
        static string WithCulture(string culture, System.Func<VTolerantResourceManager, string> read)
        {
            var previous = Thread.CurrentThread.CurrentUICulture;
            try
            {
                var rm = new VTolerantResourceManager("WelriLia.Tests.Strings", "WelriLia.Tests.Strings", typeof(VTolerantResourceManagerTests).Assembly);
                if (culture != null) rm.SetCulture(culture);
                return read(rm);
            }
            finally { Thread.CurrentThread.CurrentUICulture = previous; }
        }

        /// <summary>
        /// Subclasses the manager to reach LocalizedStringRM and read the satellite set directly.
        /// </summary>
        class SatelliteReader : VTolerantResourceManager
        {
            public SatelliteReader() : base("WelriLia.Tests.Strings", "WelriLia.Tests.Strings", typeof(SatelliteReader).Assembly) { }
            public string FromSatellite(string name) => LocalizedStringRM?.GetString(name);
        }

        [Fact]
        public void ReadsTheSatelliteStringOfTheCulture()
        {
            Assert.Equal("Hallo", WithCulture("de", rm => rm.GetLocalizedString("Greeting")));
            var previous = Thread.CurrentThread.CurrentUICulture;
            try
            {
                var reader = new SatelliteReader();
                reader.SetCulture("de");
                Assert.Equal("Hallo", reader.FromSatellite("Greeting"));
            }
            finally { Thread.CurrentThread.CurrentUICulture = previous; }
        }

        [Fact]
        public void FallsBackToTheNeutralString()
        {
            // "Closing" has no German string, so the neutral "Goodbye" comes back, and French has
            // no "Greeting".
            Assert.Equal("Goodbye", WithCulture("de", rm => rm.GetLocalizedString("Closing")));
            Assert.Equal("Hello", WithCulture("fr", rm => rm.GetLocalizedString("Greeting")));
            Assert.Equal("Hello", WithCulture(null, rm => rm.GetLocalizedString("Greeting")));
            // After a German read, switching to French gives the neutral string again, so the
            // earlier culture's lookup is not kept.
            Assert.Equal("Hello", WithCulture("de", rm => { rm.GetLocalizedString("Greeting"); rm.SetCulture("fr"); return rm.GetLocalizedString("Greeting"); }));
        }

        [Fact]
        public void ExpandsKnownTokensAndKeepsUnknownOnes()
        {
            // Known tokens are replaced, and %Nobody% is left as it stands.
            Assert.Equal("Welcome to Betrachter, %Nobody%!", WithCulture("de", rm => rm.GetParsedString("Welcome")));
        }

        [Fact]
        public void AnUnknownNameParsesToNothing()
        {
            // An unknown name yields null, not an empty string.
            Assert.Null(WithCulture("de", rm => rm.GetParsedString("Missing")));
        }
    }
}
