/*
 * Turns raw receiver packets, passed in as native byte pointers, into typed event arguments and
 * raises the matching events, and builds polling-mode commands. Single-packet builders read fixed
 * offsets: the six-character device ID at bytes 3–8 and a payload from byte 11 onward.
 * Multi-packet transfers are rebuilt one device at a time in oLargePackets: a header packet gives
 * the final length, numbered chunks fill the buffer, and an end packet triggers a checksum test
 * and dispatch. Replies and caller messages go onto the synchronized oMessages queue, which the
 * constructor sets up before starting the MessageReader and MessageWriter threads. StartPolling
 * switches the device into command mode, sends one SetPollingMode call per enabled receive type,
 * and then enters data mode.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using AlvaTra;
using DalveRix;

public partial class HIDReceiver : IDisposable
{
    /// <summary>
    /// Raised through ReceiverResponse with a single answer character, decoded by
    /// BuildStdPollingMessage, BuildEnhStdPollingMessage (type 132 only) or a legacy buffer that
    /// does not start with byte 36.
    /// </summary>
    public event ResponseEventHandler OnReceiverResponse;

    /// <summary>
    /// The raise_ helpers take an explicit sender, while the public virtual dispatchers further
    /// down pass this; the packet builders in this class call the virtual dispatchers, not these
    /// helpers.
    /// </summary>
    protected void raise_OnReceiverResponse(object sender, HIDResponseEventArgs e)
    {
        // Copying the delegate into a local before the null test means that a handler removed on
        // another thread between the test and the call cannot cause a null invocation; every
        // raiser and dispatcher here follows the same pattern.
        ResponseEventHandler responseEventHandler = this.OnReceiverResponse;
        if (responseEventHandler != null)
        {
            responseEventHandler(sender, e);
        }
    }

    /// <summary>
    /// Raised through UserDataData once BuildUserDataMsg2 has rebuilt and checksummed a
    /// multi-packet transfer.
    /// </summary>
    public event UserDataEventHandler OnUserData;

    protected void raise_OnUserData(object sender, HIDResponseEventArgs e)
    {
        UserDataEventHandler userDataEventHandler = this.OnUserData;
        if (userDataEventHandler != null)
        {
            userDataEventHandler(sender, e);
        }
    }

    /// <summary>
    /// Only PresentationData raises this; none of the packet builders in this class call it.
    /// </summary>
    public event PresentationEventHandler OnPresentation;

    protected void raise_OnPresentation(object sender, HIDResponseEventArgs e)
    {
        PresentationEventHandler presentationEventHandler = this.OnPresentation;
        if (presentationEventHandler != null)
        {
            presentationEventHandler(sender, e);
        }
    }

    /// <summary>
    /// Raised through QuestionDataData from BuildQuestionDataMsg and from BuildLargePacketMsg when
    /// the message type is 128.
    /// </summary>
    public event QuestionEventHandler OnQuestion;

    protected void raise_OnQuestion(object sender, HIDResponseEventArgs e)
    {
        QuestionEventHandler questionEventHandler = this.OnQuestion;
        if (questionEventHandler != null)
        {
            questionEventHandler(sender, e);
        }
    }

    /// <summary>
    /// Raised through MultiDigitData from BuildMultiDigitMsg with 16 payload characters.
    /// </summary>
    public event MultiDigitEventHandler OnMultiDigitData;

    protected void raise_OnMultiDigitData(object sender, HIDResponseEventArgs e)
    {
        MultiDigitEventHandler multiDigitEventHandler = this.OnMultiDigitData;
        if (multiDigitEventHandler != null)
        {
            multiDigitEventHandler(sender, e);
        }
    }

    /// <summary>
    /// Raised through AlphaDataData from BuildAlphaDataMsg and from BuildLargePacketMsg when the
    /// message type is 134.
    /// </summary>
    public event AlphaDataEventHandler OnAlphaData;

    protected void raise_OnAlphaData(object sender, HIDResponseEventArgs e)
    {
        AlphaDataEventHandler alphaDataEventHandler = this.OnAlphaData;
        if (alphaDataEventHandler != null)
        {
            alphaDataEventHandler(sender, e);
        }
    }

    /// <summary>
    /// Raised from every enhanced polling packet, before any answer is reported for that same
    /// packet.
    /// </summary>
    public event IDDataEventHandler OnIDData;

    protected void raise_OnIDData(object sender, HIDResponseEventArgs e)
    {
        IDDataEventHandler idDataEventHandler = this.OnIDData;
        if (idDataEventHandler != null)
        {
            idDataEventHandler(sender, e);
        }
    }

    /// <summary>
    /// Raised for complete legacy buffers that start with byte 36 and for transfers rebuilt by
    /// BuildSingleDataMsg.
    /// </summary>
    public event SingleDigitTestDataEventHandler OnSingleDigitTestData;

    protected void raise_OnSingleDigitTestData(object sender, HIDResponseEventArgs e)
    {
        SingleDigitTestDataEventHandler singleDigitTestDataEventHandler = this.OnSingleDigitTestData;
        if (singleDigitTestDataEventHandler != null)
        {
            singleDigitTestDataEventHandler(sender, e);
        }
    }

    /// <summary>
    /// Raised through MultiDigitTestData only by BuildLargePacketMsg when the message type is 109.
    /// </summary>
    public event MultiDigitTestDataEventHandler OnMultiDigitTestData;

    protected void raise_OnMultiDigitTestData(object sender, HIDResponseEventArgs e)
    {
        MultiDigitTestDataEventHandler multiDigitTestDataEventHandler = this.OnMultiDigitTestData;
        if (multiDigitTestDataEventHandler != null)
        {
            multiDigitTestDataEventHandler(sender, e);
        }
    }

    /// <summary>
    /// Unlike the other events, this one passes an error string and a serial number with no sender
    /// object.
    /// </summary>
    public event HIDEventHandler OnHeartBeat;

    protected void raise_OnHeartBeat(string HIDError, string SerialNumber)
    {
        HIDEventHandler hidEventHandler = this.OnHeartBeat;
        if (hidEventHandler != null)
        {
            hidEventHandler(HIDError, SerialNumber);
        }
    }

    public event NXTTestMessageHandler OnNXTTestMessage;

    protected void raise_OnNXTTestMessage(object sender, NXTTestResponseEventArgs e)
    {
        NXTTestMessageHandler nxtTestMessageHandler = this.OnNXTTestMessage;
        if (nxtTestMessageHandler != null)
        {
            nxtTestMessageHandler(sender, e);
        }
    }

    public event NXTTestBlockHandler OnNXTTestBlock;

    protected void raise_OnNXTTestBlock(object sender, NXTTestResponseEventArgs e)
    {
        NXTTestBlockHandler nxtTestBlockHandler = this.OnNXTTestBlock;
        if (nxtTestBlockHandler != null)
        {
            nxtTestBlockHandler(sender, e);
        }
    }

    /// <summary>
    /// Raised both for single response packets and for transfers rebuilt by BuildNXTTestResponse.
    /// </summary>
    public event NXTTestResponseHandler OnNXTTestResponse;

    protected void raise_OnNXTTestResponse(object sender, NXTTestResponseEventArgs e)
    {
        NXTTestResponseHandler nxtTestResponseHandler = this.OnNXTTestResponse;
        if (nxtTestResponseHandler != null)
        {
            nxtTestResponseHandler(sender, e);
        }
    }

    /// <summary>
    /// Raised only after BuildNXTTestSend has received every chunk and the checksum in the end
    /// packet matches.
    /// </summary>
    public event NXTTestSendHandler OnNXTTestSend;

    protected void raise_OnNXTTestSend(object sender, NXTTestResponseEventArgs e)
    {
        NXTTestSendHandler nxtTestSendHandler = this.OnNXTTestSend;
        if (nxtTestSendHandler != null)
        {
            nxtTestSendHandler(sender, e);
        }
    }

    /// <summary>
    /// SentData, ReceivedData and GarbageData pass raw byte arrays; no builder in this class calls
    /// their dispatchers.
    /// </summary>
    public event SentDataHandler OnSentData;

    protected void raise_OnSentData(object sender, byte[] Data)
    {
        SentDataHandler sentDataHandler = this.OnSentData;
        if (sentDataHandler != null)
        {
            sentDataHandler(sender, Data);
        }
    }

    public event ReceivedDataHandler OnReceivedData;

    protected void raise_OnReceivedData(object sender, byte[] Data)
    {
        ReceivedDataHandler receivedDataHandler = this.OnReceivedData;
        if (receivedDataHandler != null)
        {
            receivedDataHandler(sender, Data);
        }
    }

    public event GarbageDataHandler OnGarbageData;

    protected void raise_OnGarbageData(object sender, byte[] Data)
    {
        GarbageDataHandler garbageDataHandler = this.OnGarbageData;
        if (garbageDataHandler != null)
        {
            garbageDataHandler(sender, Data);
        }
    }

    /// <summary>
    /// Takes native read and write handles and starts the two worker threads, so the object is live
    /// as soon as construction returns.
    /// </summary>
    public unsafe HIDReceiver(void* ReadHandle, void* WriteHandle)
    {
        // -1 marks the legacy reassembly buffer as not yet allocated; BuildLegacyPollingMessage
        // creates it on first use.
        IRBufferCount = -1;
        LocalHIDReadHandle = ReadHandle;
        LocalHIDWriteHandle = WriteHandle;
        serialNumber = "";
        Channel = "";
        Version = "";
        updatingFirmware = false;
        AllowDuplicates = false;
        bWaitingForAck = false;
        ZeroBased = false;
        done = false;
        // This changes the priority of the thread that runs the constructor, not of ReadThread or
        // WriteThread, which are created afterwards.
        Module1.SetThreadPriority(Module1.GetCurrentThread(), 256);
        oLargePackets = new SortedList<string, PacketData>();
        oLastLargeSend = new SortedList<string, DateTime>();
        // The threads are only created here; they are started further down, after oMessages
        // exists, because Build methods and AddMessage enqueue onto it.
        ReadThread = new Thread(new ThreadStart(MessageReader));
        WriteThread = new Thread(new ThreadStart(MessageWriter));
        // Callers, the reader thread and the writer thread all use the queue at once.
        oMessages = Queue.Synchronized(new Queue());
        bIsPolling = false;
        // As background threads, the reader and writer do not keep the process alive once its
        // foreground threads end.
        ReadThread.IsBackground = true;
        ReadThread.Start();
        WriteThread.IsBackground = true;
        WriteThread.Start();
        // 0.0 means the firmware version has not yet been parsed; StartPolling fills it in from
        // Version on first use.
        RIVersion = 0.0;
    }

    /// <summary>
    /// With IsNull true, only IRBufferCount is set: no threads, no queue and no packet tables. With
    /// false, oLargePackets is created, but oLastLargeSend, oMessages and the threads are not.
    /// </summary>
    public unsafe HIDReceiver([MarshalAs(UnmanagedType.U1)] bool IsNull)
    {
        IRBufferCount = -1;
        if (!IsNull)
        {
            Module1.SetThreadPriority(Module1.GetCurrentThread(), 256);
            oLargePackets = new SortedList<string, PacketData>();
            Locked = false;
        }
    }

    private void Destroy()
    {
        Close();
    }

    /// <summary>
    /// Collects legacy data across calls in a 512-byte buffer. The last two bytes of each chunk are
    /// not copied, and a message is raised only once enough bytes have built up.
    /// </summary>
    public unsafe void BuildLegacyPollingMessage(byte* data, int length)
    {
        if (IRBufferCount == -1)
        {
            IRBuffer = new byte[512];
            IRBufferCount = 0;
        }
        // A chunk shorter than two bytes, or one that would overflow the buffer, throws away
        // everything collected so far. Example: with 500 bytes held, a 16-byte chunk (14 payload
        // bytes) does not fit in the 12 that remain.
        if (length < 2 || length - 2 > IRBuffer.Length - IRBufferCount)
        {
            IRBufferCount = 0;
            return;
        }
        int i = 0;
        while (i < length - 2)
        {
            IRBuffer[IRBufferCount + i] = data[i];
            // A byte 33 anywhere in the payload abandons the whole message and resets the count,
            // even though part of the chunk has already been copied.
            if (IRBuffer[IRBufferCount + i] == 33)
            {
                IRBufferCount = 0;
                return;
            }
            i++;
        }
        IRBufferCount += length - 2;
        int lastIndex = IRBufferCount - 1;
        // One trailing byte 32 is dropped from the count, so it does not end up in the answers
        // string.
        if (lastIndex >= 0 && IRBuffer[lastIndex] == 32)
        {
            IRBufferCount = lastIndex;
        }
        // A buffer that does not start with byte 36 is read as a single answer: six ID characters
        // and one response character, and the buffer is then cleared.
        if (IRBuffer[0] != 36)
        {
            string deviceID = Encoding.ASCII.GetString(IRBuffer, 0, 6);
            string responseData = Encoding.ASCII.GetString(IRBuffer, 6, 1);
            HIDResponseEventArgs e = new HIDResponseEventArgs(serialNumber, deviceID, responseData);
            ReceiverResponse(e);
            IRBufferCount = 0;
        }
        else
        {
            // Layout after byte 36: ID at 1–6, channel at 7–9, a three-digit count at 10–12,
            // answers from 13. The count test runs second, so the parse only happens once 13 bytes
            // exist. Example: count 25 gives (24/10)*11+24 = 46 bytes needed. A count that is not
            // numeric makes Convert.ToInt32 throw.
            if (IRBufferCount >= 13 && IRBufferCount >= (Convert.ToInt32(Encoding.ASCII.GetString(IRBuffer, 10, 3)) - 1) / 10 * 11 + 24)
            {
                string channel = Encoding.ASCII.GetString(IRBuffer, 7, 3);
                string deviceID = Encoding.ASCII.GetString(IRBuffer, 1, 6);
                // Everything after the header up to the current count becomes the answers text;
                // until the length test passes, the bytes stay buffered for the next call.
                string answers = Encoding.ASCII.GetString(IRBuffer, 13, IRBufferCount - 13);
                HIDResponseEventArgs e = new HIDResponseEventArgs(serialNumber, deviceID, channel, answers, 0);
                SingleDigitTestData(e);
                IRBufferCount = 0;
            }
        }
    }

    /// <summary>
    /// Standard polling packet: device ID at bytes 3–8 and one response character at byte 9. The
    /// scratch array is reused for the response byte.
    /// </summary>
    public unsafe void BuildStdPollingMessage(byte* data)
    {
        byte[] bytes = new byte[6];
        int i = 0;
        byte* ptr = data + 3;
        do
        {
            bytes[i] = ptr[i];
            i++;
        }
        while (i < 6);
        string deviceID = Encoding.ASCII.GetString(bytes, 0, 6);
        bytes[0] = data[9];
        string responseData = Encoding.ASCII.GetString(bytes, 0, 1);
        HIDResponseEventArgs e = new HIDResponseEventArgs(serialNumber, deviceID, responseData);
        ReceiverResponse(e);
    }

    /// <summary>
    /// Always raises an ID-data event with 15 bytes from offset 11; only message type 132 also
    /// carries an answer byte at offset 26, which is raised as a receiver response.
    /// </summary>
    public unsafe void BuildEnhStdPollingMessage(int messageType, byte* data)
    {
        byte[] bytes = new byte[15];
        int i = 0;
        byte* ptr = data + 3;
        do
        {
            bytes[i] = ptr[i];
            i++;
        }
        while (i < 6);
        string deviceID = Encoding.ASCII.GetString(bytes, 0, 6);
        int j = 0;
        do
        {
            bytes[j] = data[11 + j];
            j++;
        }
        while (j < 15);
        string idData = Encoding.ASCII.GetString(bytes, 0, 15);
        HIDResponseEventArgs idDataArgs = new HIDResponseEventArgs(serialNumber, deviceID, idData);
        IDDataData(idDataArgs);
        if (messageType != 132)
        {
            return;
        }
        bytes[0] = data[26];
        string responseData = Encoding.ASCII.GetString(bytes, 0, 1);
        HIDResponseEventArgs responseArgs = new HIDResponseEventArgs(serialNumber, deviceID, responseData);
        ReceiverResponse(responseArgs);
    }

    /// <summary>
    /// Copies 32 bytes from offset 3 into UserArea without raising an event.
    /// </summary>
    public unsafe void BuildUserAreaMessage(byte* data)
    {
        int i = 0;
        byte[] bytes = new byte[32];
        byte* ptr = data + 3;
        do
        {
            bytes[i] = ptr[i];
            i++;
        }
        while (i < 32);
        UserArea = new ASCIIEncoding().GetString(bytes, 0, 32);
    }

    /// <summary>
    /// Joins the two version characters at bytes 3 and 4 with a '.', for example '2' and '9' giving
    /// "2.9". StartPolling later parses this into RIVersion.
    /// </summary>
    public unsafe void BuildVersionMessage(byte* data)
    {
        byte[] bytes = new byte[3];
        bytes[0] = data[3];
        bytes[1] = 46;
        bytes[2] = data[4];
        Version = new ASCIIEncoding().GetString(bytes, 0, 3);
    }

    public unsafe void BuildHIDVersionMessage(byte* data)
    {
    }

    /// <summary>
    /// Copies 16 payload bytes from offset 11 and works out a question number from the six ASCII
    /// digits at bytes 13–18.
    /// </summary>
    public unsafe void BuildNXTTestMessage(byte* data)
    {
        byte[] bytes = new byte[16];
        int i = 0;
        byte* ptr = data + 3;
        do
        {
            bytes[i] = ptr[i];
            i++;
        }
        while (i < 6);
        string deviceID = Encoding.ASCII.GetString(bytes, 0, 6);
        int j = 0;
        do
        {
            bytes[j] = data[11 + j];
            j++;
        }
        while (j < 16);
        // Each of the six positions holds an ASCII digit, so removing the digit offset 48 from
        // every place value takes away 48 × 111111 = 5333328. Example: "000123" gives 123.
        // Out-of-range results from non-digit bytes are set to 0.
        int questionNumber = data[18] + ((((data[13] * 10 + data[14]) * 10 + data[15]) * 10 + data[16]) * 10 + data[17]) * 10 - 5333328;
        if (questionNumber < 0)
        {
            questionNumber = 0;
        }
        else if (questionNumber > 999999)
        {
            questionNumber = 0;
        }
        // Byte 9 is passed through unchanged next to the payload and question number.
        NXTTestResponseEventArgs e = new NXTTestResponseEventArgs(serialNumber, deviceID, bytes, data[9], questionNumber);
        NXTTestMessage(e);
    }

    /// <summary>
    /// Same layout as the test message; the first payload byte (offset 11) is also passed on its
    /// own.
    /// </summary>
    public unsafe void BuildNXTTestBlock(byte* data)
    {
        byte[] bytes = new byte[16];
        int i = 0;
        byte* ptr = data + 3;
        do
        {
            bytes[i] = ptr[i];
            i++;
        }
        while (i < 6);
        string deviceID = Encoding.ASCII.GetString(bytes, 0, 6);
        int j = 0;
        do
        {
            bytes[j] = data[11 + j];
            j++;
        }
        while (j < 16);
        NXTTestResponseEventArgs e = new NXTTestResponseEventArgs(serialNumber, deviceID, bytes, data[11]);
        NXTTestBlock(e);
    }

    /// <summary>
    /// Rebuilds a multi-packet transfer for one device. Packet numbers are 16-bit big-endian: 0 is
    /// the header, 65535 the end, and anything else a 16-byte data chunk. Each end packet is
    /// answered with a 36-byte acknowledgement on oMessages.
    /// </summary>
    public unsafe void BuildNXTTestSend(byte* data)
    {
        PacketData packetData = null;
        byte[] bytes = new byte[24];
        int i = 0;
        byte* ptr = data + 3;
        do
        {
            bytes[i] = ptr[i];
            i++;
        }
        while (i < 6);
        string deviceID = Encoding.ASCII.GetString(bytes, 0, 6);
        int packetNumber = data[9] * 256 + data[10];
        // oLastLargeSend holds devices whose last transfer succeeded. An end packet that arrives
        // with no transfer in progress for such a device gets the positive acknowledgement again,
        // with no event raised. Any other packet that begins a new entry clears that record.
        if (!oLargePackets.ContainsKey(deviceID))
        {
            if (packetNumber == 65535)
            {
                if (oLastLargeSend.ContainsKey(deviceID))
                {
                    // Reply layout: byte 2, byte 84, the six ID characters, byte 118, a status
                    // byte (1 = accepted, 0 = rejected), 25 zero bytes and a closing byte 3.
                    byte[] reply = new byte[36];
                    reply[0] = 2;
                    reply[1] = 84;
                    int j = 0;
                    do
                    {
                        reply[j + 2] = (byte)deviceID[j];
                        j++;
                    }
                    while (j < 6);
                    reply[8] = 118;
                    reply[9] = 1;
                    int k = 0;
                    do
                    {
                        reply[k + 10] = 0;
                        k++;
                    }
                    while (k < 25);
                    reply[35] = 3;
                    oMessages.Enqueue(reply);
                    return;
                }
            }
            else if (oLastLargeSend.ContainsKey(deviceID))
            {
                oLastLargeSend.Remove(deviceID);
            }
            // A fresh entry starts with PacketCount -1, so chunks that arrive before a header are
            // ignored and an end packet is rejected.
            packetData = new PacketData();
            packetData.Buffer = new byte[2048];
            packetData.Length = 0;
            packetData.FinalLength = 0;
            packetData.PacketCount = -1;
            oLargePackets.Add(deviceID, packetData);
        }
        else
        {
            oLargePackets.TryGetValue(deviceID, out packetData);
        }
        // The header resets the transfer: bytes 11–14 are four hex digits giving the final length,
        // and bytes 15–20 are kept as Code.
        if (packetNumber == 0)
        {
            packetData.Length = 0;
            int l = 6;
            do
            {
                bytes[l] = data[3 + l];
                l++;
            }
            while (l < 20);
            packetData.PacketCount = 0;
            // Converts ASCII hex digits in place: bytes 48–58 lose 48 and bytes 65–70 lose 55;
            // anything else becomes 0. Example: "01A0" becomes 0,1,10,0, which gives 416.
            int m = 8;
            do
            {
                byte b = bytes[m];
                if (b > 47 && b < 59)
                {
                    bytes[m] = (byte)(b - 48);
                }
                else if (b > 64 && b < 71)
                {
                    bytes[m] = (byte)(b - 55);
                }
                else
                {
                    bytes[m] = 0;
                }
                m++;
            }
            while (m < 12);
            packetData.FinalLength = ((bytes[8] * 16 + bytes[9]) * 16 + bytes[10]) * 16 + bytes[11];
            packetData.Code = Encoding.ASCII.GetString(bytes, 12, 6);
            // The buffer gets 16 spare bytes because chunks are always copied whole. Example: a
            // final length of 40 takes chunks at 0, 16 and 32, writing up to byte 47, which fits
            // in 56.
            packetData.Buffer = new byte[packetData.FinalLength + 16];
        }
        else if (packetNumber == 65535)
        {
            int checksum = 0;
            // Too few bytes received marks the transfer as failed before the checksum is even
            // computed.
            if (packetData.Length < packetData.FinalLength)
            {
                packetData.PacketCount = -1;
            }
            int packetCount = packetData.PacketCount;
            bool checksumMatches;
            if (packetCount == -1)
            {
                checksum = 0;
                checksumMatches = false;
            }
            else
            {
                // The checksum is the sum of the first FinalLength bytes modulo 256, compared with
                // byte 14 of the end packet. Padding past the final length is not counted.
                int m = 0;
                int finalLength = packetData.FinalLength;
                if (0 < finalLength)
                {
                    byte[] buffer = packetData.Buffer;
                    do
                    {
                        checksum = buffer[m] + checksum;
                        m++;
                    }
                    while (m < finalLength);
                }
                checksum %= 256;
                checksumMatches = (checksum == data[14]);
            }
            if (checksumMatches && packetCount != -1)
            {
                for (int n = 0; n < 24; n++)
                {
                    bytes[n] = data[n];
                }
                // On success, handlers get the whole buffer, including padding, plus FinalLength
                // so that they can trim it.
                NXTTestResponseEventArgs e = new NXTTestResponseEventArgs(serialNumber, deviceID, packetData.Buffer, 1, packetData.FinalLength);
                NXTTestSend(e);
                byte[] reply = new byte[36];
                reply[0] = 2;
                reply[1] = 84;
                int j = 0;
                do
                {
                    reply[j + 2] = (byte)deviceID[j];
                    j++;
                }
                while (j < 6);
                reply[8] = 118;
                reply[9] = 1;
                int k = 0;
                do
                {
                    reply[k + 10] = 0;
                    k++;
                }
                while (k < 25);
                reply[35] = 3;
                oMessages.Enqueue(reply);
                // Recording the success lets a repeated end packet be answered again. Add throws
                // if the device is already recorded.
                oLastLargeSend.Add(deviceID, DateTime.Now);
            }
            else
            {
                // Rejection reply: byte 10 carries the computed checksum, or 255 when it is 6 or
                // less, and bytes 11–12 carry PacketCount. Example: a count of 3 gives 128, 3. A
                // count of -1 gives 128, 255, since -1/256 truncates to 0.
                byte[] reply = new byte[36];
                reply[0] = 2;
                reply[1] = 84;
                int j = 0;
                do
                {
                    reply[j + 2] = (byte)deviceID[j];
                    j++;
                }
                while (j < 6);
                reply[8] = 118;
                reply[9] = 0;
                int k = 0;
                do
                {
                    reply[k + 10] = 0;
                    k++;
                }
                while (k < 25);
                if (checksum > 6)
                {
                    reply[10] = (byte)checksum;
                }
                else
                {
                    reply[10] = byte.MaxValue;
                }
                reply[11] = (byte)(packetData.PacketCount / 256 + 128);
                reply[12] = (byte)(packetData.PacketCount % 256);
                reply[35] = 3;
                oMessages.Enqueue(reply);
            }
            // The entry is dropped after any end packet, so the next transfer must start with a
            // new header.
            oLargePackets.Remove(deviceID);
        }
        else if (packetData.Length <= packetData.FinalLength)
        {
            int packetCount = packetData.PacketCount;
            if (packetCount > -1)
            {
                if (packetCount == packetNumber - 1)
                {
                    packetData.PacketCount = packetNumber;
                    int j = 0;
                    int offset = packetNumber * 16 - 16;
                    do
                    {
                        packetData.Buffer[offset + j] = data[11 + j];
                        j++;
                    }
                    while (j < 16);
                    packetData.Length += 16;
                }
                else if (packetCount < packetNumber)
                {
                    packetData.PacketCount = -1;
                }
            }
        }
    }

    /// <summary>
    /// Handles NXT test responses. Unless byte 9 is 0 or byte 10 is 255, the packet is a single
    /// response raised at once. Otherwise it is part of a transfer numbered as byte9*100+byte10.
    /// </summary>
    public unsafe void BuildNXTTestResponse(byte* data)
    {
        PacketData packetData = null;
        int packetNumber = data[9] * 100 + data[10];
        byte[] bytes = new byte[16];
        int i = 0;
        byte* ptr = data + 3;
        do
        {
            bytes[i] = ptr[i];
            i++;
        }
        while (i < 6);
        string deviceID = Encoding.ASCII.GetString(bytes, 0, 6);
        if (data[9] != 0 && data[10] != 255)
        {
            for (int j = 0; j < 16; j++)
            {
                bytes[j] = data[11 + j];
            }
            // Bytes 9 and 10 are passed through as two separate values for a single response.
            NXTTestResponseEventArgs e = new NXTTestResponseEventArgs(serialNumber, deviceID, bytes, data[9], data[10]);
            NXTTestResponse(e);
            return;
        }
        // Shares oLargePackets with the other multi-packet builders, so only one transfer per
        // device ID can be in progress across all of them.
        if (!oLargePackets.ContainsKey(deviceID))
        {
            packetData = new PacketData();
            packetData.Buffer = new byte[2048];
            packetData.Length = 0;
            packetData.FinalLength = 0;
            packetData.Location = 0;
            packetData.PacketCount = -1;
            oLargePackets.Add(deviceID, packetData);
        }
        else
        {
            oLargePackets.TryGetValue(deviceID, out packetData);
        }
        // The header gives the final length as four ASCII decimal digits at bytes 11–14
        // (Convert.ToInt32 throws on anything else) and a location byte at offset 15. A negative
        // length marks the transfer as failed.
        if (packetNumber == 0)
        {
            packetData.Length = 0;
            int k = 6;
            do
            {
                bytes[k] = data[3 + k];
                k++;
            }
            while (k < 16);
            packetData.PacketCount = 0;
            string value = Encoding.ASCII.GetString(bytes, 8, 4);
            packetData.FinalLength = Convert.ToInt32(value);
            if (packetData.FinalLength < 0)
            {
                packetData.FinalLength = 0;
                packetData.PacketCount = -1;
            }
            packetData.Location = bytes[12];
            packetData.Buffer = new byte[packetData.FinalLength + 16];
            return;
        }
        // 25755 is 255*100+255, the value given when bytes 9 and 10 are both 255; it is the end
        // marker.
        if (packetNumber != 25755)
        {
            // Here a chunk that comes once the length has been passed fails the transfer, rather
            // than being ignored as in BuildNXTTestSend.
            if (packetData.Length > packetData.FinalLength)
            {
                packetData.PacketCount = -1;
                return;
            }
            int packetCount = packetData.PacketCount;
            if (packetCount <= -1)
            {
                return;
            }
            // A gap fails the transfer, while a repeated earlier chunk falls through and is
            // ignored. The next in-order chunk is written at (n-1)*16.
            if (packetCount != packetNumber - 1)
            {
                if (packetCount < packetNumber)
                {
                    packetData.PacketCount = -1;
                    return;
                }
            }
            else
            {
                packetData.PacketCount = packetNumber;
                int l = 0;
                int offset = packetNumber * 16 - 16;
                do
                {
                    packetData.Buffer[offset + l] = data[11 + l];
                    l++;
                }
                while (l < 16);
                packetData.Length += 16;
                return;
            }
        }
        else
        {
            // No checksum is tested here: a complete transfer is raised with the fixed value 246
            // and the stored location byte. An incomplete one stays in the table with PacketCount
            // -1 until a new header resets it.
            if (packetData.Length < packetData.FinalLength)
            {
                packetData.PacketCount = -1;
            }
            if (packetData.PacketCount != -1)
            {
                for (int m = 0; m < 16; m++)
                {
                    bytes[m] = data[m];
                }
                NXTTestResponseEventArgs e = new NXTTestResponseEventArgs(serialNumber, deviceID, packetData.Buffer, 246, packetData.Location);
                NXTTestResponse(e);
                oLargePackets.Remove(deviceID);
            }
        }
    }

    /// <summary>
    /// Copies three bytes from offset 3 into Channel without raising an event.
    /// </summary>
    public unsafe void BuildChannelMessage(byte* data)
    {
        byte[] bytes = new byte[3];
        bytes[0] = data[3];
        bytes[1] = data[4];
        bytes[2] = data[5];
        Channel = new ASCIIEncoding().GetString(bytes, 0, 3);
    }

    /// <summary>
    /// Decodes 16 display characters from offset 11. A few byte values map to accented or special
    /// characters, and every other byte, 132 included, becomes the char with the same code.
    /// </summary>
    public unsafe void BuildAlphaDataMsg(byte* data)
    {
        byte[] bytes = new byte[16];
        int i = 0;
        byte* ptr = data + 3;
        do
        {
            bytes[i] = ptr[i];
            i++;
        }
        while (i < 6);
        string deviceID = Encoding.ASCII.GetString(bytes, 0, 6);
        char[] chars = new char[16];
        int j = 0;
        do
        {
            byte b = data[11 + j];
            switch (b)
            {
                case 125:
                    chars[j] = 'e';
                    break;
                case 126:
                    chars[j] = '√';
                    break;
                case 127:
                    chars[j] = 'á';
                    break;
                case 128:
                    chars[j] = 'é';
                    break;
                case 129:
                    chars[j] = 'í';
                    break;
                case 130:
                    chars[j] = 'ó';
                    break;
                case 131:
                    chars[j] = 'ú';
                    break;
                case 133:
                    chars[j] = '°';
                    break;
                case 134:
                    chars[j] = '€';
                    break;
                default:
                    chars[j] = (char)b;
                    break;
            }
            j++;
        }
        while (j < 16);
        string alphaData = new string(chars, 0, 16);
        HIDResponseEventArgs e = new HIDResponseEventArgs(serialNumber, deviceID, alphaData);
        AlphaDataData(e);
    }

    /// <summary>
    /// Device ID at bytes 3–8 and 16 ASCII answer characters from offset 11.
    /// </summary>
    public unsafe void BuildMultiDigitMsg(byte* data)
    {
        byte[] bytes = new byte[16];
        int i = 0;
        byte* ptr = data + 3;
        do
        {
            bytes[i] = ptr[i];
            i++;
        }
        while (i < 6);
        string deviceID = Encoding.ASCII.GetString(bytes, 0, 6);
        int j = 0;
        do
        {
            bytes[j] = data[11 + j];
            j++;
        }
        while (j < 16);
        string responseData = Encoding.ASCII.GetString(bytes, 0, 16);
        HIDResponseEventArgs e = new HIDResponseEventArgs(serialNumber, deviceID, responseData);
        MultiDigitData(e);
    }

    /// <summary>
    /// Same fixed layout as BuildMultiDigitMsg, but raised as question data.
    /// </summary>
    public unsafe void BuildQuestionDataMsg(byte* data)
    {
        byte[] bytes = new byte[16];
        int i = 0;
        byte* ptr = data + 3;
        do
        {
            bytes[i] = ptr[i];
            i++;
        }
        while (i < 6);
        string deviceID = Encoding.ASCII.GetString(bytes, 0, 6);
        int j = 0;
        do
        {
            bytes[j] = data[11 + j];
            j++;
        }
        while (j < 16);
        string questionData = Encoding.ASCII.GetString(bytes, 0, 16);
        HIDResponseEventArgs e = new HIDResponseEventArgs(serialNumber, deviceID, questionData);
        QuestionDataData(e);
    }

    /// <summary>
    /// Rebuilds a user-data transfer numbered as byte9*100+byte10. Unlike the NXT builders, chunks
    /// are appended at the current length whatever their number, so order errors only flag the
    /// transfer and do not move data.
    /// </summary>
    public unsafe void BuildUserDataMsg2(byte* data, int length, int type)
    {
        PacketData packetData = null;
        int packetNumber = data[9] * 100 + data[10];
        byte[] bytes = new byte[16];
        int i = 0;
        do
        {
            bytes[i] = data[3 + i];
            i++;
        }
        while (i < 6);
        string deviceID = Encoding.ASCII.GetString(bytes, 0, 6);
        if (!oLargePackets.ContainsKey(deviceID))
        {
            packetData = new PacketData();
            packetData.Buffer = new byte[2048];
            packetData.Length = 0;
            packetData.FinalLength = 0;
            oLargePackets.Add(deviceID, packetData);
        }
        else
        {
            oLargePackets.TryGetValue(deviceID, out packetData);
        }
        // The header gives the final length as four decimal digits at bytes 11–14. PacketCount 0
        // means chunk 1 is expected next.
        if (packetNumber == 0)
        {
            packetData.Length = 0;
            int j = 6;
            do
            {
                bytes[j] = data[3 + j];
                j++;
            }
            while (j < 16);
            packetData.PacketCount = 0;
            string value = Encoding.ASCII.GetString(bytes, 8, 4);
            packetData.FinalLength = Convert.ToInt32(value);
            if (packetData.FinalLength < 0)
            {
                packetData.FinalLength = 0;
                packetData.PacketCount = -1;
            }
            packetData.Buffer = new byte[packetData.FinalLength + 16];
            return;
        }
        if (packetNumber != 25755)
        {
            // Once the length has reached the final length, any further chunk fails the transfer.
            // Example: a final length of 40 takes three chunks (Length 48), and a fourth sets -1.
            if (packetData.Length >= packetData.FinalLength)
            {
                packetData.PacketCount = -1;
                return;
            }
            int j = 0;
            do
            {
                packetData.Buffer[packetData.Length + j] = data[11 + j];
                j++;
            }
            while (j < 16);
            // A gap fails the transfer; a repeated number leaves the count alone, but its bytes
            // have already been appended.
            int packetCount = packetData.PacketCount;
            if (packetCount > -1)
            {
                if (packetCount == packetNumber - 1)
                {
                    packetData.PacketCount = packetNumber;
                }
                else if (packetCount < packetNumber)
                {
                    packetData.PacketCount = -1;
                }
            }
            packetData.Length += 16;
            return;
        }
        else
        {
            int checksum = 0;
            if (packetData.Length < packetData.FinalLength)
            {
                packetData.PacketCount = -1;
            }
            int packetCount = packetData.PacketCount;
            if (packetCount != -1)
            {
                // The checksum adds all Length bytes, including the padding of the last chunk.
                // Example: with a final length of 40 and a Length of 48, bytes 40–47 count too.
                int bufferLength = packetData.Length;
                byte[] buffer = packetData.Buffer;
                for (int k = 0; k < bufferLength; k++)
                {
                    checksum = buffer[k] + checksum;
                }
                checksum %= 256;
            }
            if (checksum == data[14] && packetCount != -1)
            {
                // Splits the first FinalLength bytes on tab (byte 9) and keeps the first field,
                // the second field and the text after the last tab, then rejoins them with tabs.
                // Example: "A\tB\tC\tD" gives "A\tB\tD"; text with no tab gives "\t\t" followed by
                // the whole text.
                int fieldIndex = 0;
                int fieldStart = 0;
                string firstField = "";
                string secondField = firstField;
                string lastField = firstField;
                int j = 0;
                if (0 < packetData.FinalLength)
                {
                    do
                    {
                        byte[] buffer = packetData.Buffer;
                        if (buffer[j] == 9)
                        {
                            if (fieldIndex == 0)
                            {
                                firstField = Encoding.ASCII.GetString(buffer, fieldStart, j - fieldStart);
                            }
                            else if (fieldIndex == 1)
                            {
                                secondField = Encoding.ASCII.GetString(buffer, fieldStart, j - fieldStart);
                            }
                            else if (fieldIndex == 2)
                            {
                                Encoding.ASCII.GetString(buffer, fieldStart, j - fieldStart);
                            }
                            fieldStart = j + 1;
                            fieldIndex++;
                        }
                        j++;
                    }
                    while (j < packetData.FinalLength);
                }
                lastField = Encoding.ASCII.GetString(packetData.Buffer, fieldStart, j - fieldStart);
                HIDResponseEventArgs e = new HIDResponseEventArgs(serialNumber, deviceID, firstField + "\t" + secondField + "\t" + lastField);
                UserDataData(e);
            }
            // The entry is removed whether or not the checksum matched, so a failed transfer is
            // dropped without any event.
            oLargePackets.Remove(deviceID);
            return;
        }
    }

    /// <summary>
    /// Same reassembly as BuildUserDataMsg2, but the header also keeps an eight-character Code from
    /// bytes 15–22. The result is raised as single-digit test data.
    /// </summary>
    public unsafe void BuildSingleDataMsg(byte* data, int length, int type)
    {
        PacketData packetData = null;
        int packetNumber = data[9] * 100 + data[10];
        byte[] bytes = new byte[24];
        int i = 0;
        do
        {
            bytes[i] = data[3 + i];
            i++;
        }
        while (i < 6);
        string deviceID = Encoding.ASCII.GetString(bytes, 0, 6);
        if (!oLargePackets.ContainsKey(deviceID))
        {
            packetData = new PacketData();
            packetData.Buffer = new byte[2048];
            packetData.Length = 0;
            packetData.FinalLength = 0;
            oLargePackets.Add(deviceID, packetData);
        }
        else
        {
            oLargePackets.TryGetValue(deviceID, out packetData);
        }
        if (packetNumber == 0)
        {
            packetData.Length = 0;
            int j = 6;
            do
            {
                bytes[j] = data[3 + j];
                j++;
            }
            while (j < 20);
            packetData.PacketCount = 0;
            string value = Encoding.ASCII.GetString(bytes, 8, 4);
            packetData.FinalLength = Convert.ToInt32(value);
            if (packetData.FinalLength < 0)
            {
                packetData.FinalLength = 0;
                packetData.PacketCount = -1;
            }
            packetData.Code = Encoding.ASCII.GetString(bytes, 12, 8);
            packetData.Buffer = new byte[packetData.FinalLength + 16];
            return;
        }
        if (packetNumber != 25755)
        {
            if (packetData.Length >= packetData.FinalLength)
            {
                packetData.PacketCount = -1;
                return;
            }
            // Chunks are appended at the current length. Any number other than the next one, a
            // repeat included, fails the transfer.
            int j = 0;
            do
            {
                packetData.Buffer[packetData.Length + j] = data[11 + j];
                j++;
            }
            while (j < 16);
            int packetCount = packetData.PacketCount;
            if (packetCount > -1)
            {
                if (packetCount == packetNumber - 1)
                {
                    packetData.PacketCount = packetNumber;
                }
                else
                {
                    packetData.PacketCount = -1;
                }
            }
            packetData.Length += 16;
            return;
        }
        else
        {
            // No completeness test here: only the PacketCount flag and the checksum over all
            // Length bytes decide success. The text is always read for FinalLength bytes.
            int checksum = 0;
            int packetCount = packetData.PacketCount;
            if (packetCount != -1)
            {
                int bufferLength = packetData.Length;
                byte[] buffer = packetData.Buffer;
                for (int k = 0; k < bufferLength; k++)
                {
                    checksum = buffer[k] + checksum;
                }
                checksum %= 256;
            }
            if (checksum == data[14] && packetCount != -1)
            {
                string responseData = Encoding.ASCII.GetString(packetData.Buffer, 0, packetData.FinalLength);
                HIDResponseEventArgs e = new HIDResponseEventArgs(serialNumber, deviceID, responseData, packetData.Code, 0);
                SingleDigitTestData(e);
            }
            oLargePackets.Remove(deviceID);
            return;
        }
    }

    /// <summary>
    /// Rebuilds a numbered transfer with an eight-character Code. It always raises an event when
    /// the end packet arrives, and flags the result with 0 for success or 1 for an incomplete or
    /// checksum failure.
    /// </summary>
    public unsafe void BuildLargePacketMsg(int messageType, byte* data, int length, int type)
    {
        PacketData packetData = null;
        int packetNumber = data[9] * 100 + data[10];
        byte[] bytes = new byte[24];
        int i = 0;
        do
        {
            bytes[i] = data[3 + i];
            i++;
        }
        while (i < 6);
        string deviceID = Encoding.ASCII.GetString(bytes, 0, 6);
        if (!oLargePackets.ContainsKey(deviceID))
        {
            packetData = new PacketData();
            packetData.Buffer = new byte[2048];
            packetData.Length = 0;
            packetData.FinalLength = 0;
            oLargePackets.Add(deviceID, packetData);
        }
        else
        {
            oLargePackets.TryGetValue(deviceID, out packetData);
        }
        if (packetNumber == 0)
        {
            packetData.Length = 0;
            int j = 6;
            do
            {
                bytes[j] = data[3 + j];
                j++;
            }
            while (j < 20);
            packetData.PacketCount = 0;
            string value = Encoding.ASCII.GetString(bytes, 8, 4);
            packetData.FinalLength = Convert.ToInt32(value);
            if (packetData.FinalLength < 0)
            {
                packetData.FinalLength = 0;
                packetData.PacketCount = -1;
            }
            packetData.Code = Encoding.ASCII.GetString(bytes, 12, 8);
            packetData.Buffer = new byte[packetData.FinalLength + 16];
            return;
        }
        if (packetNumber != 25755)
        {
            // Chunks are placed by number at (n-1)*16 and only in order. A gap, or a chunk
            // arriving after the final length has been passed, fails the transfer; a repeat is
            // ignored.
            if (packetData.Length <= packetData.FinalLength)
            {
                int packetCount = packetData.PacketCount;
                if (packetCount > -1)
                {
                    if (packetCount != packetNumber - 1)
                    {
                        if (packetCount < packetNumber)
                        {
                            packetData.PacketCount = -1;
                            return;
                        }
                    }
                    else
                    {
                        packetData.PacketCount = packetNumber;
                        int j = 0;
                        int offset = packetNumber * 16 - 16;
                        do
                        {
                            packetData.Buffer[offset + j] = data[11 + j];
                            j++;
                        }
                        while (j < 16);
                        packetData.Length += 16;
                        return;
                    }
                }
            }
            else
            {
                packetData.PacketCount = -1;
            }
            return;
        }
        // Success needs both a full length and a checksum over FinalLength bytes that matches byte
        // 14 of the end packet.
        int checksum = 0;
        if (packetData.Length < packetData.FinalLength)
        {
            packetData.PacketCount = -1;
        }
        if (packetData.PacketCount != -1)
        {
            int finalLength = packetData.FinalLength;
            byte[] buffer = packetData.Buffer;
            for (int k = 0; k < finalLength; k++)
            {
                checksum = buffer[k] + checksum;
            }
            checksum %= 256;
        }
        for (int k = 0; k < 24; k++)
        {
            bytes[k] = data[k];
        }
        string responseText = Encoding.ASCII.GetString(packetData.Buffer, 0, packetData.FinalLength);
        HIDResponseEventArgs responseData;
        if (checksum == data[14] && packetData.PacketCount != -1)
        {
            responseData = new HIDResponseEventArgs(serialNumber, deviceID, responseText, packetData.Code, 0);
        }
        else
        {
            responseData = new HIDResponseEventArgs(serialNumber, deviceID, responseText, packetData.Code, 1);
        }
        // 109 goes to multi-digit test data, 128 to question data and 134 to alpha data. Any other
        // type raises nothing, but the entry is still removed.
        if (messageType != 109)
        {
            switch (messageType)
            {
                case 128:
                    QuestionDataData(responseData);
                    break;
                default:
                    if (messageType == 134)
                    {
                        AlphaDataData(responseData);
                    }
                    break;
            }
        }
        else
        {
            MultiDigitTestData(responseData);
        }
        oLargePackets.Remove(deviceID);
    }

    /// <summary>
    /// Sets the device's receive modes and returns what EnterDataMode returns. Legacy devices only
    /// get the bIsPolling flag set and always report true.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    public bool StartPolling()
    {
        if (Legacy)
        {
            bIsPolling = true;
            return true;
        }
        // Polling is stopped and command mode entered before any mode command is sent; each
        // SetPollingMode call relies on that.
        EndPolling();
        EnterCommandMode();
        // Version is parsed only while RIVersion is still 0.0. An empty or non-numeric Version is
        // caught and leaves 0.0, so the next call tries again.
        if (RIVersion == 0.0)
        {
            try
            {
                RIVersion = Convert.ToDouble(Version);
            }
            catch (FormatException)
            {
            }
        }
        int advReceiveMode = AdvReceiveMode;
        // Firmware above 2.8 with AdvReceiveMode set takes one mode byte instead of the
        // ReceiveMode bit flags. Example: a Version of "2.9" and an AdvReceiveMode of 109 select
        // multi-answer mode.
        if (RIVersion > 2.8 && advReceiveMode > 0)
        {
            SetPollingMode((byte)advReceiveMode, true);
            _InMultiAnswerMode = advReceiveMode == 109;
            // ZeroBased and AllowDuplicates are sent as their own settings only on this path.
            SetPollingMode(145, ZeroBased);
            SetPollingMode(146, AllowDuplicates);
        }
        else
        {
            // Older firmware, or an AdvReceiveMode of 0, enables each type flagged in ReceiveMode.
            // Multi-digit test data and multi-digit data both send 109, but only the latter sets
            // multi-answer mode.
            if ((ReceiveMode & HIDDevice.recvKeyData) != 0)
            {
                SetPollingMode(107, true);
            }
            if ((ReceiveMode & HIDDevice.recvAlphaData) != 0)
            {
                SetPollingMode(97, true);
            }
            if ((ReceiveMode & HIDDevice.recvMultiDigitTestData) != 0)
            {
                SetPollingMode(109, true);
            }
            if ((ReceiveMode & HIDDevice.recvMultiDigitData) != 0)
            {
                SetPollingMode(109, true);
                _InMultiAnswerMode = true;
            }
            else
            {
                _InMultiAnswerMode = false;
            }
        }
        // These settings are sent on both paths, after whichever mode setup ran.
        if ((ReceiveMode & HIDDevice.recvSingleDigitTestData) != 0)
        {
            SetPollingMode(116, true);
        }
        if ((ReceiveMode & HIDDevice.recvUserData) != 0)
        {
            SetPollingMode(101, true);
        }
        if ((ReceiveMode & HIDDevice.recvQuestionData) != 0)
        {
            SetPollingMode(113, true);
        }
        // The question-data flag enables both 113 and 128.
        if ((ReceiveMode & HIDDevice.recvQuestionData) != 0)
        {
            SetPollingMode(128, true);
        }
        return EnterDataMode();
    }

    /// <summary>
    /// The caller must supply at least 65 writable bytes. The return value is the FirmwareResponse
    /// flag, not a count.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    public unsafe bool ReadResponse(byte* response)
    {
        int i = 0;
        do
        {
            response[i] = CommandResponse[i];
            i++;
        }
        while (i < 65);
        return FirmwareResponse;
    }

    /// <summary>
    /// Spins in steps of about 1 ms while bWaitingForAck stays set, giving up after Timeout
    /// iterations. A zero or negative Timeout returns at once, and the caller is not told whether
    /// the ack arrived.
    /// </summary>
    public void WaitForAck(int Timeout)
    {
        int num = 0;
        if (0 < Timeout)
        {
            while (bWaitingForAck)
            {
                num++;
                Thread.Sleep(1);
                if (num >= Timeout)
                {
                    break;
                }
            }
        }
    }

    /// <summary>
    /// Uses the same synchronized queue as the acknowledgement replies, so it can be called from
    /// any thread.
    /// </summary>
    public void AddMessage(byte[] message)
    {
        oMessages.Enqueue(message);
    }

    /// <summary>
    /// Copies Length bytes starting two bytes into the buffer. A Length of 0 gives an empty array,
    /// and a negative one makes the array allocation throw. CopyNetBytes does the same copy.
    /// </summary>
    public unsafe byte[] GetNetBytes(byte* Buffer, int Length)
    {
        byte[] array = new byte[Length];
        int num = 0;
        if (0 < Length)
        {
            byte* ptr = Buffer + 2;
            do
            {
                array[num] = ptr[num];
                num++;
            }
            while (num < Length);
        }
        return array;
    }

    public unsafe byte[] CopyNetBytes(byte* Buffer, int Length)
    {
        int num = 0;
        byte[] array = new byte[Length];
        if (0 < Length)
        {
            byte* ptr = Buffer + 2;
            do
            {
                array[num] = ptr[num];
                num++;
            }
            while (num < Length);
        }
        return array;
    }

    /// <summary>
    /// The public virtual dispatchers always pass this as the sender. An override that does not
    /// call the base method stops the event for every builder that reports through it.
    /// </summary>
    public virtual void ReceiverResponse(HIDResponseEventArgs e)
    {
        ResponseEventHandler responseEventHandler = this.OnReceiverResponse;
        if (responseEventHandler != null)
        {
            responseEventHandler(this, e);
        }
    }

    public virtual void UserDataData(HIDResponseEventArgs e)
    {
        UserDataEventHandler userDataEventHandler = this.OnUserData;
        if (userDataEventHandler != null)
        {
            userDataEventHandler(this, e);
        }
    }

    public virtual void PresentationData(HIDResponseEventArgs e)
    {
        PresentationEventHandler presentationEventHandler = this.OnPresentation;
        if (presentationEventHandler != null)
        {
            presentationEventHandler(this, e);
        }
    }

    public virtual void QuestionDataData(HIDResponseEventArgs e)
    {
        QuestionEventHandler questionEventHandler = this.OnQuestion;
        if (questionEventHandler != null)
        {
            questionEventHandler(this, e);
        }
    }

    public virtual void MultiDigitData(HIDResponseEventArgs e)
    {
        MultiDigitEventHandler multiDigitEventHandler = this.OnMultiDigitData;
        if (multiDigitEventHandler != null)
        {
            multiDigitEventHandler(this, e);
        }
    }

    public virtual void AlphaDataData(HIDResponseEventArgs e)
    {
        AlphaDataEventHandler alphaDataEventHandler = this.OnAlphaData;
        if (alphaDataEventHandler != null)
        {
            alphaDataEventHandler(this, e);
        }
    }

    public virtual void IDDataData(HIDResponseEventArgs e)
    {
        IDDataEventHandler idDataEventHandler = this.OnIDData;
        if (idDataEventHandler != null)
        {
            idDataEventHandler(this, e);
        }
    }

    public virtual void SingleDigitTestData(HIDResponseEventArgs e)
    {
        SingleDigitTestDataEventHandler singleDigitTestDataEventHandler = this.OnSingleDigitTestData;
        if (singleDigitTestDataEventHandler != null)
        {
            singleDigitTestDataEventHandler(this, e);
        }
    }

    public virtual void MultiDigitTestData(HIDResponseEventArgs e)
    {
        MultiDigitTestDataEventHandler multiDigitTestDataEventHandler = this.OnMultiDigitTestData;
        if (multiDigitTestDataEventHandler != null)
        {
            multiDigitTestDataEventHandler(this, e);
        }
    }

    public virtual void HIDHeartBeat(string HIDError, string SerialNumber)
    {
        HIDEventHandler hidEventHandler = this.OnHeartBeat;
        if (hidEventHandler != null)
        {
            hidEventHandler(HIDError, SerialNumber);
        }
    }

    public virtual void NXTTestBlock(NXTTestResponseEventArgs e)
    {
        NXTTestBlockHandler nxtTestBlockHandler = this.OnNXTTestBlock;
        if (nxtTestBlockHandler != null)
        {
            nxtTestBlockHandler(this, e);
        }
    }

    public virtual void NXTTestMessage(NXTTestResponseEventArgs e)
    {
        NXTTestMessageHandler nxtTestMessageHandler = this.OnNXTTestMessage;
        if (nxtTestMessageHandler != null)
        {
            nxtTestMessageHandler(this, e);
        }
    }

    public virtual void NXTTestResponse(NXTTestResponseEventArgs e)
    {
        NXTTestResponseHandler nxtTestResponseHandler = this.OnNXTTestResponse;
        if (nxtTestResponseHandler != null)
        {
            nxtTestResponseHandler(this, e);
        }
    }

    public virtual void NXTTestSend(NXTTestResponseEventArgs e)
    {
        NXTTestSendHandler nxtTestSendHandler = this.OnNXTTestSend;
        if (nxtTestSendHandler != null)
        {
            nxtTestSendHandler(this, e);
        }
    }

    public virtual void SentData(byte[] Data)
    {
        SentDataHandler sentDataHandler = this.OnSentData;
        if (sentDataHandler != null)
        {
            sentDataHandler(this, Data);
        }
    }

    public virtual void ReceivedData(byte[] Data)
    {
        ReceivedDataHandler receivedDataHandler = this.OnReceivedData;
        if (receivedDataHandler != null)
        {
            receivedDataHandler(this, Data);
        }
    }

    public virtual void GarbageData(byte[] Data)
    {
        GarbageDataHandler garbageDataHandler = this.OnGarbageData;
        if (garbageDataHandler != null)
        {
            garbageDataHandler(this, Data);
        }
    }

    /// <summary>
    /// Only the disposing path calls Close, as does Destroy.
    /// </summary>
    protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
    {
        if (disposing)
        {
            Close();
        }
    }

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    /// <summary>
    /// One reassembly entry per six-character device ID, shared by all the multi-packet builders,
    /// so interleaved transfers of different kinds from one device overwrite each other.
    /// </summary>
    public SortedList<string, PacketData> oLargePackets;

    /// <summary>
    /// BuildNXTTestSend only tests whether a device key is present; the stored time is not compared
    /// there.
    /// </summary>
    public SortedList<string, DateTime> oLastLargeSend;

    public int productId;

    public string serialNumber;

    public string Version;

    public Thread receiveThread;

    public string Channel;

    public string UserArea;

    public string Type;

    public string HIDVersion;

    public int SerialBuffer;

    /// <summary>
    /// Bit flags tested against the HIDDevice recv constants when StartPolling takes the older
    /// path.
    /// </summary>
    public int ReceiveMode;

    /// <summary>
    /// A single polling-mode byte, used instead of ReceiveMode when firmware is newer than 2.8 and
    /// the value is above 0.
    /// </summary>
    public int AdvReceiveMode;

    public bool AllowDuplicates;

    public bool ZeroBased;

    public bool MessageProcessed;

    public bool Legacy;

    public bool bIsPolling;

    public bool Locked;

    public bool updatingFirmware;

    public byte[] FinalEncryptedMessageBuffer;

    public byte[] EncryptionKey;

    public unsafe sbyte* Path;

    public unsafe void* LocalHIDWriteHandle;

    public unsafe void* LocalHIDReadHandle;

    public bool FirmwareResponse;

    /// <summary>
    /// Set by StartPolling whenever mode 109 is chosen for multi-digit data.
    /// </summary>
    private bool _InMultiAnswerMode;

    /// <summary>
    /// -1 means IRBuffer has not been allocated; otherwise it is the number of legacy bytes
    /// collected so far.
    /// </summary>
    private int IRBufferCount;

    private byte[] IRBuffer;

    /// <summary>
    /// Read 65 bytes at a time by ReadResponse.
    /// </summary>
    private byte[] CommandResponse;

    private Thread ReadThread;

    private Thread WriteThread;

    /// <summary>
    /// Parsed from Version by StartPolling; 0.0 means not yet parsed.
    /// </summary>
    private double RIVersion;

    /// <summary>
    /// Synchronized wrapper, because callers, the reply builders and the worker threads all touch
    /// it.
    /// </summary>
    private Queue oMessages;

    /// <summary>
    /// WaitForAck polls this flag; the constructor starts it as false.
    /// </summary>
    private bool bWaitingForAck;

    private bool done;
}
