/*
 * Turns an incoming HID message into a presenter-card button command and passes it to one
 * registered listener. parse runs the base parsing first and then reads a single command byte from
 * the first message. send delivers the command to the presentation listener if one is registered,
 * otherwise to the self-paced listener. The event carries nothing back to the device.
 */
using com.garbeno.responsecardsdk.@internal;
using com.garbeno.responsecardsdk.presentation;
using com.garbeno.responsecardsdk.selfpaced;
namespace com.garbeno.responsecardsdk.@internal
{
    [global::IKVM.Attributes.Modifiers(global::IKVM.Attributes.Modifiers.Super)]
    internal sealed class PresenterCardCommandReceivedEvent : ListenerEvent
	{
		private PresenterCardCommand command;

		/// <summary>
		/// Byte offset of the command within the first message, so that message must be at least 28
		/// bytes long or the lookup throws.
		/// </summary>
		private const int INDEX_COMMAND = 27;

		private const byte COMMAND_BYTE_START_STOP = 50;

		private const byte COMMAND_BYTE_BACK = 52;

		private const byte COMMAND_BYTE_FORWARD = 54;

		private const byte COMMAND_BYTE_PROGRAMMABLE_1 = 55;

		private const byte COMMAND_BYTE_PROGRAMMABLE_2 = 56;

		private const byte COMMAND_BYTE_PROGRAMMABLE_3 = 57;

		private const byte COMMAND_BYTE_SHOW_HIDE = 58;

		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(new byte[]
			{
				159, 177, 191, 19, 107, 130, 107, 130, 107, 130, 
				107, 130, 107, 130, 107, 130, 171
			})]
        private void parseCommand(byte[] data)
		{
			// A byte matching no case leaves command unchanged, and a fresh event keeps null, so
			// send then delivers nothing.
			switch (data[INDEX_COMMAND])
			{
				case COMMAND_BYTE_START_STOP:
				{
					command = PresenterCardCommand.START_STOP;
					break;
				}

				case COMMAND_BYTE_BACK:
				{
					command = PresenterCardCommand.BACK;
					break;
				}

				case COMMAND_BYTE_FORWARD:
				{
					command = PresenterCardCommand.FORWARD;
					break;
				}

				case COMMAND_BYTE_PROGRAMMABLE_1:
				{
					command = PresenterCardCommand.PROGRAMMABLE_1;
					break;
				}

				case COMMAND_BYTE_PROGRAMMABLE_2:
				{
					command = PresenterCardCommand.PROGRAMMABLE_2;
					break;
				}

				case COMMAND_BYTE_PROGRAMMABLE_3:
				{
					command = PresenterCardCommand.PROGRAMMABLE_3;
					break;
				}

				case COMMAND_BYTE_SHOW_HIDE:
				{
					command = PresenterCardCommand.SHOW_HIDE;
					break;
				}
			}
		}

		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(7)]
        internal PresenterCardCommandReceivedEvent()
		{
		}

		public PresenterCardCommand getCommand()
		{
			return command;
		}

		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(new byte[]
			{
				159, 170, 135, 107
			})]
		public override void parse(params byte[][] messages)
		{
			base.parse(messages);
			// Only the first message is inspected for the command, after base.parse has run on all
			// of them.
			parseCommand(messages[0]);
		}

		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		[global::IKVM.Attributes.LineNumberTable(new byte[]
			{
				14, 136, 102, 134, 131, 148, 131, 180
			})]
		public override void send()
		{
			if (command != null)
			{
				PresentationListener presentationListener = HidReceiver.getPresentationListener();
				SelfPacedListener selfPacedListener = HidReceiver.getSelfPacedListener();
				// The presentation listener takes precedence; the self-paced listener is used only
				// when no presentation listener is set, and with neither the command is dropped.
				if (presentationListener != null)
				{
					presentationListener.presenterCardCommandReceivedEvent(device, command);
				}
				else 
				{
					if (selfPacedListener == null)
						return;
					selfPacedListener.presenterCardCommandReceivedEvent(device, command);
				}
			}
		}

		public override byte[] getWriteMessage()
		{
			// Returns null because this event is only received and has no message to write.
			return null;
		}
	}
}
