/*
 * Sends on/off switches for participant messages and for the presenter card to a list of
 * receivers. Each method walks the list in order and casts every element to HidReceiver before
 * calling the matching method, so the list must hold only HidReceiver instances or the cast throws
 * partway. An empty list does nothing, and the class keeps no state of its own.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	using IKVM.Attributes;
	using java.lang;
	using java.util;
	using System.Runtime.CompilerServices;

	public abstract class BasePolling : java.lang.Object
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		[Signature("(Ljava/util/List<Lcom/garbeno/responsecardsdk/receiver/Receiver;>;)V")]
		[LineNumberTable(new byte[]
									{
										159, 154, 139, 109, 230, 61, 230, 69
									})]
		protected internal virtual void enableParticipantMessages(List receivers)
		{
			int i = 0;
			while (true)
			{
				if (i >= receivers.size())
				{
					break;
				}
				// The list's declared element type is Receiver; the cast narrows each entry to
				// HidReceiver, which carries the switching methods.
				com.garbeno.responsecardsdk.@internal.HidReceiver receiver = (com.garbeno.responsecardsdk.@internal.HidReceiver)receivers.get(i);
				receiver.enableParticipantMessages();
				i++;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										159, 165, 139, 109, 230, 61, 230, 69
									})]
		[Signature("(Ljava/util/List<Lcom/garbeno/responsecardsdk/receiver/Receiver;>;)V")]
		protected internal virtual void disableParticipantMessages(List receivers)
		{
			int i = 0;
			while (true)
			{
				if (i >= receivers.size())
				{
					break;
				}
				// Receivers are switched one at a time, so an exception on one stops the loop:
				// earlier receivers are already switched and later ones are untouched.
				com.garbeno.responsecardsdk.@internal.HidReceiver receiver = (com.garbeno.responsecardsdk.@internal.HidReceiver)receivers.get(i);
				receiver.disableParticipantMessages();
				i++;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										159, 176, 139, 109, 230, 61, 230, 69
									})]
		[Signature("(Ljava/util/List<Lcom/garbeno/responsecardsdk/receiver/Receiver;>;)V")]
		protected internal virtual void enablePresenterCard(List receivers)
		{
			int i = 0;
			while (true)
			{
				if (i >= receivers.size())
				{
					break;
				}
				// This is the same walk as enableParticipantMessages, switching the presenter card
				// on for each receiver in list order.
				com.garbeno.responsecardsdk.@internal.HidReceiver receiver = (com.garbeno.responsecardsdk.@internal.HidReceiver)receivers.get(i);
				receiver.enablePresenterCard();
				i++;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										159, 187, 139, 109, 230, 61, 230, 69
									})]
		[Signature("(Ljava/util/List<Lcom/garbeno/responsecardsdk/receiver/Receiver;>;)V")]
		protected internal virtual void disablePresenterCard(List receivers)
		{
			int i = 0;
			while (true)
			{
				if (i >= receivers.size())
				{
					break;
				}
				// The presenter card is switched off in list order, with the same partial-failure
				// behaviour as the other loops.
				com.garbeno.responsecardsdk.@internal.HidReceiver receiver = (com.garbeno.responsecardsdk.@internal.HidReceiver)receivers.get(i);
				receiver.disablePresenterCard();
				i++;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(6)]
		public BasePolling()
		{
		}
	}
}
