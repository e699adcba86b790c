/*
 * Unchecked exception with no message or cause. The protected constructor lets .NET serialization
 * rebuild it.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;
using java.lang;

namespace com.garbeno.responsecardsdk
{
	[Serializable]
	public class LicenseExpiredException : RuntimeException
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		public LicenseExpiredException()
		{
		}

		protected LicenseExpiredException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}
	}
}
