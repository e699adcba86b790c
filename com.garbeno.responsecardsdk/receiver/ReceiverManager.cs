/*
 * Keeps one shared receiver manager per process. The first getInstance call builds it from a
 * License, passed in directly or read from the license, checksum and salt keys of a properties
 * file, and later calls return that same object whatever license they pass. closeInstance closes
 * the object and clears the field, so the next getInstance builds a new one.
 */
using com.garbeno.responsecardsdk.@internal;
using java.io;
using java.util;

namespace com.garbeno.responsecardsdk.receiver
{
	public sealed class ReceiverManager : AbstractReceiverManager
	{
		private ReceiverManager(License license)
			: base(license)
		{
		}

		public static ReceiverManager getInstance(License license)
		{
			if (instance == null)
			{
				instance = new ReceiverManager(license);
			}
			return instance;
		}

		public static ReceiverManager getInstance(File licenseFile)
		{
			License license = new License();
			try
			{
				Properties properties = new Properties();
				FileInputStream stream = new FileInputStream(licenseFile);
				try
				{
					// The stream is closed in the finally block, so it is released even when load
					// throws.
					properties.load(stream);
				}
				finally
				{
					stream.close();
				}
				// getProperty returns null for a missing key, and that null is passed on to the
				// License unchanged.
				license.setLicense(properties.getProperty("license"));
				license.setChecksum(properties.getProperty("checksum"));
				license.setSalt(properties.getProperty("salt"));
			}
			catch (IOException)
			{
				// Any I/O failure while reading, including a missing file, reaches the caller as
				// InvalidLicenseException.
				throw new InvalidLicenseException();
			}
			return getInstance(license);
		}

		public static void closeInstance()
		{
			if (instance != null)
			{
				instance.close();
				// Clearing the field lets the next getInstance create a fresh manager.
				instance = null;
			}
		}

		protected internal override bool isChannelInUse(int channel)
		{
			return base.isChannelInUse(channel);
		}

		protected internal override bool isChannelInUseSupported()
		{
			return base.isChannelInUseSupported();
		}

		private static ReceiverManager instance;

		private const string RF_02_MODEL = "RRRF-02";

		private const string CHANNEL_CHECK_SUPPORTED_VERSION = "0.3.3";
	}
}
