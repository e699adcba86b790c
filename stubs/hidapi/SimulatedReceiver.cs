// Stand-in for response-card receiver hardware behind the hidapi stand-in: a simulated RRRF-02,
// RRRF-03 or RRRF-04 receiver. It answers the SDK's commands (lock, id or info, unlock, version,
// channel, set channel, channel in use, modes, logins, reply frames) and plays keypad presses from
// the KEYPAD_INPUT file, or from frames a test hands it. Every frame the host writes is kept, and
// appended to the SIM_SENT file when that is set.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading;

namespace com.codeminders.hidapi
{
	public sealed class SimulatedReceiver
	{
		public const string MANUFACTURER = "Simulated receiver";
		private const byte STX = 2, ETX = 3, PACKET = 4;
		private const int POLL_MILLIS = 50;
		private static readonly object registryLock = new object();
		private static readonly object sentLock = new object();
		private static readonly List<SimulatedReceiver> plugged = new List<SimulatedReceiver>();

		// Keypad packet types, by the question modes that produce them.
		private const byte SINGLE = 0x6B, SINGLE_LOGGED_IN = 0x84, LOGIN = 0x60, ESSAY = 0x86,
			PARTICIPANT_MESSAGE = 0x80, PARTICIPANT_QUESTION = 0x71, PRESENTER_CARD = 0x70, MULTIPLE_DUPLICATES = 0x6D;
		private static readonly byte[] SINGLE_MODES = { 0x8F, 0x8E, 0x8C };
		private static readonly byte[] MULTIPLE_MODES = { 0x89, 0x8A };
		private static readonly byte[] TEXT_MODES = { 0x61, 0x78 };
		private const byte ALPHA_SINGLE = 0x8F, ALPHA_MULTIPLE = 0x89, ZERO_BASED = 0x91, DUPLICATES = 0x92, START_PRESENTATION = 0x63;

		private readonly object sync = new object();
		private readonly Queue<byte[]> inbound = new Queue<byte[]>();
		private readonly List<byte[]> written = new List<byte[]>();
		private readonly HashSet<byte> modes = new HashSet<byte>();
		private readonly Dictionary<string, string> participants = new Dictionary<string, string>();
		private readonly HashSet<string> loggedIn = new HashSet<string>();
		private string validKeys;
		private string keypadPath;
		private long keypadOffset;
		private DateTime nextPoll = DateTime.MinValue;
		// Like a real device's USB polling interval: one input report every REPORT_MILLIS at most.
		private const int REPORT_MILLIS = 10;
		private DateTime nextReport = DateTime.MinValue;

		public string Kind { get; private set; }
		public string Serial { get; private set; }
		public int VendorId { get; private set; }
		public int ProductId { get; private set; }
		public string Path { get { return "sim:" + Kind + ":" + Serial; } }
		/// <summary>Device id bytes: 3 for RRRF-02, 4 for the others; the serial read as hex when it fits.</summary>
		public byte[] Id { get; private set; }
		/// <summary>RRRF-02: two ASCII characters; RRRF-03/04: major, minor, patch. Read at each version request.</summary>
		public byte[] Firmware { get; set; }
		public int Channel { get; set; }
		public bool Locked { get; private set; }
		public bool IsAttached { get; private set; }
		/// <summary>The two session id bytes while participant logins are on, else null.</summary>
		public byte[] SessionId { get; private set; }

		private SimulatedReceiver(string kind, string serial, int index)
		{
			Kind = kind;
			Serial = serial;
			int model = kind == "RRRF-02" ? 2 : kind == "RRRF-03" ? 3 : 4;
			VendorId = model == 2 ? 0x04D8 : 0x2798;
			ProductId = model == 2 ? 0xFEAF : model == 3 ? 2 : 1;
			Id = idBytes(serial, model == 2 ? 3 : 4);
			Firmware = model == 2 ? new byte[] { (byte)'1', (byte)'0' } : model == 3 ? new byte[] { 0, 3, 3 } : new byte[] { 0, 4, 1 };
			Channel = 10 * model + 1 + index;
			Locked = true;
			IsAttached = true;
		}

		private bool is02
		{
			get { return Kind == "RRRF-02"; }
		}

		/// <summary>Serial default: the model number as two hex digits, then the index of the kind in SIM_RECEIVERS.</summary>
		private static string DefaultSerial(string kind, int index)
		{
			return kind == "RRRF-02" ? "02" + index.ToString("X4") : (kind == "RRRF-03" ? "03" : "04") + index.ToString("X6");
		}

		private static byte[] idBytes(string serial, int length)
		{
			byte[] id = new byte[length];
			if (serial.Length == 2 * length && isHex(serial))
			{
				for (int i = 0; i < length; i++)
				{
					id[i] = byte.Parse(serial.Substring(2 * i, 2), NumberStyles.HexNumber);
				}
			}
			else
			{
				byte[] text = Encoding.UTF8.GetBytes(serial);
				for (int i = 0; i < text.Length; i++)
				{
					id[i % length] = (byte)(id[i % length] * 31 + text[i]);
				}
			}
			return id;
		}

		private static bool isHex(string s)
		{
			foreach (char c in s)
			{
				if (!Uri.IsHexDigit(c))
				{
					return false;
				}
			}
			return s.Length > 0;
		}

		/// <summary>
		/// Reads SIM_RECEIVERS (unset: one RRRF-04), keeps the receivers it still names, plugs in new
		/// ones and unplugs the rest. Kinds that are not RRRF-02/03/04 belong to other simulators.
		/// </summary>
		internal static IList<SimulatedReceiver> Plug()
		{
			string setting = Environment.GetEnvironmentVariable("SIM_RECEIVERS") ?? "hid,RRRF-04";
			List<SimulatedReceiver> listed = new List<SimulatedReceiver>();
			Dictionary<string, int> counts = new Dictionary<string, int>();
			lock (registryLock)
			{
				foreach (string item in setting.Split(','))
				{
					string[] parts = item.Trim().Split(new[] { ':' }, 2);
					string kind = parts[0].Trim().ToUpperInvariant();
					if (kind != "RRRF-02" && kind != "RRRF-03" && kind != "RRRF-04")
					{
						continue;
					}
					int index;
					counts.TryGetValue(kind, out index);
					counts[kind] = index + 1;
					string serial = parts.Length > 1 && parts[1].Trim().Length > 0 ? parts[1].Trim() : DefaultSerial(kind, index);
					SimulatedReceiver receiver = plugged.Find(r => r.Kind == kind && r.Serial == serial) ?? new SimulatedReceiver(kind, serial, index);
					if (!listed.Contains(receiver))
					{
						listed.Add(receiver);
					}
				}
				foreach (SimulatedReceiver old in plugged)
				{
					if (!listed.Contains(old))
					{
						lock (old.sync)
						{
							old.IsAttached = false;
							Monitor.PulseAll(old.sync);
						}
					}
				}
				plugged.Clear();
				plugged.AddRange(listed);
			}
			return listed;
		}

		/// <summary>The plugged-in receiver with this serial, or null.</summary>
		public static SimulatedReceiver Find(string serial)
		{
			lock (registryLock)
			{
				return plugged.Find(r => string.Equals(r.Serial, serial, StringComparison.OrdinalIgnoreCase));
			}
		}

		/// <summary>Queues inbound reports (byte 0 the length N, ETX at N) for the host to read.</summary>
		public void Hand(params byte[][] frames)
		{
			lock (sync)
			{
				foreach (byte[] frame in frames)
				{
					inbound.Enqueue(frame);
				}
				Monitor.PulseAll(sync);
			}
		}

		/// <summary>The frames the host has written so far, report id first.</summary>
		public byte[][] Written()
		{
			lock (sync)
			{
				return written.ToArray();
			}
		}

		public bool IsModeOn(byte mode)
		{
			lock (sync)
			{
				return modes.Contains(mode);
			}
		}

		public bool IsLoggedIn(string keypadId)
		{
			lock (sync)
			{
				return loggedIn.Contains(keypadId);
			}
		}

		/// <summary>A serial frame from a keypad: [N, STX, type, N, keypad id (6), payload..., ETX at N].</summary>
		public static byte[] Frame(byte type, string keypadId, params byte[] payload)
		{
			int n = 10 + payload.Length;
			byte[] frame = new byte[n + 1];
			frame[0] = (byte)n;
			frame[1] = STX;
			frame[2] = type;
			frame[3] = (byte)n;
			Array.Copy(ascii(keypadId, 6, ' '), 0, frame, 4, 6);
			Array.Copy(payload, 0, frame, 10, payload.Length);
			frame[n] = ETX;
			return frame;
		}

		/// <summary>
		/// A multi-part message: a start frame (block 00 00, the length as four ASCII digits, hex or
		/// decimal, then startExtra), 16-byte blocks numbered from 1, and a final frame (FF FF) with
		/// the low 8 bits of the sum of the block bytes at byte 15.
		/// </summary>
		public static byte[][] MultiPart(byte type, string keypadId, byte[] data, bool hexLength, params byte[] startExtra)
		{
			int blocks = Math.Max(1, (data.Length + 15) / 16);
			byte[][] frames = new byte[blocks + 2][];
			byte[] start = spaces(18);
			start[0] = 0;
			start[1] = 0;
			Array.Copy(Encoding.ASCII.GetBytes(data.Length.ToString(hexLength ? "X4" : "D4")), 0, start, 2, 4);
			Array.Copy(startExtra, 0, start, 6, startExtra.Length);
			frames[0] = Frame(type, keypadId, start);
			int sum = 0;
			for (int b = 1; b <= blocks; b++)
			{
				byte[] block = spaces(18);
				block[0] = (byte)(b >> 8);
				block[1] = (byte)b;
				Array.Copy(data, (b - 1) * 16, block, 2, Math.Min(16, data.Length - (b - 1) * 16));
				for (int i = 2; i < 18; i++)
				{
					sum += block[i];
				}
				frames[b] = Frame(type, keypadId, block);
			}
			byte[] final = spaces(18);
			final[0] = 0xFF;
			final[1] = 0xFF;
			final[5] = (byte)sum;
			frames[blocks + 1] = Frame(type, keypadId, final);
			return frames;
		}

		private static byte[] spaces(int length)
		{
			byte[] bytes = new byte[length];
			for (int i = 0; i < length; i++)
			{
				bytes[i] = (byte)' ';
			}
			return bytes;
		}

		private static byte[] ascii(string text, int length, char pad)
		{
			return Encoding.ASCII.GetBytes((text.Length > length ? text.Substring(0, length) : text).PadRight(length, pad));
		}

		private static byte[] concat(params byte[][] parts)
		{
			List<byte> all = new List<byte>();
			foreach (byte[] part in parts)
			{
				all.AddRange(part);
			}
			return all.ToArray();
		}

		// The host side, called by HIDDevice.

		internal int Read(byte[] buffer, int timeoutMillis, HIDDevice device)
		{
			DateTime deadline = DateTime.UtcNow.AddMilliseconds(timeoutMillis);
			lock (sync)
			{
				while (true)
				{
					if (!device.IsOpen)
					{
						throw new java.io.IOException("Device not connected: " + Path);
					}
					if (inbound.Count == 0 && isPolling() && DateTime.UtcNow >= nextPoll)
					{
						nextPoll = DateTime.UtcNow.AddMilliseconds(POLL_MILLIS);
						readKeypadInput();
					}
					if (inbound.Count > 0 && DateTime.UtcNow >= nextReport)
					{
						nextReport = DateTime.UtcNow.AddMilliseconds(REPORT_MILLIS);
						byte[] frame = inbound.Dequeue();
						int length = Math.Min(frame.Length, buffer.Length);
						Array.Copy(frame, buffer, length);
						return length;
					}
					int left = (int)(deadline - DateTime.UtcNow).TotalMilliseconds;
					if (left <= 0)
					{
						return 0;
					}
					Monitor.Wait(sync, Math.Min(left, inbound.Count > 0 ? REPORT_MILLIS : POLL_MILLIS));
				}
			}
		}

		internal int Receive(byte[] data)
		{
			lock (sync)
			{
				written.Add((byte[])data.Clone());
				logSent(data);
				if (data.Length > 4 && data[2] == PACKET)
				{
					packetCommand(data);
				}
				else if (data.Length > 5 && data[2] == STX)
				{
					serialCommand(data);
				}
				Monitor.PulseAll(sync);
			}
			return data.Length;
		}

		private void logSent(byte[] data)
		{
			string path = Environment.GetEnvironmentVariable("SIM_SENT");
			if (string.IsNullOrEmpty(path))
			{
				return;
			}
			lock (sentLock)
			{
				File.AppendAllText(path, Serial + " " + BitConverter.ToString(data).Replace('-', ' ') + "\n");
			}
		}

		/// <summary>Packet protocol: [0, length, 4, 0, command, data...].</summary>
		private void packetCommand(byte[] d)
		{
			byte command = d[4];
			switch (command)
			{
				case 0x06: // lock
					Locked = true;
					replyPacket(command, 0x06);
					break;
				case 0x02: // device info: id and seed
					replyPacket(command, concat(Id, new byte[] { Id[3], Id[2], Id[1], Id[0] }));
					break;
				case 0x07: // unlock: any key data is accepted
					Locked = false;
					replyPacket(command, 0x06);
					break;
				case 0x04: // firmware version
					replyPacket(command, Firmware);
					break;
				case 0x12: // channel in use: another receiver transmits on it
					replyPacket(command, channelBusy(d[5]) ? (byte)0xFF : (byte)0x00);
					break;
				case 0x40: // participant logins on (with the session id) or off
					if (d.Length > 7 && d[5] == 1)
					{
						SessionId = new byte[] { d[6], d[7] };
					}
					else
					{
						SessionId = null;
						loggedIn.Clear();
						participants.Clear();
					}
					break;
			}
		}

		private void replyPacket(byte command, params byte[] data)
		{
			if (is02)
			{
				return;
			}
			byte[] reply = new byte[4 + data.Length];
			reply[0] = (byte)(reply.Length - 1);
			reply[1] = PACKET;
			reply[2] = 0;
			reply[3] = command;
			Array.Copy(data, 0, reply, 4, data.Length);
			inbound.Enqueue(reply);
		}

		private void replySerial(byte type, params byte[] data)
		{
			byte[] reply = new byte[5 + data.Length];
			reply[0] = (byte)(reply.Length - 1);
			reply[1] = STX;
			reply[2] = type;
			reply[3] = reply[0];
			Array.Copy(data, 0, reply, 4, data.Length);
			reply[reply.Length - 1] = ETX;
			inbound.Enqueue(reply);
		}

		private bool channelBusy(int channel)
		{
			lock (registryLock)
			{
				return plugged.Exists(r => r != this && r.IsAttached && r.Channel == channel);
			}
		}

		/// <summary>Serial protocol: [0, length, 2, command, data..., 3].</summary>
		private void serialCommand(byte[] d)
		{
			switch ((char)d[3])
			{
				case 'L':
					Locked = true;
					break;
				case 'E':
					Locked = false;
					break;
				case 'C':
					if (is02)
					{
						replySerial((byte)'C', Id);
					}
					break;
				case 'v':
					if (is02)
					{
						replySerial((byte)'z', Firmware);
					}
					break;
				case 'c':
					if (d[1] == 4)
					{
						replySerial((byte)'r', Encoding.ASCII.GetBytes(Channel.ToString("D3")));
					}
					else if (d.Length >= 9)
					{
						int channel;
						if (int.TryParse(Encoding.ASCII.GetString(d, d.Length - 4, 3), out channel))
						{
							Channel = channel;
						}
					}
					break;
				case 'p':
					setMode(d);
					break;
				case 'T':
					// Login replies: byte 10 the login type, byte 11 = 2 when the login was accepted.
					if (d.Length > 11 && d[10] == LOGIN)
					{
						string keypad = Encoding.ASCII.GetString(d, 4, 6);
						if (d[11] == 2)
						{
							loggedIn.Add(keypad);
						}
						else
						{
							loggedIn.Remove(keypad);
						}
					}
					break;
			}
		}

		/// <summary>[0, length, 2, 'p', mode, '0' or '1', 3]; mode 'd' carries the list of valid keys, '3' off clears all.</summary>
		private void setMode(byte[] d)
		{
			byte mode = d[4];
			bool on = d[5] == '1';
			if (mode == 'd')
			{
				validKeys = on && d.Length > 8 ? Encoding.ASCII.GetString(d, 7, d.Length - 8) : null;
			}
			else if (mode == '3' && !on)
			{
				modes.Clear();
				validKeys = null;
			}
			else if (on)
			{
				modes.Add(mode);
			}
			else
			{
				modes.Remove(mode);
			}
		}

		/// <summary>Keypads send while a question, self-paced, message or presenter-card mode is on.</summary>
		private bool isPolling()
		{
			foreach (byte mode in modes)
			{
				if (mode != START_PRESENTATION)
				{
					return true;
				}
			}
			return false;
		}

		private bool anyMode(byte[] set, out byte found)
		{
			foreach (byte mode in set)
			{
				if (modes.Contains(mode))
				{
					found = mode;
					return true;
				}
			}
			found = 0;
			return false;
		}

		/// <summary>Reads the complete lines added to KEYPAD_INPUT since the last read and plays them.</summary>
		private void readKeypadInput()
		{
			string path = Environment.GetEnvironmentVariable("KEYPAD_INPUT");
			if (string.IsNullOrEmpty(path) || !File.Exists(path))
			{
				return;
			}
			if (path != keypadPath)
			{
				keypadPath = path;
				keypadOffset = 0;
			}
			byte[] bytes;
			try
			{
				using (FileStream stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
				{
					if (stream.Length < keypadOffset)
					{
						keypadOffset = 0;
					}
					stream.Seek(keypadOffset, SeekOrigin.Begin);
					bytes = new byte[stream.Length - keypadOffset];
					int read = 0;
					while (read < bytes.Length)
					{
						int n = stream.Read(bytes, read, bytes.Length - read);
						if (n <= 0)
						{
							break;
						}
						read += n;
					}
				}
			}
			catch (IOException)
			{
				return;
			}
			int end = Array.LastIndexOf(bytes, (byte)'\n');
			if (end < 0)
			{
				return;
			}
			keypadOffset += end + 1;
			foreach (string line in Encoding.UTF8.GetString(bytes, 0, end).Split('\n'))
			{
				playLine(line);
			}
		}

		/// <summary>
		/// One keypad input line: [@serial] keypad id (6 characters), a space, then a key or text,
		/// or "0xTT" and hex bytes for a raw frame of type TT whose payload starts at byte 10.
		/// </summary>
		private bool playLine(string line)
		{
			line = line.TrimEnd('\r');
			if (line.Trim().Length == 0 || line.TrimStart().StartsWith("#"))
			{
				return false;
			}
			if (line.StartsWith("@"))
			{
				int space = line.IndexOf(' ');
				if (space < 0 || !string.Equals(line.Substring(1, space - 1), Serial, StringComparison.OrdinalIgnoreCase))
				{
					return false;
				}
				line = line.Substring(space + 1);
			}
			if (line.Length < 8 || line[6] != ' ')
			{
				return false;
			}
			string keypad = line.Substring(0, 6);
			string text = line.Substring(7);
			byte[][] frames;
			string[] tokens = text.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
			if (tokens.Length > 0 && tokens[0].Length == 4 && tokens[0].StartsWith("0x", StringComparison.OrdinalIgnoreCase) && isHex(tokens[0].Substring(2)))
			{
				string hex = string.Join("", tokens, 1, tokens.Length - 1);
				if (hex.Length % 2 != 0 || hex.Length > 0 && !isHex(hex))
				{
					return false;
				}
				byte[] payload = new byte[hex.Length / 2];
				for (int i = 0; i < payload.Length; i++)
				{
					payload[i] = byte.Parse(hex.Substring(2 * i, 2), NumberStyles.HexNumber);
				}
				frames = new[] { Frame(byte.Parse(tokens[0].Substring(2), NumberStyles.HexNumber), keypad, payload) };
			}
			else
			{
				frames = keypadFrames(keypad, text);
			}
			if (frames == null)
			{
				return false;
			}
			foreach (byte[] frame in frames)
			{
				inbound.Enqueue(frame);
			}
			Monitor.PulseAll(sync);
			return true;
		}

		/// <summary>
		/// The frames a keypad sends for a key or text in the current mode: a login while logins are
		/// on and it has not logged in; an essay, text, multi-digit (0x6D when zero-based with
		/// duplicates) or single key by the question mode; "?" and other text as participant
		/// messages; a presenter-card key when no question is on.
		/// </summary>
		private byte[][] keypadFrames(string keypad, string text)
		{
			byte mode;
			byte[] pad = { (byte)' ', (byte)' ' };
			bool single = anyMode(SINGLE_MODES, out mode);
			if (text == "?" && (modes.Contains(PARTICIPANT_MESSAGE) || modes.Contains(PARTICIPANT_QUESTION)))
			{
				return new[] { Frame(single ? SINGLE : PARTICIPANT_QUESTION, keypad, (byte)'?') };
			}
			if (SessionId != null && !loggedIn.Contains(keypad))
			{
				participants[keypad] = text;
				return new[] { Frame(LOGIN, keypad, concat(pad, ascii(text, 16, ' '))) };
			}
			if (modes.Contains(ESSAY))
			{
				return MultiPart(ESSAY, keypad, Encoding.ASCII.GetBytes(text), false);
			}
			if (anyMode(TEXT_MODES, out mode))
			{
				return new[] { Frame(mode, keypad, concat(pad, ascii(text, 16, ' '))) };
			}
			if (anyMode(MULTIPLE_MODES, out mode))
			{
				string digits = keys(text, modes.Contains(ALPHA_MULTIPLE));
				return new[] { Frame(modes.Contains(ZERO_BASED) && modes.Contains(DUPLICATES) ? MULTIPLE_DUPLICATES : mode, keypad, concat(pad, ascii(digits, 16, ' '))) };
			}
			if (single)
			{
				string pressed = keys(text, modes.Contains(ALPHA_SINGLE));
				char key = pressed.Length > 0 ? pressed[0] : ' ';
				if (pressed.Length == 0 || validKeys != null && validKeys.IndexOf(key) < 0)
				{
					return null;
				}
				if (SessionId != null)
				{
					string participant;
					participants.TryGetValue(keypad, out participant);
					return new[] { Frame(SINGLE_LOGGED_IN, keypad, concat(pad, ascii(participant ?? "", 15, ' '), new[] { (byte)key })) };
				}
				return new[] { Frame(SINGLE, keypad, (byte)key) };
			}
			if (modes.Contains(PARTICIPANT_MESSAGE))
			{
				return MultiPart(PARTICIPANT_MESSAGE, keypad, Encoding.ASCII.GetBytes(text), true);
			}
			if (modes.Contains(PRESENTER_CARD))
			{
				byte[] payload = spaces(18);
				payload[17] = (byte)text[0];
				return new[] { Frame(PRESENTER_CARD, keypad, payload) };
			}
			return null;
		}

		/// <summary>Keypad keys for a text: in alpha modes the letters A to I are keys 1 to 9 and J is 0.</summary>
		private static string keys(string text, bool alpha)
		{
			StringBuilder result = new StringBuilder();
			foreach (char c in text.Trim())
			{
				char upper = char.ToUpperInvariant(c);
				result.Append(alpha && upper >= 'A' && upper <= 'J' ? (upper == 'J' ? '0' : (char)('1' + upper - 'A')) : c);
			}
			return result.Length > 15 ? result.ToString(0, 15) : result.ToString();
		}
	}
}
