/*
 * Builds the reply frames and flag bytes for self-paced keypad sessions. A subclass passes a
 * status byte to getSelfPacedResponseMessage to get the frame, and gets the session flags from
 * getSettingLowBits and one of the two public getSettingHighBits overloads. Those overloads add
 * mode or acceptance bits to the input-mode bits from the private getSettingHighBits.
 * setSelfPacedSetting must run before any flag method, and the inherited device must be set before
 * a frame is built. SwitchMaps turns enum constants into case numbers, and QUESTION_LIST_MAP is a
 * single static map shared by every instance.
 */
namespace com.garbeno.responsecardsdk.@internal
{
    /// <summary>
    /// Base for self-paced events; packs the session settings into two flag bytes and builds the
    /// fixed-layout reply.
    /// </summary>
    internal abstract class SelfPacedEvent : global::com.garbeno.responsecardsdk.@internal.ListenerEvent
    {
        /// <summary>
        /// Stays null until setSelfPacedSetting is called, and every flag method dereferences it.
        /// </summary>
        protected internal global::com.garbeno.responsecardsdk.selfpaced.SelfPacedSetting selfPacedSetting;
        /// <summary>
        /// Shared by all self-paced events across threads, which is why a concurrent map is used.
        /// </summary>
        protected internal static java.util.concurrent.ConcurrentHashMap QUESTION_LIST_MAP;
        /// <summary>
        /// Each of these eight constants is a distinct single bit of the low flag byte, so they can
        /// be OR-ed together freely.
        /// </summary>
        private const int REJOIN = 1;
        private const int DISPLAY_INITIAL_MESSAGE = 2;
        private const int DISPLAY_FINAL_MESSAGE_WITH_OUT_PROMPT = 4;
        private const int DISPLAY_FINAL_MESSAGE_WITH_PROMPT = 8;
        private const int NOT_DELAY_SELF_PACED_TOKEN = 16;
        private const int DISPLAY_VERSION_PROMPT = 32;
        private const int DISPLAY_USER_ID_PROMPT_WITH_PREVIOUS_ID = 64;
        private const int DISPLAY_USER_ID_PROMPT_BLANK = 128;
        private const int TRITON = 1;
        private const int ENCRYPTED = 2;
        /// <summary>
        /// VERSION_NUMERIC is 0, so numeric version entry is shown by bit 4 being clear.
        /// </summary>
        private const int VERSION_NUMERIC = 0;
        private const int VERSION_ALPHA_NUMERIC = 4;
        private const int USER_ID_ALPHA_NUMERIC = 32;
        private const int USER_ID_NUMERIC = 48;
        /// <summary>
        /// These four codes share bits 64 and 128, so they are exclusive values, not flags;
        /// ACCEPTED reuses bit 64 in the boolean overload.
        /// </summary>
        private const int RESUME = 0;
        private const int RESEND = 64;
        private const int START_NEW = 128;
        private const int INELIGIBLE = 192;
        private const int ACCEPTED = 64;

        public virtual void setSelfPacedSetting(global::com.garbeno.responsecardsdk.selfpaced.SelfPacedSetting selfPacedSetting)
        {
            this.selfPacedSetting = selfPacedSetting;
        }

        private byte[] getDeviceIdBytes()
        {
            // The device ID is zero-padded to six characters to fill reply bytes 4 to 9; e.g.
            // "123" becomes "000123". A longer ID would not fit in six bytes.
            return java.lang.String.instancehelper_getBytes(org.apache.commons.lang.StringUtils.leftPad(this.device.getId(), 6, '0'));
        }

        /// <summary>
        /// Bit 4 is set for an alphanumeric version entry; bits 32 or 48 give the user-ID entry
        /// mode, and 48 already includes 32.
        /// </summary>
        private int getSettingHighBits()
        {
            int bits = 0;
            if (this.selfPacedSetting.getVersionKeypadInputMode() == global::com.garbeno.responsecardsdk.selfpaced.KeypadInputMode.ALPHA_NUMERIC)
            {
                bits |= VERSION_ALPHA_NUMERIC;
            }
            // The lookup goes through SwitchMaps so that a constant absent from KeypadInputMode
            // leaves its slot 0 and adds no bit.
            switch (global::com.garbeno.responsecardsdk.@internal.SelfPacedEvent.SwitchMaps.keypadInputMode[this.selfPacedSetting.getUserIdKeypadInputMode().ordinal()])
            {
                // Case 1 comes from ALPHA_NUMERIC and case 2 from NUMERIC; e.g. alphanumeric
                // version with numeric user ID gives 4 | 48 = 52.
                case 1:
                    bits |= USER_ID_ALPHA_NUMERIC;
                    break;
                case 2:
                    bits |= USER_ID_NUMERIC;
                    break;
            }
            return bits;
        }

        internal SelfPacedEvent()
          : base()
        {
        }

        public virtual global::com.garbeno.responsecardsdk.selfpaced.SelfPacedSetting getSelfPacedSetting()
        {
            return this.selfPacedSetting;
        }

        public virtual global::com.garbeno.responsecardsdk.Device getDevice()
        {
            return this.device;
        }

        public override byte[] getWriteMessage()
        {
            return null;
        }

        protected internal virtual byte[] getSelfPacedResponseMessage(byte status)
        {
            // 38-byte frame: status goes in byte 10, bytes 11 to 36 are spaces, byte 37 ends it,
            // and bytes 4 to 9 are overwritten with the device ID.
            byte[] message = new byte[] { 0, 36, 2, 84, 0, 0, 0, 0, 0, 0, status, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 3 };
            // Only the first six bytes of the padded ID are copied, so a longer ID is cut off, and
            // bytes 0 to 3 keep the fixed header.
            java.lang.System.arraycopy(this.getDeviceIdBytes(), 0, message, 4, 6);
            return message;
        }

        /// <summary>
        /// Low flag byte; e.g. initial message plus version prompt gives 2 | 16 | 32 = 50.
        /// </summary>
        protected internal virtual byte getSettingLowBits()
        {
            int bits = 0;
            if (this.selfPacedSetting.isDisplayInitialMessage())
            {
                bits |= DISPLAY_INITIAL_MESSAGE;
            }
            // Case 1 is ON_WITH_PROMPT and sets bit 8, and case 2 is ON_WITHOUT_PROMPT and sets
            // bit 4; any other FinalMessageMode adds neither.
            switch (global::com.garbeno.responsecardsdk.@internal.SelfPacedEvent.SwitchMaps.finalMessageMode[this.selfPacedSetting.isDisplayFinalMessage().ordinal()])
            {
                case 1:
                    bits |= DISPLAY_FINAL_MESSAGE_WITH_PROMPT;
                    break;
                case 2:
                    bits |= DISPLAY_FINAL_MESSAGE_WITH_OUT_PROMPT;
                    break;
            }
            // Bit 16 is always set, whatever the settings.
            bits |= NOT_DELAY_SELF_PACED_TOKEN;
            if (this.selfPacedSetting.isDisplayVersionPrompt())
            {
                bits |= DISPLAY_VERSION_PROMPT;
            }
            // ON_DEFAULT_PREVIOUS_ID sets bit 64 and ON sets bit 128; any other UserIdPromptMode
            // adds neither.
            switch (global::com.garbeno.responsecardsdk.@internal.SelfPacedEvent.SwitchMaps.userIdPromptMode[this.selfPacedSetting.isDisplayUserIdPrompt().ordinal()])
            {
                case 1:
                    bits |= DISPLAY_USER_ID_PROMPT_WITH_PREVIOUS_ID;
                    break;
                case 2:
                    bits |= DISPLAY_USER_ID_PROMPT_BLANK;
                    break;
            }
            // Each switch adds at most one of its bits, so the largest value is 2 | 8 | 16 | 32 |
            // 128 = 186, which fits in the byte.
            return (byte)bits;
        }

        protected internal virtual byte getSettingHighBits(global::com.garbeno.responsecardsdk.selfpaced.SelfPacedMode mode)
        {
            // Starts from the input-mode bits, which use only 4, 32 and 48, so bits 64 and 128 are
            // still free for the mode.
            int bits = getSettingHighBits();
            // Mode values use the top two bits: START_NEW 128, RESEND 64, INELIGIBLE 192; any
            // other mode leaves them 0.
            switch (global::com.garbeno.responsecardsdk.@internal.SelfPacedEvent.SwitchMaps.selfPacedMode[mode.ordinal()])
            {
                case 1:
                    bits |= START_NEW;
                    break;
                case 2:
                    bits |= RESEND;
                    break;
                case 3:
                    bits |= INELIGIBLE;
                    break;
            }
            // E.g. alphanumeric version, numeric user ID and RESEND give 4 | 48 | 64 = 116; the
            // same settings with INELIGIBLE give 4 | 48 | 192 = 244.
            return (byte)bits;
        }

        /// <summary>
        /// Accepted sets bit 64 on top of the input-mode bits.
        /// </summary>
        protected internal virtual byte getSettingHighBits(bool accepted)
        {
            // Unlike the mode overload, this one can only add bit 64, so bit 128 stays clear.
            int bits = getSettingHighBits();
            if (accepted)
            {
                bits |= ACCEPTED;
            }
            // E.g. accepted, with alphanumeric user ID and numeric version, gives 32 | 64 = 96;
            // not accepted gives 32.
            return (byte)bits;
        }

        static SelfPacedEvent()
        {
            // The static constructor runs before the class is first used, so the map exists before
            // any instance reads QUESTION_LIST_MAP.
            global::com.garbeno.responsecardsdk.@internal.SelfPacedEvent.QUESTION_LIST_MAP = new java.util.concurrent.ConcurrentHashMap();
        }

        /// <summary>
        /// Maps enum ordinals to stable case numbers; a slot stays 0 when its constant does not
        /// exist, and that slot matches no case.
        /// </summary>
        internal sealed class SwitchMaps : java.lang.Object
        {
            internal static int[] finalMessageMode;
            internal static int[] userIdPromptMode;
            internal static int[] selfPacedMode;
            internal static int[] keypadInputMode;

            static SwitchMaps()
            {
                // Each array is sized by values(), so every ordinal passed in by the switches is
                // in range.
                keypadInputMode = new int[global::com.garbeno.responsecardsdk.selfpaced.KeypadInputMode.values().Length];
                try
                {
                    keypadInputMode[global::com.garbeno.responsecardsdk.selfpaced.KeypadInputMode.ALPHA_NUMERIC.ordinal()] = 1;
                }
                catch (java.lang.NoSuchFieldError)
                {
                }
                try
                {
                    keypadInputMode[global::com.garbeno.responsecardsdk.selfpaced.KeypadInputMode.NUMERIC.ordinal()] = 2;
                }
                catch (java.lang.NoSuchFieldError)
                {
                }
                // Case numbers follow this fill order, NEW 1, RESEND 2, INELIGIBLE 3, which
                // getSettingHighBits(SelfPacedMode) maps to 128, 64 and 192.
                selfPacedMode = new int[global::com.garbeno.responsecardsdk.selfpaced.SelfPacedMode.values().Length];
                try
                {
                    selfPacedMode[global::com.garbeno.responsecardsdk.selfpaced.SelfPacedMode.NEW.ordinal()] = 1;
                }
                catch (java.lang.NoSuchFieldError)
                {
                }
                try
                {
                    selfPacedMode[global::com.garbeno.responsecardsdk.selfpaced.SelfPacedMode.RESEND.ordinal()] = 2;
                }
                catch (java.lang.NoSuchFieldError)
                {
                }
                try
                {
                    selfPacedMode[global::com.garbeno.responsecardsdk.selfpaced.SelfPacedMode.INELIGIBLE.ordinal()] = 3;
                }
                catch (java.lang.NoSuchFieldError)
                {
                }
                // ON_DEFAULT_PREVIOUS_ID becomes case 1 and ON case 2, matching bits 64 and 128 in
                // getSettingLowBits.
                userIdPromptMode = new int[global::com.garbeno.responsecardsdk.selfpaced.UserIdPromptMode.values().Length];
                try
                {
                    userIdPromptMode[global::com.garbeno.responsecardsdk.selfpaced.UserIdPromptMode.ON_DEFAULT_PREVIOUS_ID.ordinal()] = 1;
                }
                catch (java.lang.NoSuchFieldError)
                {
                }
                try
                {
                    userIdPromptMode[global::com.garbeno.responsecardsdk.selfpaced.UserIdPromptMode.ON.ordinal()] = 2;
                }
                catch (java.lang.NoSuchFieldError)
                {
                }
                // ON_WITH_PROMPT is case 1 even though it sets the higher bit, 8, so changing
                // these numbers would swap the two final-message bits.
                finalMessageMode = new int[global::com.garbeno.responsecardsdk.selfpaced.FinalMessageMode.values().Length];
                try
                {
                    finalMessageMode[global::com.garbeno.responsecardsdk.selfpaced.FinalMessageMode.ON_WITH_PROMPT.ordinal()] = 1;
                }
                catch (java.lang.NoSuchFieldError)
                {
                }
                try
                {
                    finalMessageMode[global::com.garbeno.responsecardsdk.selfpaced.FinalMessageMode.ON_WITHOUT_PROMPT.ordinal()] = 2;
                }
                catch (java.lang.NoSuchFieldError)
                {
                }
            }
        }
    }
}
