/*
 * Drives the self-paced mode of the receivers listed in selfPacedSetting, with separate start and
 * stop calls for logins and for questions. Each of these four methods fetches the receiver list
 * from the setting and calls the matching HidReceiver method on each entry in order.
 * selfPacedSetting must be assigned before any of them runs, otherwise the getReceivers call
 * fails. The listener is handed to HidReceiver through a static method, so it is set at class
 * level rather than on each receiver.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	using IKVM.Attributes;
	using java.lang;
	using java.util;
	using System.Runtime.CompilerServices;

	public abstract class BaseSelfPaced : com.garbeno.responsecardsdk.@internal.BasePolling
	{
		protected internal com.garbeno.responsecardsdk.selfpaced.SelfPacedSetting selfPacedSetting;

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										159, 157, 107, 140, 139, 109, 230, 61, 230, 69
									})]
		public virtual void startLogins()
		{
			// Only startLogins passes the setting to HidReceiver's static setter, and it does so
			// before any receiver is started; the other three methods do not pass it again.
			com.garbeno.responsecardsdk.@internal.HidReceiver.setSelfPacedSetting(selfPacedSetting);
			List receivers = selfPacedSetting.getReceivers();
			int i = 0;
			while (true)
			{
				if (i >= receivers.size())
				{
					break;
				}
				// Entries must be HidReceiver instances; the cast throws for any other receiver
				// type and leaves the rest of the list unstarted.
				com.garbeno.responsecardsdk.@internal.HidReceiver hidReceiver = (com.garbeno.responsecardsdk.@internal.HidReceiver)receivers.get(i);
				hidReceiver.startSelfPacedLogins();
				i++;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										159, 169, 140, 139, 109, 230, 61, 230, 69
									})]
		public virtual void startQuestions()
		{
			List receivers = selfPacedSetting.getReceivers();
			int i = 0;
			while (true)
			{
				if (i >= receivers.size())
				{
					break;
				}
				com.garbeno.responsecardsdk.@internal.HidReceiver hidReceiver = (com.garbeno.responsecardsdk.@internal.HidReceiver)receivers.get(i);
				hidReceiver.startSelfPacedQuestions();
				i++;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										159, 181, 108, 139, 109, 230, 61, 230, 69
									})]
		public virtual void stopQuestions()
		{
			List receivers = selfPacedSetting.getReceivers();
			int i = 0;
			while (true)
			{
				if (i >= receivers.size())
				{
					break;
				}
				com.garbeno.responsecardsdk.@internal.HidReceiver hidReceiver = (com.garbeno.responsecardsdk.@internal.HidReceiver)receivers.get(i);
				hidReceiver.stopSelfPacedQuestions();
				i++;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										0, 108, 139, 109, 230, 61, 230, 69
									})]
		public virtual void stopLogins()
		{
			List receivers = selfPacedSetting.getReceivers();
			int i = 0;
			while (true)
			{
				if (i >= receivers.size())
				{
					break;
				}
				com.garbeno.responsecardsdk.@internal.HidReceiver hidReceiver = (com.garbeno.responsecardsdk.@internal.HidReceiver)receivers.get(i);
				hidReceiver.stopSelfPacedLogins();
				i++;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										10, 104
									})]
		protected internal virtual void setSelfPacedListener(com.garbeno.responsecardsdk.selfpaced.SelfPacedListener selfPacedListener)
		{
			com.garbeno.responsecardsdk.@internal.HidReceiver.setSelfPacedListener(selfPacedListener);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(8)]
		public BaseSelfPaced()
		{
		}
	}
}
