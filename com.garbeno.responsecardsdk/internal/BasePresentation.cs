/*
 * Drives presentation-mode voting across a set of receivers. start and stop read the receiver list
 * from presentationSetting and forward either the current question or a stop to each receiver,
 * while the two login methods work on a list the caller passes in. Every loop casts each Receiver
 * to HidReceiver, and the listener is handed to HidReceiver statically rather than per receiver.
 */
namespace com.garbeno.responsecardsdk.@internal
{
	using IKVM.Attributes;
	using java.lang;
	using java.util;
	using System.Runtime.CompilerServices;

	/// <summary>
	/// Slide-show voting: sends start, stop and login switches to every receiver in
	/// presentationSetting, using the current question.
	/// </summary>
	public abstract class BasePresentation : com.garbeno.responsecardsdk.@internal.BasePolling
	{
		/// <summary>
		/// Read again on every start and stop, so receivers added to or removed from the setting
		/// between calls are taken into account.
		/// </summary>
		protected internal com.garbeno.responsecardsdk.presentation.PresentationSetting presentationSetting;

		/// <summary>
		/// Only start reads this field; stop and the login methods never use it.
		/// </summary>
		protected internal com.garbeno.responsecardsdk.@internal.Question question;

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										159, 157, 140, 155, 103, 142
									})]
		public virtual void start()
		{
			// presentationSetting and question must be set before start is called; a null setting
			// throws here.
			List receivers = presentationSetting.getReceivers();
			Iterator i = receivers.iterator();
			while (true)
			{
				if (!i.hasNext())
				{
					break;
				}
				com.garbeno.responsecardsdk.receiver.Receiver receiver = (com.garbeno.responsecardsdk.receiver.Receiver)i.next();
				// A Receiver that is not a HidReceiver throws ClassCastException here, after
				// earlier receivers in the list have already started and before later ones do.
				com.garbeno.responsecardsdk.@internal.HidReceiver hidReceiver = (com.garbeno.responsecardsdk.@internal.HidReceiver)receiver;
				// Every receiver gets the same question object.
				hidReceiver.startPresentation(question);
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										159, 169, 108, 155, 103, 136
									})]
		public virtual void stop()
		{
			List receivers = presentationSetting.getReceivers();
			Iterator i = receivers.iterator();
			while (true)
			{
				if (!i.hasNext())
				{
					break;
				}
				com.garbeno.responsecardsdk.receiver.Receiver receiver = (com.garbeno.responsecardsdk.receiver.Receiver)i.next();
				com.garbeno.responsecardsdk.@internal.HidReceiver hidReceiver = (com.garbeno.responsecardsdk.@internal.HidReceiver)receiver;
				// Stops run in list order, and the question field is not needed here, but
				// presentationSetting must still be non-null.
				hidReceiver.stopPresentation();
			}
		}

		/// <summary>
		/// Works on the list passed in rather than presentationSetting's list, so the caller picks
		/// which receivers change; an empty list does nothing.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		[Signature("(Ljava/util/List<Lcom/garbeno/responsecardsdk/receiver/Receiver;>;)V")]
		[LineNumberTable(new byte[]
									{
										159, 181, 155, 103, 136
									})]
		protected internal virtual void enableRequireParticipantLogins(List receivers)
		{
			Iterator i = receivers.iterator();
			while (true)
			{
				if (!i.hasNext())
				{
					break;
				}
				com.garbeno.responsecardsdk.receiver.Receiver receiver = (com.garbeno.responsecardsdk.receiver.Receiver)i.next();
				com.garbeno.responsecardsdk.@internal.HidReceiver hidReceiver = (com.garbeno.responsecardsdk.@internal.HidReceiver)receiver;
				hidReceiver.enablePresentationLogin();
			}
		}

		/// <summary>
		/// Mirror of enableRequireParticipantLogins, with the same cast rule and the same behaviour
		/// on an empty list.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										0, 155, 103, 136
									})]
		[Signature("(Ljava/util/List<Lcom/garbeno/responsecardsdk/receiver/Receiver;>;)V")]
		protected internal virtual void disableRequireParticipantLogins(List receivers)
		{
			Iterator i = receivers.iterator();
			while (true)
			{
				if (!i.hasNext())
				{
					break;
				}
				com.garbeno.responsecardsdk.receiver.Receiver receiver = (com.garbeno.responsecardsdk.receiver.Receiver)i.next();
				com.garbeno.responsecardsdk.@internal.HidReceiver hidReceiver = (com.garbeno.responsecardsdk.@internal.HidReceiver)receiver;
				hidReceiver.disablePresentationLogin();
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
									{
										9, 104
									})]
		protected internal virtual void setPresentationListener(com.garbeno.responsecardsdk.presentation.PresentationListener presentationListener)
		{
			// The listener is set through a static member of HidReceiver, so it covers all
			// receivers, not just this presentation's.
			com.garbeno.responsecardsdk.@internal.HidReceiver.setPresentationListener(presentationListener);
		}

		/// <summary>
		/// Leaves presentationSetting and question null, so both must be assigned before start or
		/// stop is called.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(8)]
		public BasePresentation()
		{
		}
	}
}
