using System;
using System.IO;
using com.garbeno.responsecardsdk;
using com.garbeno.responsecardsdk.receiver;
using Xunit;

namespace CSharpTests.Sdk
{
    /// <summary>Job 1: ReceiverManager.getInstance refuses licences that fail LicenseUtil's check.</summary>
    public class LicenseTests
    {
        internal const string Salt = "a1b2c3d4";

        /// <summary>Checksums of refused licences only: one dated 2000-01-01, one with no date.</summary>
        internal const string ExpiredLicense = "Test Licensee;20000101", ExpiredChecksum = "ad92912d6d0c6d761ff791aa3a794e3aff811779655b983646ed4937331a4773";
        internal const string UndatedLicense = "Test Licensee;someday", UndatedChecksum = "66cec5eed0ba5701090f0abd89e59327459d6038f348a5142483348eadf4738d";

        [Fact]
        public void ChecksumOfAnotherLicenceTextIsRefused()
        {
            License altered = new License(Salt, "Test Licensee;29991231", ExpiredChecksum);
            Assert.Throws<InvalidLicenseException>(() => ReceiverManager.getInstance(altered));
        }

        [Fact]
        public void ExpiredLicenceFileIsRefused()
        {
            string path = Path.GetTempFileName();
            try
            {
                File.WriteAllText(path, "# licence\nlicense=" + ExpiredLicense + "\nchecksum = " + ExpiredChecksum.ToUpperInvariant() + "\nsalt:" + Salt + "\n");
                Assert.Throws<LicenseExpiredException>(() => ReceiverManager.getInstance(new java.io.File(path)));
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void UnreadableLicenceFileIsRefused()
        {
            string missing = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".properties");
            Assert.Throws<InvalidLicenseException>(() => ReceiverManager.getInstance(new java.io.File(missing)));
        }
    }
}
