/*
 * Bit masks for a message box's buttons, icons, texts and alignment, plus preset combinations of
 * them.
 */
namespace solmetix.Utilities
{
    /*
     * Do not change indivitual values as they will break
     *  our JSON communication protocol.
     * And adding more type should be added in the end.
     */
    public enum MSGBOX_ITEMTYPE
    {
        MSGBOX_BTN_A =      0x00000001,
        MSGBOX_BTN_B =      0x00000002,
        MSGBOX_CHK_ASK =    0x00000004,
        MSGBOX_BTN_C =      0x00000008, // Only if this feature is enabled.
        /// <summary>
        /// BTN_ONE equals BTN_A (0x1), BTN_TWO is 0x3, and BTN_THREE is 0xB. BTN_THREE skips 0x4
        /// because that bit is the ask checkbox, and adds BTN_C (0x8).
        /// </summary>
        MSGBOX_BTN_ONE =    0x00000001,
        MSGBOX_BTN_TWO =    0x00000001 | 0x00000002,
        MSGBOX_BTN_THREE =  0x00000001 | 0x00000002 | 0x00000008,
        MSGBOX_ICON_SHOW =  0x00000100,

        MSGBOX_ICON_TITLE = 0x00000200,

        MSGBOX_TXT_CAPTION =0x00001000, // TOOLTIP (NOT USED)
        MSGBOX_TXT_TITLE =  0x00002000,
        MSGBOX_TXT_MSG =    0x00004000,
        MSGBOX_TXT_MORE =   0x00008000, // LINK TEXT -> not providing a URL will not show this.

        MSGBOX_BTN_ALIGN_LEFT = 0x01000000,
        MSGBOX_BTN_ALIGN_CENTER = 0x02000000,
        MSGBOX_BTN_ALIGN_RIGHT = 0x04000000,
        MSGBOX_BTN_AUTOSIZE = 0x08000000,
        MSGBOX_TXT_ALIGN_LEFT = 0x10000000,
        MSGBOX_TXT_ALIGN_CENTER = 0x20000000,

        /// <summary>
        /// MSGBOX_OK works out to 0x1 | 0x100 | 0x1000 | 0x4000 | 0x04000000, which is 0x04005101.
        /// </summary>
        MSGBOX_OK = MSGBOX_BTN_A | MSGBOX_ICON_SHOW | MSGBOX_TXT_CAPTION | MSGBOX_TXT_MSG | MSGBOX_BTN_ALIGN_RIGHT,
        MSGBOX_YESNO = MSGBOX_BTN_A | MSGBOX_BTN_B | MSGBOX_ICON_SHOW | MSGBOX_TXT_CAPTION | MSGBOX_TXT_MSG | MSGBOX_BTN_ALIGN_CENTER,
        /// <summary>
        /// RETRY and TWO_CUSTOM set the same bits, so their values cannot tell them apart, and
        /// ToString may print either name.
        /// </summary>
        MSGBOX_RETRY = MSGBOX_BTN_A | MSGBOX_BTN_B | MSGBOX_ICON_SHOW | MSGBOX_TXT_CAPTION | MSGBOX_TXT_TITLE | MSGBOX_TXT_MSG | MSGBOX_BTN_ALIGN_CENTER,
        MSGBOX_ASK = MSGBOX_BTN_A | MSGBOX_BTN_B | MSGBOX_CHK_ASK | MSGBOX_ICON_SHOW | MSGBOX_TXT_CAPTION | MSGBOX_TXT_MSG | MSGBOX_BTN_ALIGN_CENTER,
        MSGBOX_TWO_CUSTOM = MSGBOX_BTN_A | MSGBOX_BTN_B | MSGBOX_ICON_SHOW | MSGBOX_TXT_CAPTION | MSGBOX_TXT_TITLE | MSGBOX_TXT_MSG | MSGBOX_BTN_ALIGN_CENTER,
        MSGBOX_TITLE_ICON = MSGBOX_BTN_A | MSGBOX_ICON_SHOW | MSGBOX_ICON_TITLE | MSGBOX_TXT_CAPTION | MSGBOX_TXT_TITLE | MSGBOX_TXT_MSG | MSGBOX_BTN_ALIGN_RIGHT,

        /// <summary>
        /// This preset and the next differ only in MSGBOX_BTN_C (0x8).
        /// </summary>
        MSGBOX_TITLE_ICON_WITH_DIAG_BTN = MSGBOX_BTN_A | MSGBOX_BTN_B | MSGBOX_BTN_C | MSGBOX_ICON_SHOW | MSGBOX_ICON_TITLE | MSGBOX_TXT_CAPTION | MSGBOX_TXT_TITLE | MSGBOX_TXT_MSG | MSGBOX_TXT_MORE | MSGBOX_BTN_ALIGN_RIGHT | MSGBOX_BTN_AUTOSIZE,

        MSGBOX_QUALITY_INDICATOR_WITHOUT_DIAG_BTN = MSGBOX_BTN_A | MSGBOX_BTN_B | MSGBOX_ICON_SHOW | MSGBOX_ICON_TITLE | MSGBOX_TXT_CAPTION | MSGBOX_TXT_TITLE | MSGBOX_TXT_MSG | MSGBOX_TXT_MORE | MSGBOX_BTN_ALIGN_RIGHT | MSGBOX_BTN_AUTOSIZE,

        /// <summary>
        /// An alias of MSGBOX_OK, so it has the same value, 0x04005101.
        /// </summary>
        MSGBOX_DEFAULT = MSGBOX_OK,
    }
}
