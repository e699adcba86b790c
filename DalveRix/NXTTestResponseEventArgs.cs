using System;

/// <summary>
/// One test-mode frame from a keypad: the receiver's serial number, the keypad id, the frame's
/// data, its sub-command (or block number) and a status (question number or final-send length).
/// </summary>
public class NXTTestResponseEventArgs : EventArgs
{
    public NXTTestResponseEventArgs(string SerialNumber, string DeviceId, byte[] Data, byte SubCommand, int Status = 0)
    {
        this.SerialNumber = SerialNumber;
        this.DeviceId = DeviceId;
        this.Data = Data;
        this.SubCommand = SubCommand;
        this.Status = Status;
    }

    public string SerialNumber { get; }

    public string DeviceId { get; }

    public byte[] Data { get; }

    public byte SubCommand { get; }

    public int Status { get; }
}

public delegate void NXTTestMessageHandler(object sender, NXTTestResponseEventArgs e);

public delegate void NXTTestBlockHandler(object sender, NXTTestResponseEventArgs e);

public delegate void NXTTestResponseHandler(object sender, NXTTestResponseEventArgs e);

public delegate void NXTTestSendHandler(object sender, NXTTestResponseEventArgs e);

public delegate void SentDataHandler(object sender, byte[] Data);

public delegate void ReceivedDataHandler(object sender, byte[] Data);

public delegate void GarbageDataHandler(object sender, byte[] Data);
