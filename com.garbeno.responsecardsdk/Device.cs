/*
 * Holds a device's id, battery level, software version and language as plain get/set fields. The
 * battery level is a boxed Double, so it stays null until it is set.
 */
using System.Runtime.CompilerServices;
using java.lang;

namespace com.garbeno.responsecardsdk
{
	public class Device : object
	{
		private string id;

		/// <summary>
		/// Boxed and null by default, so callers must check it before unboxing.
		/// </summary>
		private Double batteryLevel;

		private string softwareVersion;

		private string language;

		[MethodImpl(MethodImplOptions.NoInlining)]
		public Device()
		{
		}

		public virtual string getId()
		{
			return id;
		}

		public virtual void setId(string id)
		{
			this.id = id;
		}

		public virtual Double getBatteryLevel()
		{
			return batteryLevel;
		}

		public virtual void setBatteryLevel(Double batteryLevel)
		{
			this.batteryLevel = batteryLevel;
		}

		public virtual string getSoftwareVersion()
		{
			return softwareVersion;
		}

		public virtual void setSoftwareVersion(string softwareVersion)
		{
			this.softwareVersion = softwareVersion;
		}

		public virtual string getLanguage()
		{
			return language;
		}

		public virtual void setLanguage(string language)
		{
			this.language = language;
		}
	}
}
