using System;

/// <summary>
/// One keypad answer as a receiver reports it: the receiver's serial number, the keypad id and the
/// answer text. Code is the multi-packet message code ("" when there is none); Status is 0 for a
/// good checksum and 1 for a bad one.
/// </summary>
public class HIDResponseEventArgs : EventArgs
{
    public HIDResponseEventArgs(string SerialNumber, string DeviceId, string Response, string Code = "", int Status = 0)
    {
        this.SerialNumber = SerialNumber;
        this.DeviceId = DeviceId;
        this.Response = Response;
        this.Code = Code;
        this.Status = Status;
    }

    public string SerialNumber { get; }

    public string DeviceId { get; }

    public string Response { get; }

    public string Code { get; }

    public int Status { get; }
}

public delegate void StdResponseEventHandler(object sender, HIDResponseEventArgs e);

public delegate void userDataEventHandler(object sender, HIDResponseEventArgs e);

public delegate void presentationEventHandler(object sender, HIDResponseEventArgs e);

public delegate void questionEventHandler(object sender, HIDResponseEventArgs e);

public delegate void multiDigitEventHandler(object sender, HIDResponseEventArgs e);

public delegate void alphaDataEventHandler(object sender, HIDResponseEventArgs e);

public delegate void idDataEventHandler(object sender, HIDResponseEventArgs e);

public delegate void singleDigitTestDataEventHandler(object sender, HIDResponseEventArgs e);

public delegate void multiDigitTestDataEventHandler(object sender, HIDResponseEventArgs e);

public delegate void HIDHeartBeatEventHandler(string HIDError, string SerialNumber);
