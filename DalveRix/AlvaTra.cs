namespace AlvaTra
{
    public delegate void ResponseEventHandler(object sender, HIDResponseEventArgs e);

    public delegate void UserDataEventHandler(object sender, HIDResponseEventArgs e);

    public delegate void PresentationEventHandler(object sender, HIDResponseEventArgs e);

    public delegate void QuestionEventHandler(object sender, HIDResponseEventArgs e);

    public delegate void MultiDigitEventHandler(object sender, HIDResponseEventArgs e);

    public delegate void AlphaDataEventHandler(object sender, HIDResponseEventArgs e);

    public delegate void IDDataEventHandler(object sender, HIDResponseEventArgs e);

    public delegate void SingleDigitTestDataEventHandler(object sender, HIDResponseEventArgs e);

    public delegate void MultiDigitTestDataEventHandler(object sender, HIDResponseEventArgs e);

    public delegate void HIDEventHandler(string HIDError, string SerialNumber);

    /// <summary>
    /// A multi-packet message from one keypad while it is being put together: the bytes so far,
    /// their count, the length the header announced, the last packet number (-1 once a packet was
    /// missed), the message code and, for test responses, the question number.
    /// </summary>
    public class PacketData
    {
        public byte[] Buffer;
        public int Length;
        public int FinalLength;
        public int PacketCount;
        public string Code;
        public int Location;
    }
}
