/*
 * Holds three license strings: salt, license text and checksum. A License is passed to the
 * AbstractReceiverManager constructor, which hands it to LicenseUtil.validateLicense before any
 * receiver work begins.
 */
using System.Runtime.CompilerServices;

namespace com.garbeno.responsecardsdk
{
	public class License : object
	{
		private string salt;

		private string license;

		private string checksum;

		[MethodImpl(MethodImplOptions.NoInlining)]
		public License()
		{
		}

		/// <summary>
		/// Stores the three values exactly as given, with no checks and no null handling.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public License(string salt, string license, string checksum)
		{
			this.salt = salt;
			this.license = license;
			this.checksum = checksum;
		}

		public virtual string getSalt()
		{
			return salt;
		}

		public virtual void setSalt(string salt)
		{
			this.salt = salt;
		}

		public virtual string getLicense()
		{
			return license;
		}

		public virtual void setLicense(string license)
		{
			this.license = license;
		}

		public virtual string getChecksum()
		{
			return checksum;
		}

		public virtual void setChecksum(string checksum)
		{
			this.checksum = checksum;
		}
	}
}
