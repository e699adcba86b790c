/*
 * Handles a device's self-paced login request. parse reads the battery level, software version,
 * language and last stored token from fixed offsets in the first packet and writes all but the
 * token onto the device. send then asks the listener for the session mode and the token to use.
 * getWriteMessage encodes the mode, the settings and the token into the reply, so it depends on
 * send having run first.
 */
using System;

namespace com.garbeno.responsecardsdk.@internal
{
    internal sealed class SelfPacedLoginInitiatedEvent : com.garbeno.responsecardsdk.@internal.SelfPacedEvent
    {
        private string lastSelfPacedToken;

        private com.garbeno.responsecardsdk.selfpaced.SelfPacedMode selfPacedMode;

        private string selfPacedToken;

        private const char SOFTWARE_VERSION_SEPARATOR = '.';

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal SelfPacedLoginInitiatedEvent() : base()
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void parseBatteryLevel(byte[] bytes)
        {
            // Offsets 12 and 13 are reversed before conversion, so the byte at offset 13 is passed
            // first.
            bytes = java.util.Arrays.copyOfRange(bytes, 12, 14);
            org.apache.commons.lang.ArrayUtils.reverse(bytes);
            // The converted value is divided by 1000; for example, a result of 3700 becomes a
            // battery level of 3.7.
            device.setBatteryLevel(java.lang.Double.valueOf(com.garbeno.responsecardsdk.@internal.ListenerEvent.hexByteArrayToInt(bytes) / 1000d));
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void parseSoftwareVersion(byte[] bytes)
        {
            // Offsets 20 to 22 each form one version component. Each byte is converted separately
            // and followed by a dot, and the trailing dot is then removed; for example, components
            // 1, 2 and 3 become "1.2.3".
            bytes = java.util.Arrays.copyOfRange(bytes, 20, 23);
            System.Text.StringBuilder stringBuilder = new System.Text.StringBuilder();
            byte[] array = new byte[1];
            for (int i = 0; i < bytes.Length; i++)
            {
                array[0] = (byte) bytes[i];
                stringBuilder.Append(com.garbeno.responsecardsdk.@internal.ListenerEvent.hexByteArrayToInt(array));
                stringBuilder.Append('.');
            }
            device.setSoftwareVersion(stringBuilder.ToString(0, stringBuilder.Length - 1));
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void parseLanguage(byte[] bytes)
        {
            // Offsets 23 to 25 are read as three ASCII characters.
            bytes = java.util.Arrays.copyOfRange(bytes, 23, 26);
            System.String str = System.Text.Encoding.ASCII.GetString(bytes);
            device.setLanguage(str);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void parseSelfPacedToken(byte[] bytes)
        {
            // Offsets 14 to 19 hold the six ASCII characters of the token, which send passes to
            // the listener.
            bytes = java.util.Arrays.copyOfRange(bytes, 14, 20);
            lastSelfPacedToken = System.Text.Encoding.ASCII.GetString(bytes);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override void parse(params byte[][] bytes)
        {
            // Only the first packet is read, and all the field offsets below refer to it.
            byte[] bytes2 = bytes[0];
            base.parse(bytes2);
            parseBatteryLevel(bytes2);
            parseSoftwareVersion(bytes2);
            parseLanguage(bytes2);
            parseSelfPacedToken(bytes2);
        }

        public string getLastSelfPacedToken()
        {
            return lastSelfPacedToken;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override void send()
        {
            // Both values are stored for getWriteMessage. The listener receives the token read
            // from the packet and returns the token that will be written back to the device.
            selfPacedMode = com.garbeno.responsecardsdk.@internal.HidReceiver.getSelfPacedListener().loginInitiatedEvent(device);
            selfPacedToken = com.garbeno.responsecardsdk.@internal.HidReceiver.getSelfPacedListener().selfPacedTokenEvent(device, lastSelfPacedToken);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public override byte[] getWriteMessage()
        {
            byte[] message = getSelfPacedResponseMessage(unchecked((byte) -15));
            byte highBits = getSettingHighBits(selfPacedMode);
            byte lowBits = getSettingLowBits();
            // The token is left-padded with zeros to six characters, so "42" becomes "000042", and
            // then copied into offsets 13 to 18.
            byte[] token = System.Text.Encoding.ASCII.GetBytes(org.apache.commons.lang.StringUtils.leftPad(selfPacedToken, 6, '0'));
            message[11] = highBits;
            message[12] = lowBits;
            Array.Copy(token, 0, message, 13, 6);
            return message;
        }
    }
}
