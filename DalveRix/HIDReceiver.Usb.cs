/*
 * Moves framed messages between the program and a USB receiver through two raw handles.
 * MessageReader loops on 65-byte reads from the read handle, where byte 1 holds the frame length
 * and the frame itself starts at byte 2; it sends each frame to an acknowledgement flag, a
 * firmware response buffer, a legacy polling builder or BuildMessage's dispatch on the type byte.
 * MessageWriter drains the oMessages queue, pads each message into a 65-byte report and waits for
 * an acknowledgement before sending the next one. The command methods only queue frames through
 * AddMessage. Both loops run until Close sets done, and they share bWaitingForAck.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Threading;

[assembly: InternalsVisibleTo("CSharpTests")]

/// <summary>
/// The receiver's USB side: a reader thread that takes 65-byte input reports from the read handle
/// and hands each frame to its Build* method, a writer thread that sends the queued frames as
/// output reports, and the receiver commands.
/// </summary>
public partial class HIDReceiver
{
    [DllImport("kernel32.dll")]
    internal static extern unsafe int ReadFile(void* hFile, byte* lpBuffer, uint nNumberOfBytesToRead, uint* lpNumberOfBytesRead, void* lpOverlapped);

    [DllImport("kernel32.dll")]
    internal static extern unsafe int WriteFile(void* hFile, byte* lpBuffer, uint nNumberOfBytesToWrite, uint* lpNumberOfBytesWritten, void* lpOverlapped);

    [DllImport("kernel32.dll")]
    internal static extern unsafe int CloseHandle(void* hObject);

    private unsafe void MessageReader()
    {
        // Byte 1 of the report carries the length, so the frame pointer data starts two bytes in.
        byte* report = stackalloc byte[65];
        byte* data = report + 2;
        uint read = 0;
        while (!done)
        {
            // A failed read ends the loop. Because Close sets done before it closes the handle, a
            // failure caused by Close is not reported as a heartbeat.
            if (ReadFile(LocalHIDReadHandle, report, 65, &read, null) == 0)
            {
                if (!done)
                {
                    HIDHeartBeat("ReadFile failed", serialNumber);
                }
                return;
            }
            if (read == 0)
            {
                continue;
            }
            int length = report[1];
            // Every non-empty report goes to ReceivedData before any branch, including
            // acknowledgements and invalid frames.
            byte[] frame = GetNetBytes(report, length);
            ReceivedData(frame);
            // A frame whose first byte is 6 acknowledges the last write and clears the flag that
            // MessageWriter set before it wrote.
            if (data[0] == 6)
            {
                bWaitingForAck = false;
            }
            else if (updatingFirmware)
            {
                // During a firmware update the whole raw report is copied, including bytes 0 and
                // 1, into a fresh array. FirmwareResponse then flags that it is ready.
                CommandResponse = new byte[65];
                Marshal.Copy((IntPtr) report, CommandResponse, 0, 65);
                FirmwareResponse = true;
            }
            else if (Legacy)
            {
                // Legacy frames are dropped unless polling is on.
                if (bIsPolling)
                {
                    BuildLegacyPollingMessage(data, length);
                }
            }
            else
            {
                try
                {
                    // A frame must start with 2 and have a known type. Otherwise, or if a builder
                    // throws, it goes to GarbageData and the loop keeps reading.
                    if (data[0] != 2 || !BuildMessage(data, length))
                    {
                        GarbageData(frame);
                    }
                }
                catch (Exception)
                {
                    GarbageData(frame);
                }
            }
        }
    }

    /// <summary>
    /// Hands a frame to the Build* method for its type byte; false for an unknown type.
    /// </summary>
    private unsafe bool BuildMessage(byte* data, int length)
    {
        // The type is the byte after the start byte 2.
        int type = data[1];
        switch (type)
        {
            case 0x7A: BuildVersionMessage(data); break;
            case 0x72: BuildChannelMessage(data); break;
            case 0x75: BuildUserAreaMessage(data); break;
            case 0x6B: BuildStdPollingMessage(data); break;
            case 0x84:
            case 0x90: BuildEnhStdPollingMessage(type, data); break;
            case 0x61:
            case 0x78:
            case 0x79:
            case 0x85:
            case 0x89:
            case 0x8A:
            case 0x8B:
            case 0x8C:
            case 0x8E:
            case 0x8F: BuildAlphaDataMsg(data); break;
            case 0x71: BuildQuestionDataMsg(data); break;
            case 0x6D:
                // Type 0x6D has two meanings, chosen by _InMultiAnswerMode.
                if (_InMultiAnswerMode)
                {
                    BuildMultiDigitMsg(data);
                }
                else
                {
                    BuildLargePacketMsg(type, data, length, type);
                }
                break;
            case 0x80:
            case 0x86: BuildLargePacketMsg(type, data, length, type); break;
            case 0x65: BuildUserDataMsg2(data, length, type); break;
            case 0x74: BuildSingleDataMsg(data, length, type); break;
            case 0x81: BuildNXTTestMessage(data); break;
            case 0x87: BuildNXTTestBlock(data); break;
            case 0x82: BuildNXTTestResponse(data); break;
            case 0x76: BuildNXTTestSend(data); break;
            default: return false;
        }
        return true;
    }

    private unsafe void MessageWriter()
    {
        byte* report = stackalloc byte[65];
        uint written = 0;
        while (!done)
        {
            // While the queue is empty, the writer checks it about once a millisecond.
            if (oMessages.Count == 0)
            {
                Thread.Sleep(1);
                continue;
            }
            byte[] message = (byte[]) oMessages.Dequeue();
            for (int i = 0; i < 65; i++)
            {
                // For example, a 5-byte message fills report bytes 2 to 6, and bytes 7 to 64 are
                // zero.
                report[i] = (i >= 2 && i - 2 < message.Length) ? message[i - 2] : (byte) 0;
            }
            report[1] = (byte) message.Length;
            // The flag is set before the write, so an acknowledgement that arrives quickly can
            // clear it.
            bWaitingForAck = true;
            if (WriteFile(LocalHIDWriteHandle, report, 65, &written, null) != 0)
            {
                SentData(message);
                WaitForAck(100);
            }
            // The flag is cleared whether or not the write succeeded or an acknowledgement
            // arrived.
            bWaitingForAck = false;
        }
    }

    [return: MarshalAs(UnmanagedType.U1)]
    public bool EndPolling()
    {
        // Clearing the flag first stops the reader from building legacy polling frames. Non-legacy
        // receivers also get command mode and then mode 0x33 turned off.
        bIsPolling = false;
        if (!Legacy)
        {
            EnterCommandMode();
            SetPollingMode(0x33, false);
        }
        return true;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    public bool EnterCommandMode()
    {
        // Command and data mode are the same mode byte 0x63 with state off or on.
        return SetPollingMode(0x63, false);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    public bool EnterDataMode()
    {
        return SetPollingMode(0x63, true);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    public bool SetPollingMode(byte mode, [MarshalAs(UnmanagedType.U1)] bool state)
    {
        // The frame is 2, 0x70, mode, 0x31 for on or 0x30 for off, then 3. For example,
        // EnterDataMode queues {2,0x70,0x63,0x31,3}. The method returns true once the frame is
        // queued, before it is sent.
        AddMessage(new byte[] { 2, 0x70, mode, (byte) (state ? 0x31 : 0x30), 3 });
        return true;
    }

    /// <summary>
    /// Starts polling, then gives the receiver the correct answers: p d 1, '0' + their count,
    /// the answers.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    public bool StartCorrectPolling(char[] answers)
    {
        // Legacy receivers only start polling and get no answer list.
        if (Legacy)
        {
            return StartPolling();
        }
        StartPolling();
        // For example, answers A, B, C give 9 bytes: 2, 0x70, 0x64, 0x31, 0x33, 'A', 'B', 'C', 3.
        byte[] message = new byte[answers.Length + 6];
        message[0] = 2;
        message[1] = 0x70;
        message[2] = 0x64;
        message[3] = 0x31;
        message[4] = (byte) (0x30 + answers.Length);
        for (int i = 0; i < answers.Length; i++)
        {
            message[i + 5] = (byte) answers[i];
        }
        message[answers.Length + 5] = 3;
        // These are queued in order, so the writer sends command mode, then the answers, then data
        // mode.
        EnterCommandMode();
        AddMessage(message);
        return EnterDataMode();
    }

    public unsafe void Close()
    {
        // Setting done first ends both loops and stops the reader's heartbeat on the read failure
        // caused by closing. Setting the handles to null makes a second Close skip CloseHandle.
        done = true;
        if (LocalHIDReadHandle != null)
        {
            CloseHandle(LocalHIDReadHandle);
            LocalHIDReadHandle = null;
        }
        if (LocalHIDWriteHandle != null)
        {
            CloseHandle(LocalHIDWriteHandle);
            LocalHIDWriteHandle = null;
        }
    }
}
