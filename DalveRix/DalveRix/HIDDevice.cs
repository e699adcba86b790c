namespace DalveRix
{
    using System;
    using System.Collections;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Security.Cryptography;

    public partial class HIDDevice : IDisposable
    {
        /// <summary>
        /// Receive-mode constants. They are assigned in the static constructor, not at declaration.
        /// Most are single-bit values (1, 2, 4 up to 0x200, and 0x2000000), so callers can OR them
        /// into a mask. recvStreamData has two bits set and recvDisabled is zero.
        /// </summary>
        public static int recvDisabled;
        public static int recvKeyData;
        public static int recvUserData;
        public static int recvAlphaData;
        public static int recvMultiDigitData;
        public static int recvQuestionData;
        public static int recvPresenterData;
        public static int recvStreamData;
        public static int recvTestData;
        public static int recvMultiDigitTestData;
        public static int recvSingleDigitTestData;
        public static int recvSpecialUserDataAck;
        /// <summary>
        /// Values are assigned in the static constructor, one written in decimal and one in hex.
        /// Nothing in this class reads them.
        /// </summary>
        public static int NXT_TEST_QUESTION_ENABLED;
        public static int NXT_TEST_FORCE_SEND;
        /// <summary>
        /// Backing delegates for the public events below. Each holds a multicast chain built with
        /// Delegate.Combine and is null once the last handler is removed, so every raise path
        /// checks for null first.
        /// </summary>
        private StdResponseEventHandler DeviceResponse_EventHandler;
        private userDataEventHandler DeviceUserData_EventHandler;
        private presentationEventHandler DevicePresentation_EventHandler;
        private questionEventHandler DeviceQuestion_EventHandler;
        private multiDigitEventHandler DeviceMultiDigit_EventHandler;
        private alphaDataEventHandler DeviceAlphaData_EventHandler;
        private idDataEventHandler DeviceIDData_EventHandler;
        private singleDigitTestDataEventHandler DeviceSingleDigitTestData_EventHandler;
        private multiDigitTestDataEventHandler DeviceMultiDigitTestData_EventHandler;
        private HIDHeartBeatEventHandler HeartBeat_EventHandler;
        private NXTTestMessageHandler NXTTestMessage_EventHandler;
        private NXTTestBlockHandler NXTTestBlock_EventHandler;
        private NXTTestResponseHandler NXTTestResponse_EventHandler;
        private NXTTestSendHandler NXTTestSend_EventHandler;
        private SentDataHandler SentData_EventHandler;
        private ReceivedDataHandler ReceivedData_EventHandler;
        private GarbageDataHandler GarbageData_EventHandler;
        /// <summary>
        /// Static, so every HIDDevice instance sees the same receivers. Entries are cast to
        /// HIDReceiver on each read. Clear empties the list, lookups scan it in order, and
        /// SendMessage broadcasts to all of it.
        /// </summary>
        public static ArrayList HIDReceivers;
        public static string debug;
        /// <summary>
        /// Holds the reference SHA-256 digest that CheckHash compares against. It is sized to 32
        /// bytes in the static constructor to match the digest length, so the compare loop stays in
        /// bounds.
        /// </summary>
        public static byte[] hash;
        public int index;
        /// <summary>
        /// Set only by Initialize. It is cleared at the start of each call and set true only when
        /// the check value's hash matches.
        /// </summary>
        public bool initialized;
        public int Count;
        /// <summary>
        /// Starts as an empty string in the static constructor rather than null.
        /// </summary>
        public static string ActiveSerialNumber;
        public static bool DeviceLocked;
        public static byte[] ActiveSeriaNumBuf;
        public static bool PasskeySent;
        /// <summary>
        /// Sentinel that FindHIDReceiver returns when no serial matches. Callers compare against it
        /// by reference. It is static but assigned in the instance constructor, so each new
        /// HIDDevice replaces it for all instances. Because each method reads this same field for
        /// both the lookup and the comparison, the check still holds after a replacement.
        /// </summary>
        private static HIDReceiver NullReceiver;

        /// <summary>
        /// Plain holder for a serial number and a pair of native handles, with no behavior of its
        /// own.
        /// </summary>
        public class DeviceInfo
        {
            public string SerialNum;
            public IntPtr ReadHandle;
            public IntPtr WriteHandle;
            public DeviceInfo ( )
            {
            }
        }

        /// <summary>
        /// Mode codes stored as ints through SetAdvReceiveMode and returned by GetAdvReceiveMode.
        /// MultiRespNumeric and PriorityRankNumeric share the value 0x8a, so a stored 0x8a compares
        /// equal to both names, and a cast back to the enum cannot tell them apart.
        /// </summary>
        public enum AdvReceiverModes
        {
            Alpha = 0x61,
            None = 0,
            SingleBasicMode = 0x6b,
            MultiRespAlpha = 0x89,
            MultiRespNumeric = 0x8a,
            PriorityRankAlpha = 0x8b,
            PriorityRankNumeric = 0x8a,
            SingleAlpha = 0x8f,
            SingleNumeric = 0x8e,
            StudentID = 0x90,
            TrueFalse = 140,
            Essay = 0x86,
            Equation = 0x85,
            Fraction = 0x79,
            Numeric = 120,
            TestMode = 0x76
        }
        /// <summary>
        /// Two-bit value. The test builders shift it left by 2, so it lands in bits 2-3 of frame
        /// byte 10. For example, ResultsPrompt (2) becomes 0x08.
        /// </summary>
        public enum ResultsMode
        {
            NoResults = 0,
            ResultsNoPrompt = 1,
            ResultsPrompt = 2,
            RESERVED = 3
        }
        /// <summary>
        /// Two-bit value placed in bits 6-7 of frame byte 10, through multiplying by 0x10 and then
        /// shifting left by 2. Ignore is an alias of NoStudentID and so encodes the same as it.
        /// </summary>
        public enum StudentIDMode
        {
            NoStudentID = 0,
            AlwaysPrompt = 1,
            ClearAndPrompt = 2,
            PromptOnBlank = 3,
            Ignore = NoStudentID
        }
        /// <summary>
        /// Placed in bits 6-7 of frame byte 9 by multiplying by 0x40. Resume gives 0x00, Resend
        /// 0x40, StartNew 0x80 and Ineligible 0xC0. NewTest is an alias of StartNew.
        /// </summary>
        public enum TestStartMode
        {
            Resume = 0,
            Resend = 1,
            StartNew = 2,
            Ineligible = 3,
            NewTest = StartNew
        }

        // Events
        public event StdResponseEventHandler Response
        {
            // Synchronized on an instance accessor locks this object. Two threads subscribing at
            // once therefore cannot both read the old chain and lose one handler in the
            // read-combine-write. The same pattern repeats on every event below.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                // Combine with a null chain returns the new handler alone, so the first
                // subscription needs no special case.
                this.DeviceResponse_EventHandler = (StdResponseEventHandler) Delegate.Combine(this.DeviceResponse_EventHandler, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                // Removing the last handler leaves null, which is why every raise path tests for
                // null before invoking.
                this.DeviceResponse_EventHandler = (StdResponseEventHandler) Delegate.Remove(this.DeviceResponse_EventHandler, value);
            }
        }

        public event userDataEventHandler UserData
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.DeviceUserData_EventHandler = (userDataEventHandler) Delegate.Combine(this.DeviceUserData_EventHandler, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.DeviceUserData_EventHandler = (userDataEventHandler) Delegate.Remove(this.DeviceUserData_EventHandler, value);
            }
        }

        public event presentationEventHandler PresentationData
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.DevicePresentation_EventHandler = (presentationEventHandler) Delegate.Combine(this.DevicePresentation_EventHandler, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.DevicePresentation_EventHandler = (presentationEventHandler) Delegate.Remove(this.DevicePresentation_EventHandler, value);
            }
        }

        public event questionEventHandler QuestionData
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.DeviceQuestion_EventHandler = (questionEventHandler) Delegate.Combine(this.DeviceQuestion_EventHandler, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.DeviceQuestion_EventHandler = (questionEventHandler) Delegate.Remove(this.DeviceQuestion_EventHandler, value);
            }
        }

        public event multiDigitEventHandler MultiDigitData
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.DeviceMultiDigit_EventHandler = (multiDigitEventHandler) Delegate.Combine(this.DeviceMultiDigit_EventHandler, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.DeviceMultiDigit_EventHandler = (multiDigitEventHandler) Delegate.Remove(this.DeviceMultiDigit_EventHandler, value);
            }
        }

        public event alphaDataEventHandler AlphaData
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.DeviceAlphaData_EventHandler = (alphaDataEventHandler) Delegate.Combine(this.DeviceAlphaData_EventHandler, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.DeviceAlphaData_EventHandler = (alphaDataEventHandler) Delegate.Remove(this.DeviceAlphaData_EventHandler, value);
            }
        }

        public event idDataEventHandler IDData
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.DeviceIDData_EventHandler = (idDataEventHandler) Delegate.Combine(this.DeviceIDData_EventHandler, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.DeviceIDData_EventHandler = (idDataEventHandler) Delegate.Remove(this.DeviceIDData_EventHandler, value);
            }
        }

        public event singleDigitTestDataEventHandler SingleDigitTestData
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.DeviceSingleDigitTestData_EventHandler = (singleDigitTestDataEventHandler) Delegate.Combine(this.DeviceSingleDigitTestData_EventHandler, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.DeviceSingleDigitTestData_EventHandler = (singleDigitTestDataEventHandler) Delegate.Remove(this.DeviceSingleDigitTestData_EventHandler, value);
            }
        }

        public event multiDigitTestDataEventHandler MultiDigitTestData
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.DeviceMultiDigitTestData_EventHandler = (multiDigitTestDataEventHandler) Delegate.Combine(this.DeviceMultiDigitTestData_EventHandler, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.DeviceMultiDigitTestData_EventHandler = (multiDigitTestDataEventHandler) Delegate.Remove(this.DeviceMultiDigitTestData_EventHandler, value);
            }
        }

        /// <summary>
        /// Unlike the response events, this delegate takes an error string and a serial number
        /// rather than a sender and event args.
        /// </summary>
        public event HIDHeartBeatEventHandler HeartBeat
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.HeartBeat_EventHandler = (HIDHeartBeatEventHandler) Delegate.Combine(this.HeartBeat_EventHandler, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.HeartBeat_EventHandler = (HIDHeartBeatEventHandler) Delegate.Remove(this.HeartBeat_EventHandler, value);
            }
        }

        public event NXTTestMessageHandler NXTTestMessage
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.NXTTestMessage_EventHandler = (NXTTestMessageHandler) Delegate.Combine(this.NXTTestMessage_EventHandler, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.NXTTestMessage_EventHandler = (NXTTestMessageHandler) Delegate.Remove(this.NXTTestMessage_EventHandler, value);
            }
        }

        public event NXTTestBlockHandler NXTTestBlock
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.NXTTestBlock_EventHandler = (NXTTestBlockHandler) Delegate.Combine(this.NXTTestBlock_EventHandler, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.NXTTestBlock_EventHandler = (NXTTestBlockHandler) Delegate.Remove(this.NXTTestBlock_EventHandler, value);
            }
        }

        public event NXTTestResponseHandler NXTTestResponse
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.NXTTestResponse_EventHandler = (NXTTestResponseHandler) Delegate.Combine(this.NXTTestResponse_EventHandler, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.NXTTestResponse_EventHandler = (NXTTestResponseHandler) Delegate.Remove(this.NXTTestResponse_EventHandler, value);
            }
        }

        public event NXTTestSendHandler NXTTestSend
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.NXTTestSend_EventHandler = (NXTTestSendHandler) Delegate.Combine(this.NXTTestSend_EventHandler, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.NXTTestSend_EventHandler = (NXTTestSendHandler) Delegate.Remove(this.NXTTestSend_EventHandler, value);
            }
        }

        /// <summary>
        /// SentData, ReceivedData and GarbageData carry raw byte arrays instead of
        /// HIDResponseEventArgs.
        /// </summary>
        public event SentDataHandler SentData
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.SentData_EventHandler = (SentDataHandler) Delegate.Combine(this.SentData_EventHandler, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.SentData_EventHandler = (SentDataHandler) Delegate.Remove(this.SentData_EventHandler, value);
            }
        }

        public event ReceivedDataHandler ReceivedData
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.ReceivedData_EventHandler = (ReceivedDataHandler) Delegate.Combine(this.ReceivedData_EventHandler, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.ReceivedData_EventHandler = (ReceivedDataHandler) Delegate.Remove(this.ReceivedData_EventHandler, value);
            }
        }

        public event GarbageDataHandler GarbageData
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.GarbageData_EventHandler = (GarbageDataHandler) Delegate.Combine(this.GarbageData_EventHandler, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.GarbageData_EventHandler = (GarbageDataHandler) Delegate.Remove(this.GarbageData_EventHandler, value);
            }
        }

        // Methods
        static HIDDevice()
        {
            // Runs once before the first use of the type. It fills the receive-mode constants,
            // creates the shared receiver list and sizes the digest buffer.
            recvSpecialUserDataAck = 0x200;
            recvSingleDigitTestData = 0x100;
            recvMultiDigitTestData = 0x80;
            recvTestData = 0x2000000;
            recvStreamData = 0x1010000;
            recvPresenterData = 0x20;
            recvQuestionData = 0x10;
            recvMultiDigitData = 8;
            recvAlphaData = 4;
            recvUserData = 2;
            recvKeyData = 1;
            recvDisabled = 0;
            NXT_TEST_QUESTION_ENABLED = 130;
            NXT_TEST_FORCE_SEND = 0x93;
            // Created here, so the list exists before any instance method reads it.
            HIDReceivers = new ArrayList();
            hash = new byte[0x20];
            ActiveSerialNumber = "";
        }

        /// <summary>
        /// Every construction replaces the static NullReceiver with a new sentinel built with the
        /// true flag.
        /// </summary>
        public HIDDevice()
        {
            NullReceiver = new HIDReceiver(true);
        }

        /// <summary>
        /// Hashes the given bytes with SHA-256 and walks the 32-byte result against the stored
        /// hash. It returns true only if every byte matches. A null value makes ComputeHash throw
        /// ArgumentNullException.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public static bool CheckHash(byte[] value)
        {
            bool flag = true;
            byte[] computed;
            using (SHA256 sha = SHA256.Create())
            {
                // The SHA256 instance is disposed as soon as the digest is computed, and only the
                // result array is kept.
                computed = sha.ComputeHash(value);
            }
            for (int i = 0; i < computed.Length; i++)
            {
                if (hash[i] != computed[i])
                {
                    flag = false;
                    // Stops at the first differing byte, since a single mismatch already decides
                    // the result.
                    break;
                }
            }
            return flag;
        }

        /// <summary>
        /// Takes each receiver off the front of the shared list before closing it. A receiver whose
        /// Close throws is therefore already out of the list. Because the list is static, this
        /// empties it for every HIDDevice instance. An empty list returns at once, and the result
        /// is always 0.
        /// </summary>
        public int Clear()
        {
            if (HIDReceivers.Count > 0)
            {
                do
                {
                    HIDReceiver receiver = (HIDReceiver) HIDReceivers[0];
                    HIDReceivers.RemoveAt(0);
                    receiver.Close();
                }
                while (HIDReceivers.Count > 0);
            }
            return 0;
        }

        private void Destroy()
        {
            this.Clear();
        }

        /// <summary>
        /// Casts each UTF-16 char to a byte, keeping only its low 8 bits, so the output length
        /// equals the char count. For example, 'A' (0x41) gives 0x41, while U+0141 gives 0x41 too.
        /// A null string throws NullReferenceException.
        /// </summary>
        public static byte[] ConvertStringToByteArray(string s)
        {
            char[] chars = s.ToCharArray();
            byte[] bytes = new byte[chars.Length];
            for (int i = 0; i < bytes.Length; i++)
            {
                bytes[i] = (byte) chars[i];
            }
            return bytes;
        }

        /// <summary>
        /// Re-raises Response with this HIDDevice as sender, dropping the original sender. Nothing
        /// happens when no handler is attached.
        /// </summary>
        public void DeviceResponseHandler(object sender, HIDResponseEventArgs e) => 
            this.DeviceResponse_EventHandler?.Invoke(this, e);

        /// <summary>
        /// Positional access into the shared list, for example to enumerate serials from 0 to the
        /// count minus 1. Any index outside that range returns an empty string instead of throwing.
        /// </summary>
        public string AvailableDevices(int EnumeratedDevice) => 
            ((EnumeratedDevice < 0) || (EnumeratedDevice >= HIDReceivers.Count) ? "" : ((HIDReceiver) HIDReceivers[EnumeratedDevice]).serialNumber);

        /// <summary>
        /// Returns false for an unknown serial; otherwise it returns the receiver's EndPolling
        /// result. This is the same call StopPolling makes, reported as a bool.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool EndCorrectPolling(string SerialNumber)
        {
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            return ((receiver != NullReceiver) && receiver.EndPolling());
        }

        /// <summary>
        /// Writes each item's ToString after three spaces on one console line, then ends the line.
        /// An empty sequence prints just the newline.
        /// </summary>
        public void EnumerateReceiversArrayList(IEnumerable myList)
        {
            foreach (object item in myList)
            {
                Console.Write("   {0}", item);
            }
            Console.WriteLine();
        }

        /// <summary>
        /// Linear scan using string ==, which is case-sensitive and ordinal. If two receivers share
        /// a serial, the first one in list order wins. With no match it returns the NullReceiver
        /// sentinel rather than null, so callers test identity, not null.
        /// </summary>
        private HIDReceiver FindHIDReceiver(string SerialNumber)
        {
            IEnumerator enumerator = HIDReceivers.GetEnumerator();
            while (enumerator.MoveNext())
            {
                HIDReceiver current = (HIDReceiver) enumerator.Current;
                if (current.serialNumber == SerialNumber)
                {
                    return current;
                }
            }
            return NullReceiver;
        }

        private HIDReceiver FindHIDReceiver_ByDevicePath(string Path)
        {
            return NullReceiver;
        }

        /// <summary>
        /// The getters that follow share one rule: an unknown serial yields false, 0 or an empty
        /// string. A caller cannot tell that from a real receiver holding that value.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool GetAllowDuplicates(string SerialNumber)
        {
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            return ((receiver != NullReceiver) && receiver.AllowDuplicates);
        }

        public int GetReceiveMode(string SerialNumber)
        {
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            return ((receiver != NullReceiver) ? receiver.ReceiveMode : 0);
        }

        public int GetAdvReceiveMode(string SerialNumber)
        {
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            return ((receiver != NullReceiver) ? receiver.AdvReceiveMode : 0);
        }

        /// <summary>
        /// Returns an empty string both for an unknown serial and for a receiver flagged Legacy.
        /// Only non-legacy receivers report their Channel.
        /// </summary>
        public string GetRFChannel(string SerialNumber)
        {
            string channel;
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            if (receiver == NullReceiver)
            {
                channel = "";
            }
            else if (receiver.Legacy)
            {
                channel = "";
            }
            else
            {
                channel = receiver.Channel;
            }
            return channel;
        }

        /// <summary>
        /// Returns the argument back when a receiver with that serial exists and an empty string
        /// otherwise. In practice it works as an existence test.
        /// </summary>
        public string GetSerialNumber(string SerialNumber)
        {
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            return ((receiver == NullReceiver) ? "" : receiver.serialNumber);
        }

        /// <summary>
        /// Takes a string parameter, so it overloads rather than hides the parameterless
        /// object.GetType(). Calls with no argument still return the runtime type.
        /// </summary>
        public string GetType(string SerialNumber)
        {
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            return ((receiver == NullReceiver) ? "" : receiver.Type);
        }

        public string GetUserArea(string SerialNumber)
        {
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            return ((receiver == NullReceiver) ? "" : receiver.UserArea);
        }

        public string GetVersion(string SerialNumber)
        {
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            return ((receiver == NullReceiver) ? "" : receiver.Version);
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool GetZeroBased(string SerialNumber)
        {
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            return ((receiver != NullReceiver) && receiver.ZeroBased);
        }

        public virtual void HIDHeartBeat(string HIDError, string SerialNumber)
        {
            // Copies the delegate to a local before the null check. A handler removed on another
            // thread between the check and the call then cannot turn the field null under it.
            HIDHeartBeatEventHandler heartBeat_EventHandler = this.HeartBeat_EventHandler;
            if ((heartBeat_EventHandler != null))
            {
                heartBeat_EventHandler(HIDError, SerialNumber);
            }
        }

        public virtual void IDDataHandler(object sender, HIDResponseEventArgs e)
        {
            idDataEventHandler idData_EventHandler = this.DeviceIDData_EventHandler;
            if ((idData_EventHandler != null))
            {
                idData_EventHandler(this, e);
            }
        }

        /// <summary>
        /// Returns 1 and sets initialized when the SHA-256 of the check value matches the stored
        /// hash, and returns 0 otherwise. The string is first narrowed to bytes by
        /// ConvertStringToByteArray, so the hash covers only the low byte of each char.
        /// </summary>
        public int Initialize(string CheckValue)
        {
            // Resets the Module1 operation counter only while the retriable flag is false. After
            // the first call sets the flag, later calls leave the counter alone.
            if (!Module1.initialized_retriable)
            {
                Module1.initialized_opcounter = 0;
                Module1.initialized_retriable = true;
            }
            // Changes the priority of the calling thread, not of any receiver thread, and does so
            // before the check result is known.
            Module1.SetThreadPriority(Module1.GetCurrentThread(), 0x100);
            // Cleared before the check so a failed call leaves the device uninitialized, even if
            // an earlier call succeeded.
            this.initialized = false;
            if (CheckHash(ConvertStringToByteArray(CheckValue)))
            {
                this.initialized = true;
                return 1;
            }
            return 0;
        }

        public virtual void MultiDigitResponseHandler(object sender, HIDResponseEventArgs e)
        {
            multiDigitEventHandler multiDigit_EventHandler = this.DeviceMultiDigit_EventHandler;
            if ((multiDigit_EventHandler != null))
            {
                multiDigit_EventHandler(this, e);
            }
        }

        public virtual void AlphaDataResponseHandler(object sender, HIDResponseEventArgs e)
        {
            alphaDataEventHandler deviceAlphaData_EventHandler = this.DeviceAlphaData_EventHandler;
            if ((deviceAlphaData_EventHandler != null))
            {
                deviceAlphaData_EventHandler(this, e);
            }
        }

        /// <summary>
        /// The mode is narrowed to a byte, so only its low 8 bits reach the receiver; for example,
        /// 0x181 becomes 0x81. An unknown serial returns false without calling anything.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool ModifyPolling(string SerialNumber, int iMode, [MarshalAs(UnmanagedType.U1)] bool bState)
        {
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            return ((receiver != NullReceiver) && receiver.SetPollingMode((byte) iMode, bState));
        }

        /// <summary>
        /// The raise_NXT* methods keep the caller's sender. The OnNXT* methods below substitute
        /// this HIDDevice as sender.
        /// </summary>
        protected void raise_NXTTestBlock(object sender, NXTTestResponseEventArgs e)
        {
            this.NXTTestBlock_EventHandler?.Invoke(sender, e);
        }

        protected void raise_NXTTestMessage(object sender, NXTTestResponseEventArgs e)
        {
            this.NXTTestMessage_EventHandler?.Invoke(sender, e);
        }

        protected void raise_NXTTestResponse(object sender, NXTTestResponseEventArgs e)
        {
            this.NXTTestResponse_EventHandler?.Invoke(sender, e);
        }

        protected void raise_NXTTestSend(object sender, NXTTestResponseEventArgs e)
        {
            this.NXTTestSend_EventHandler?.Invoke(sender, e);
        }

        /// <summary>
        /// The public On* methods all substitute this HIDDevice as sender, so subscribers see the
        /// device rather than the receiver that produced the data.
        /// </summary>
        public virtual void OnDeviceUserData(object sender, HIDResponseEventArgs e)
        {
            userDataEventHandler deviceUserData_EventHandler = this.DeviceUserData_EventHandler;
            if ((deviceUserData_EventHandler != null))
            {
                deviceUserData_EventHandler(this, e);
            }
        }

        public virtual void OnGarbageData(object sender, byte[] Data)
        {
            GarbageDataHandler garbageData_EventHandler = this.GarbageData_EventHandler;
            if ((garbageData_EventHandler != null))
            {
                garbageData_EventHandler(this, Data);
            }
        }

        public virtual void OnMultiDigitTestData(object sender, HIDResponseEventArgs e)
        {
            multiDigitTestDataEventHandler multiDigitTestData_EventHandler = this.DeviceMultiDigitTestData_EventHandler;
            if ((multiDigitTestData_EventHandler != null))
            {
                multiDigitTestData_EventHandler(this, e);
            }
        }

        public virtual void OnNXTTestBlock(object sender, NXTTestResponseEventArgs e)
        {
            NXTTestBlockHandler nxtTestBlock_EventHandler = this.NXTTestBlock_EventHandler;
            if ((nxtTestBlock_EventHandler != null))
            {
                nxtTestBlock_EventHandler(this, e);
            }
        }

        public virtual void OnNXTTestMessage(object sender, NXTTestResponseEventArgs e)
        {
            NXTTestMessageHandler nxtTestMessage_EventHandler = this.NXTTestMessage_EventHandler;
            if ((nxtTestMessage_EventHandler != null))
            {
                nxtTestMessage_EventHandler(this, e);
            }
        }

        public virtual void OnNXTTestResponse(object sender, NXTTestResponseEventArgs e)
        {
            NXTTestResponseHandler nxtTestResponse_EventHandler = this.NXTTestResponse_EventHandler;
            if ((nxtTestResponse_EventHandler != null))
            {
                nxtTestResponse_EventHandler(this, e);
            }
        }

        public virtual void OnNXTTestSend(object sender, NXTTestResponseEventArgs e)
        {
            NXTTestSendHandler nxtTestSend_EventHandler = this.NXTTestSend_EventHandler;
            if ((nxtTestSend_EventHandler != null))
            {
                nxtTestSend_EventHandler(this, e);
            }
        }

        /// <summary>
        /// Takes no sender parameter; the event is always raised with this HIDDevice as sender.
        /// </summary>
        public virtual void OnPresentation(HIDResponseEventArgs e)
        {
            presentationEventHandler devicePresentation_EventHandler = this.DevicePresentation_EventHandler;
            if ((devicePresentation_EventHandler != null))
            {
                devicePresentation_EventHandler(this, e);
            }
        }

        public virtual void OnQuestion(object sender, HIDResponseEventArgs e)
        {
            questionEventHandler deviceQuestion_EventHandler = this.DeviceQuestion_EventHandler;
            if ((deviceQuestion_EventHandler != null))
            {
                deviceQuestion_EventHandler(this, e);
            }
        }

        public virtual void OnReceivedData(object sender, byte[] Data)
        {
            ReceivedDataHandler receivedData_EventHandler = this.ReceivedData_EventHandler;
            if ((receivedData_EventHandler != null))
            {
                receivedData_EventHandler(this, Data);
            }
        }

        public virtual void OnSentData(object sender, byte[] Data)
        {
            SentDataHandler sentData_EventHandler = this.SentData_EventHandler;
            if ((sentData_EventHandler != null))
            {
                sentData_EventHandler(this, Data);
            }
        }

        public virtual void OnSingleDigitTestData(object sender, HIDResponseEventArgs e)
        {
            singleDigitTestDataEventHandler singleDigitTestData_EventHandler = this.DeviceSingleDigitTestData_EventHandler;
            if ((singleDigitTestData_EventHandler != null))
            {
                singleDigitTestData_EventHandler(this, e);
            }
        }

        protected void raise_AlphaData(object sender, HIDResponseEventArgs e)
        {
            alphaDataEventHandler deviceAlphaData_EventHandler = this.DeviceAlphaData_EventHandler;
            if ((deviceAlphaData_EventHandler != null))
            {
                deviceAlphaData_EventHandler(sender, e);
            }
        }

        protected void raise_GarbageData(object sender, byte[] Data)
        {
            GarbageDataHandler garbageData_EventHandler = this.GarbageData_EventHandler;
            if ((garbageData_EventHandler != null))
            {
                garbageData_EventHandler(sender, Data);
            }
        }

        protected void raise_IDData(object sender, HIDResponseEventArgs e)
        {
            idDataEventHandler idData_EventHandler = this.DeviceIDData_EventHandler;
            if ((idData_EventHandler != null))
            {
                idData_EventHandler(sender, e);
            }
        }

        protected void raise_MultiDigitData(object sender, HIDResponseEventArgs e)
        {
            multiDigitEventHandler multiDigit_EventHandler = this.DeviceMultiDigit_EventHandler;
            if ((multiDigit_EventHandler != null))
            {
                multiDigit_EventHandler(sender, e);
            }
        }

        protected void raise_MultiDigitTestData(object sender, HIDResponseEventArgs e)
        {
            multiDigitTestDataEventHandler multiDigitTestData_EventHandler = this.DeviceMultiDigitTestData_EventHandler;
            if ((multiDigitTestData_EventHandler != null))
            {
                multiDigitTestData_EventHandler(sender, e);
            }
        }

        protected void raise_PresentationData(object sender, HIDResponseEventArgs e)
        {
            presentationEventHandler devicePresentation_EventHandler = this.DevicePresentation_EventHandler;
            if ((devicePresentation_EventHandler != null))
            {
                devicePresentation_EventHandler(sender, e);
            }
        }

        protected void raise_QuestionData(object sender, HIDResponseEventArgs e)
        {
            questionEventHandler deviceQuestion_EventHandler = this.DeviceQuestion_EventHandler;
            if ((deviceQuestion_EventHandler != null))
            {
                deviceQuestion_EventHandler(sender, e);
            }
        }

        protected void raise_ReceivedData(object sender, byte[] Data)
        {
            ReceivedDataHandler receivedData_EventHandler = this.ReceivedData_EventHandler;
            if ((receivedData_EventHandler != null))
            {
                receivedData_EventHandler(sender, Data);
            }
        }

        protected void raise_Response(object sender, HIDResponseEventArgs e)
        {
            StdResponseEventHandler response = this.DeviceResponse_EventHandler;
            if ((response != null))
            {
                response(sender, e);
            }
        }

        protected void raise_UserData(object sender, HIDResponseEventArgs e)
        {
            userDataEventHandler deviceUserData_EventHandler = this.DeviceUserData_EventHandler;
            if ((deviceUserData_EventHandler != null))
            {
                deviceUserData_EventHandler(sender, e);
            }
        }

        protected void raise_SentData(object sender, byte[] Data)
        {
            SentDataHandler sentData_EventHandler = this.SentData_EventHandler;
            if ((sentData_EventHandler != null))
            {
                sentData_EventHandler(sender, Data);
            }
        }

        protected void raise_HeartBeat(string HIDError, string SerialNumber)
        {
            HIDHeartBeatEventHandler heartBeat_EventHandler = this.HeartBeat_EventHandler;
            if ((heartBeat_EventHandler != null))
            {
                heartBeat_EventHandler(HIDError, SerialNumber);
            }
        }

        protected void raise_SingleDigitTestData(object sender, HIDResponseEventArgs e)
        {
            singleDigitTestDataEventHandler singleDigitTestData_EventHandler = this.DeviceSingleDigitTestData_EventHandler;
            if ((singleDigitTestData_EventHandler != null))
            {
                singleDigitTestData_EventHandler(sender, e);
            }
        }

        /// <summary>
        /// Queues the same array object on every receiver in the shared list, whichever device ID
        /// the frame names. With an empty list nothing is sent and no error is raised. If the list
        /// changes during the loop, the ArrayList enumerator throws InvalidOperationException.
        /// </summary>
        public void SendMessage(byte[] oMessage)
        {
            IEnumerator enumerator = HIDReceivers.GetEnumerator();
            while (enumerator.MoveNext())
            {
                ((HIDReceiver) enumerator.Current).AddMessage(oMessage);
            }
        }

        /// <summary>
        /// The setters silently ignore an unknown serial, and callers get no result showing whether
        /// anything changed.
        /// </summary>
        public void SetAdvReceiveMode(string SerialNumber, int Mode)
        {
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            if (receiver != NullReceiver)
            {
                receiver.AdvReceiveMode = Mode;
            }
        }

        public void SetAllowDuplicates(string SerialNumber, [MarshalAs(UnmanagedType.U1)] bool Mode)
        {
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            if (receiver != NullReceiver)
            {
                receiver.AllowDuplicates = Mode;
            }
        }

        public void SetReceiveMode(string SerialNumber, int Mode)
        {
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            if (receiver != NullReceiver)
            {
                receiver.ReceiveMode = Mode;
            }
        }

        public void SetZeroBased(string SerialNumber, [MarshalAs(UnmanagedType.U1)] bool Mode)
        {
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            if (receiver != NullReceiver)
            {
                receiver.ZeroBased = Mode;
            }
        }

        /// <summary>
        /// Returns false without polling when the serial is unknown; otherwise it hands the answer
        /// array to the receiver and returns its result.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool StartCorrectPolling(char[] answers, string SerialNumber)
        {
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            return ((receiver != NullReceiver) && receiver.StartCorrectPolling(answers));
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool StartMatching(string SerialNumber) => 
            true;

        public int EndMatching(string SerialNumber) => 
            0;

        [return: MarshalAs(UnmanagedType.U1)]
        public bool StartPolling(string SerialNumber)
        {
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            return ((receiver != NullReceiver) && receiver.StartPolling());
        }

        /// <summary>
        /// The int form of EndCorrectPolling: 1 when a receiver was found and EndPolling succeeded,
        /// 0 otherwise.
        /// </summary>
        public int StopPolling(string SerialNumber)
        {
            HIDReceiver receiver = this.FindHIDReceiver(SerialNumber);
            return (((receiver == NullReceiver) || !receiver.EndPolling()) ? 0 : 1);
        }

        /// <summary>
        /// Builds a 36-byte frame: fixed lead bytes at 0-1, the first six chars of DeviceID at 2-7,
        /// command 0x87 at 8, the block number at 9, up to 25 data bytes at 10-34 and a fixed
        /// trailer at 35. A DeviceID shorter than six chars throws IndexOutOfRangeException. The
        /// result is always true once the frame is queued.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool SendTestBlock(string DeviceID, int iBlock, byte[] oData)
        {
            byte[] array = new byte[0x24];
            array[0] = 2;
            array[1] = 0x54;
            array[8] = 0x87;
            for (int i = 0; i <= 5; i++)
            {
                // Each ID char keeps only its low byte. The ID itself also travels in the frame,
                // since SendMessage does not select a receiver by it.
                array[i + 2] = (byte) DeviceID[i];
            }
            // For a non-negative block, this keeps the number in 0-127 so byte 9 stays in
            // 0x80-0xFF with the top bit set. For example, iBlock 130 becomes 2, giving byte 9 =
            // 0x82 and a data offset of 50.
            iBlock = iBlock % 0x80;
            array[9] = (byte) (iBlock + 0x80);
            int offset = iBlock * 0x19;
            int length = oData.Length;
            int count = length - offset;
            // Caps a block at 25 bytes. For example, with 60 data bytes and block 2, count is 10,
            // so oData[50..59] goes to frame bytes 10-19, and bytes 20-34 keep the zero that a new
            // array starts with.
            if (count > 0x19)
            {
                count = 0x19;
            }
            // A block that starts past the end of the data gives a count of zero or less, so no
            // data is copied and the data field stays all zero.
            if (count > 0)
            {
                for (int j = 0; j < count; j++)
                {
                    array[j + 10] = oData[j + offset];
                }
            }
            // Tests the total data length, not the count copied for this block. For example, 7
            // data bytes zero-fill bytes 17-34. Since a new byte array is already zeroed, this
            // writes the values those bytes already hold.
            if (length < 0x19)
            {
                int num6 = length + 10;
                do
                {
                    array[num6] = 0;
                    num6++;
                }
                while (num6 < 0x23);
            }
            array[0x23] = 3;
            this.SendMessage(array);
            return true;
        }

        /// <summary>
        /// Same 36-byte frame with command 0xf5. Byte 9 carries the start mode in bits 6-7 and byte
        /// 10 the option flags. Up to 24 description chars go into bytes 11-34, each narrowed to
        /// its low byte. Longer text is cut at 24, and a null Description throws.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool SendTestDescriptionResponse(string DeviceID, [MarshalAs(UnmanagedType.U1)] bool bVersionPrompt, [MarshalAs(UnmanagedType.U1)] bool bHighStakes, StudentIDMode iStudentIDMode, ResultsMode iResultsMode, TestStartMode iTestStartMode, string Description)
        {
            byte[] bMessage = new byte[0x24];
            bMessage[0] = 2;
            bMessage[1] = 0x54;
            bMessage[8] = 0xf5;
            for (int i = 0; i <= 5; i++)
            {
                bMessage[i + 2] = (byte) DeviceID[i];
            }
            bMessage[9] = (byte) ((int) iTestStartMode * 0x40);
            // Packs the student-ID mode into bits 6-7 and the results mode into bits 2-3. For
            // example, AlwaysPrompt (1) with ResultsPrompt (2) gives (0x10 + 2) << 2 = 0x48.
            bMessage[10] = (byte) ((((int) iStudentIDMode * 0x10) + (int) iResultsMode) << 2);
            if (bVersionPrompt)
            {
                // The version-prompt flag is bit 5 and high stakes is bit 4. Neither overlaps the
                // mode bits, so the addition acts as an OR; with both set, the example above
                // becomes 0x48 + 0x20 + 0x10 = 0x78.
                bMessage[10] = (byte) (bMessage[10] + 0x20);
            }
            if (bHighStakes)
            {
                bMessage[10] = (byte) (bMessage[10] + 0x10);
            }
            int length = Description.Length;
            if (length > 0x18)
            {
                length = 0x18;
            }
            for (int j = 0; j < length; j++)
            {
                bMessage[j + 11] = (byte) Description[j];
            }
            // A 4-char description such as "Quiz" fills bytes 11-14, and this loop zeroes bytes
            // 15-34. A 24-char description fills the field and skips the loop.
            if (length < 0x18)
            {
                int num5 = length + 11;
                do
                {
                    bMessage[num5] = 0;
                    num5++;
                }
                while (num5 < 0x23);
            }
            bMessage[0x23] = 3;
            this.SendMessage(bMessage);
            return true;
        }

        /// <summary>
        /// Command 0xf4 frame carrying the same mode and flag bytes as the description reply. The
        /// question count is written as three ASCII digits in bytes 11-13, and bytes 14-34 are
        /// zeroed.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool SendTestInfoResponse(string DeviceID, [MarshalAs(UnmanagedType.U1)] bool bVersionPrompt, [MarshalAs(UnmanagedType.U1)] bool bHighStakes, StudentIDMode iStudentIDMode, ResultsMode iResultsMode, TestStartMode iTestStartMode, int TotalQuestions)
        {
            byte[] bMessage = new byte[0x24];
            bMessage[0] = 2;
            bMessage[1] = 0x54;
            bMessage[8] = 0xf4;
            for (int i = 0; i <= 5; i++)
            {
                bMessage[i + 2] = (byte) DeviceID[i];
            }
            bMessage[9] = (byte) ((int) iTestStartMode * 0x40);
            bMessage[10] = (byte) ((((int) iStudentIDMode * 0x10) + (int) iResultsMode) << 2);
            if (bVersionPrompt)
            {
                bMessage[10] = (byte) (bMessage[10] + 0x20);
            }
            if (bHighStakes)
            {
                bMessage[10] = (byte) (bMessage[10] + 0x10);
            }
            // For example, 147 gives 147 / 100 = 1, stored as 0x31. The tens step then gives 14 %
            // 10 = 4 and the last gives 147 - 140 = 7. Counts of 1000 or more put a non-digit
            // here: 1234 yields 12 + 0x30 = 0x3C.
            bMessage[11] = (byte) ((TotalQuestions / 100) + 0x30);
            long tens = TotalQuestions / 10;
            bMessage[12] = (byte) ((tens % 10L) + 0x30L);
            bMessage[13] = (byte) (TotalQuestions - ((int) (tens * 10L)) + 0x30);
            for (int j = 14; j <= 34; j++)
            {
                bMessage[j] = 0;
            }
            bMessage[0x23] = 3;
            this.SendMessage(bMessage);
            return true;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public bool SendTestResults(string DeviceID, string sLine1, string sLine2)
        {
            byte[] bMessage = new byte[0x24];
            bMessage[0] = 2;
            bMessage[1] = 0x54;
            for (int i = 0; i <= 5; i++)
            {
                bMessage[i + 2] = (byte) DeviceID[i];
            }
            bMessage[8] = 0xf6;
            int length1 = sLine1.Length;
            if (length1 > 0x10)
            {
                length1 = 0x10;
            }
            if (length1 > 0)
            {
                for (int j = 0; j < length1; j++)
                {
                    bMessage[j + 9] = (byte) sLine1[j];
                }
            }
            // Zero-pads the rest of the first line's field. For example, a 10-char line fills
            // bytes 9-18, and bytes 19-24 are set to zero.
            if (length1 < 0x10)
            {
                for (int j = length1; j < 0x10; j++)
                {
                    bMessage[j + 9] = 0;
                }
            }
            int length = sLine2.Length;
            if (length > 10)
            {
                length = 10;
            }
            if (length > 0)
            {
                for (int j = 0; j < length; j++)
                {
                    bMessage[j + 0x19] = (byte) sLine2[j];
                }
            }
            // Same padding for the second line's 10-byte field, so short or empty text leaves
            // zeros through byte 34.
            if (length < 10)
            {
                for (int j = length; j < 10; j++)
                {
                    bMessage[j + 0x19] = 0;
                }
            }
            bMessage[0x23] = 3;
            this.SendMessage(bMessage);
            return true;
        }

        /// <summary>
        /// Command 0xf1 frame with the start mode in byte 9 and the flags in byte 10. DeviceIndex
        /// goes in as six ASCII digits in bytes 11-16, and bytes 17-34 are filled with 0x20 rather
        /// than zero, unlike the other builders.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool SendTestStartResponse(string DeviceID, [MarshalAs(UnmanagedType.U1)] bool bVersionPrompt, [MarshalAs(UnmanagedType.U1)] bool bHighStakes, StudentIDMode iStudentIDMode, ResultsMode iResultsMode, TestStartMode iTestStartMode, int DeviceIndex)
        {
            byte[] bMessage = new byte[0x24];
            bMessage[0] = 2;
            bMessage[1] = 0x54;
            bMessage[8] = 0xf1;
            for (int i = 0; i <= 5; i++)
            {
                bMessage[i + 2] = (byte) DeviceID[i];
            }
            bMessage[9] = (byte) ((int) iTestStartMode * 0x40);
            bMessage[10] = (byte) ((((int) iStudentIDMode * 0x10) + (int) iResultsMode) << 2);
            if (bVersionPrompt)
            {
                bMessage[10] = (byte) (bMessage[10] + 0x20);
            }
            if (bHighStakes)
            {
                bMessage[10] = (byte) (bMessage[10] + 0x10);
            }
            // Writes the digits right to left, from byte 16 down to byte 11, peeling off one
            // decimal digit per pass. For example, 42 becomes "000042". Values above 999999 keep
            // only their last six digits, so 1234567 gives "234567".
            int index = 5;
            do
            {
                int num2 = DeviceIndex / 10;
                bMessage[index + 11] = (byte) (((DeviceIndex - (num2 * 10)) + 0x30) & 0xff);
                DeviceIndex = num2;
                index--;
            }
            while (index > -1);
            for (int j = 0; j <= 0x11; j++)
            {
                bMessage[j + 17] = 0x20;
            }
            bMessage[0x23] = 3;
            this.SendMessage(bMessage);
            return true;
        }

        /// <summary>
        /// Command 0xf3 frame. Byte 9 holds no start mode: it is 0x40 when the user ID was accepted
        /// and stays 0 otherwise. The flag byte and the three-digit question count are built as in
        /// SendTestInfoResponse.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool SendTestUserIDVerifyResponse(string DeviceID, [MarshalAs(UnmanagedType.U1)] bool bVersionPrompt, [MarshalAs(UnmanagedType.U1)] bool bHighStakes, StudentIDMode iStudentIDMode, ResultsMode iResultsMode, [MarshalAs(UnmanagedType.U1)] bool bUserIDAccepted, int TotalQuestions)
        {
            byte[] bMessage = new byte[0x24];
            bMessage[0] = 2;
            bMessage[1] = 0x54;
            bMessage[8] = 0xf3;
            for (int i = 0; i <= 5; i++)
            {
                bMessage[i + 2] = (byte) DeviceID[i];
            }
            bMessage[10] = (byte) ((((int) iStudentIDMode * 0x10) + (int) iResultsMode) << 2);
            if (bVersionPrompt)
            {
                bMessage[10] = (byte) (bMessage[10] + 0x20);
            }
            if (bHighStakes)
            {
                bMessage[10] = (byte) (bMessage[10] + 0x10);
            }
            if (bUserIDAccepted)
            {
                bMessage[9] = 0x40;
            }
            bMessage[11] = (byte) ((TotalQuestions / 100) + 0x30);
            long tens = TotalQuestions / 10;
            bMessage[12] = (byte) ((tens % 10L) + 0x30L);
            bMessage[13] = (byte) (TotalQuestions - ((int) (tens * 10L)) + 0x30);
            for (int j = 14; j <= 34; j++)
            {
                bMessage[j] = 0;
            }
            bMessage[0x23] = 3;
            this.SendMessage(bMessage);
            return true;
        }

        /// <summary>
        /// Command 0xf2 frame laid out like the user-ID reply. Byte 9 is 0x40 when the version was
        /// accepted and 0 otherwise, followed by the same flag byte and three-digit count.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool SendTestVersionResponse(string DeviceID, [MarshalAs(UnmanagedType.U1)] bool bVersionPrompt, [MarshalAs(UnmanagedType.U1)] bool bHighStakes, StudentIDMode iStudentIDMode, ResultsMode iResultsMode, [MarshalAs(UnmanagedType.U1)] bool bVersionAccepted, int TotalQuestions)
        {
            byte[] bMessage = new byte[0x24];
            bMessage[0] = 2;
            bMessage[1] = 0x54;
            bMessage[8] = 0xf2;
            for (int i = 0; i <= 5; i++)
            {
                bMessage[i + 2] = (byte) DeviceID[i];
            }
            bMessage[10] = (byte) ((((int) iStudentIDMode * 0x10) + (int) iResultsMode) << 2);
            if (bVersionPrompt)
            {
                bMessage[10] = (byte) (bMessage[10] + 0x20);
            }
            if (bHighStakes)
            {
                bMessage[10] = (byte) (bMessage[10] + 0x10);
            }
            if (bVersionAccepted)
            {
                bMessage[9] = 0x40;
            }
            bMessage[11] = (byte) ((TotalQuestions / 100) + 0x30);
            long tens = TotalQuestions / 10;
            bMessage[12] = (byte) ((tens % 10L) + 0x30L);
            bMessage[13] = (byte) (TotalQuestions - ((int) (tens * 10L)) + 0x30);
            for (int j = 14; j <= 34; j++)
            {
                bMessage[j] = 0;
            }
            bMessage[0x23] = 3;
            this.SendMessage(bMessage);
            return true;
        }

        /// <summary>
        /// With disposing true, this calls Clear, which closes and removes every receiver in the
        /// static list. Disposing any one HIDDevice therefore empties the list for all instances.
        /// With false it does nothing.
        /// </summary>
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                this.Clear();
            }
        }

        public void Dispose()
        {
            this.Dispose(true);
            // Standard dispose pattern: after explicit disposal the runtime is told not to
            // finalize this object.
            GC.SuppressFinalize(this);
        }
    }
}
