/*
 * Hotkey bit masks, local special-key bit masks, and the HOTKEY struct that holds a hotkey's mask,
 * scan code, key-down state and message parameters.
 */
namespace solmetix.Utilities
{
    public enum HOTKEY_TYPE
    {
        /// <summary>
        /// Each member is its own single bit, from 0x1 up to 0x800000, so they combine with | and
        /// test with &amp;; e.g. CLT | ALT | D is 0x103. Without [Flags], ToString on a combination
        /// prints the number.
        /// </summary>
        CLT = 0x00000001,
        ALT = 0x00000002,
        SHIFT = 0x00000004,
        F = 0x00000008,
        LEFT = 0x00000010,
        RIGHT = 0x00000020,
        NUMBER = 0x00000040,
        WIN = 0x00000080,
        D = 0x00000100,
        M = 0x00000200,
        TAB = 0x00000400,
        ZOOM = 0x00000800,
        V = 0x00001000,
        FORWARDSPLASH = 0x00002000,
        A = 0X00004000,
        C = 0x00008000,
        N = 0x00010000,
        O = 0X00020000,
        P = 0x00040000,
        S = 0x00080000,
        T = 0x00100000,

        W = 0x00200000,
        X = 0x00400000,
        Z = 0x00800000
    }
    
    // this enum decide who can take priority of the KeyTransition/Mouse event Transition.
    public enum LOCAL_SPKEY_TYPE
    {
        /// <summary>
        /// Left, right and combined variants are separate bits. For example, LOCAL_SPKEY_CLT_L |
        /// LOCAL_SPKEY_CLT_R is 0x3, which does not include LOCAL_SPKEY_CLT (0x4).
        /// </summary>
        LOCAL_SPKEY_CLT_L = 0x00000001,
        LOCAL_SPKEY_CLT_R = 0x00000002,
        LOCAL_SPKEY_CLT = 0x00000004,
        LOCAL_SPKEY_ALT_L = 0x00000008,
        LOCAL_SPKEY_ALT_R = 0x00000010,
        LOCAL_SPKEY_ALT = 0x00000020,
        LOCAL_SPKEY_SHIFT_L = 0x00000040,
        LOCAL_SPKEY_SHIFT_R = 0x00000080,
        LOCAL_SPKEY_SHIFT = 0x00000100,
        LOCAL_SPKEY_WIN_L = 0x00000200,
        LOCAL_SPKEY_WIN_R = 0x00000400,
    }

    public struct HOTKEY
    {
        public uint dwHotKey;       // defined above hotKeyType
        public uint dwShiftKeyScanCode;
        public bool bNeedSendAddKeyupMsg;
        public uint dwSPKeyDown;
        public bool bInHook;
        public uint wParam;
        public uint lParam;
        public uint lParamLast;
    }
}
