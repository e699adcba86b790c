/*
 * Handles a device's login during a presentation: parse reads the participant id from the first
 * message, send asks the presentation listener whether that participant may log in and records
 * success in a shared per-device map, and getWriteMessage builds the reply, so parse, send and
 * setSessionId should precede it.
 */
using System;

using java.util;
using java.util.concurrent;

using org.apache.commons.lang;

#pragma warning disable 1591

namespace com.garbeno.responsecardsdk.@internal
{
	#region Class Definitions

	public class PresentationLoginEvent : ListenerEvent
	{
		private byte[] sessionId;

		private Participant participant;

		private bool validLogin;

		private static ConcurrentHashMap deviceLoginStatus;

		public PresentationLoginEvent() => validLogin = false;

		public virtual byte[] getSessionId() => sessionId;

		public virtual void setSessionId(byte[] sessionId) => this.sessionId = sessionId;

		public virtual Participant getParticipant() => participant;

		public virtual bool isValidLogin() => validLogin;

		private void parseParticipant(byte[] data)
		{
			participant = new Participant();
			// Takes the 15 bytes at offsets 12 to 26 (the end index is exclusive) and trims the
			// surrounding spaces.
			participant.setId(java.lang.String.instancehelper_trim(java.lang.String.newhelper(Arrays.copyOfRange(data, 12, 27))));
		}

		public override void parse(params byte[][] messages)
		{
			base.parse(messages);
			parseParticipant(messages[0]);
		}

		public override void send()
		{
			validLogin = HidReceiver.getPresentationListener().isValidParticipantLogin(device, participant);
			if (!validLogin)
			{
				return;
			}
			// Only successful logins are stored, so a failed attempt leaves an earlier entry
			// unchanged.
			PresentationLoginEvent.deviceLoginStatus.put(device.getId(), java.lang.Boolean.valueOf(true));
		}

		public override byte[] getWriteMessage()
		{
			byte[] array = new byte[38]
			{
				0,
				36,
				2,
				84,
				0,
				0,
				0,
				0,
				0,
				0,
				96,
				0,
				0,
				0,
				32,
				32,
				32,
				32,
				32,
				32,
				32,
				32,
				32,
				32,
				32,
				32,
				32,
				32,
				32,
				32,
				32,
				32,
				32,
				32,
				32,
				32,
				32,
				3
			};
			// 2 means accepted and 1 rejected; before send runs, validLogin is false.
			int verdict = (!validLogin) ? 1 : 2;
			// Pads the id to six digits, so "42" becomes "000042", written to bytes 4 to 9.
			byte[] bytes = java.lang.String.instancehelper_getBytes(StringUtils.leftPad(device.getId(), 6, '0'));
			Array.Copy(bytes, 0, array, 4, 6);
			array[11] = (byte)verdict;
			Array.Copy(sessionId, 0, array, 12, 2);
			return array;
		}

		public static ConcurrentHashMap getDeviceLoginStatus() => deviceLoginStatus;

		static PresentationLoginEvent() => deviceLoginStatus = new ConcurrentHashMap();
	}
	#endregion
}
