/*
 * Maps key combinations of modifiers plus one letter to actions, and runs them from a stream of
 * key events. AddHotkey packs the modifier flags and the letter into a uint key for the shared
 * dictionary. KeyProc tracks which modifiers are held in Hotkey and builds the same packed key
 * when a letter arrives. It needs both the down and the up event of each modifier, or the modifier
 * stays set.
 */
using System.Collections.Generic;
using System.Windows.Input;
using solmetix.Log;

namespace solmetix.Utilities
{
    public class KbdInput3Handler : ILogSource
    {
        public string ModuleName
        {
            get
            {
                return "KbdInput3Handler";
            }
        }

        /// <summary>
        /// Flag values are powers of two, so any set of modifiers ORs into one byte and fills bits
        /// 8 and up of a packed key.
        /// </summary>
        [System.Flags]
        public enum HotkeyType {Ctrl=1,Alter=2,Shift=4,Win=8}
        HotkeyType Hotkey { get; set; }
        /// <summary>
        /// Keys are the modifier flags shifted left 8, ORed with the low byte of the letter's Key
        /// value.
        /// </summary>
        private ThreadSafeDictionary<uint, System.Action> _hotkeyMapping = new ThreadSafeDictionary<uint, System.Action>();

        public KbdInput3Handler ()
        {
        }

        /// <summary>
        /// Only the last letter in the list is kept, and keys that are neither letters nor
        /// modifiers are ignored.
        /// </summary>
        public int AddHotkey(List<Key> keyCombinaiton, System.Action action)
        {
            HotkeyType hotkeyType = 0;
            uint key = 0;
            foreach(var item in keyCombinaiton)
            {
                if(item>=Key.A && item <=Key.Z)
                {
                    key = (uint)item & 0xFF;
                }
                else
                {
                    switch(item)
                    {
                        case Key.LWin:
                        case Key.RWin:
                            hotkeyType |= HotkeyType.Win;
                            break;
                        case Key.LeftCtrl:
                        case Key.RightCtrl:
                            hotkeyType |= HotkeyType.Ctrl;
                            break;
                        case Key.LeftShift:
                        case Key.RightShift:
                            hotkeyType |= HotkeyType.Shift;
                            break;
                        case Key.LeftAlt:
                        case Key.RightAlt:
                            hotkeyType |= HotkeyType.Alter;
                            break;
                        default:
                            break;
                    }
                }
            }
            // With Ctrl and Shift, hotkeyType is 1|4 = 5, so the key is 0x500 ORed with the low
            // byte of the letter.
            key = ((uint)hotkeyType << 8 ) | (key & 0xFF);
            // A combination that is already bound has its action replaced.
            _hotkeyMapping.AddOrUpdate(key, action);
            // Always returns 0.
            return 0;
        }

        /// <summary>
        /// Left and right variants share one flag, so releasing either one clears it.
        /// </summary>
        public void UpdateKeyBinding(HotkeyType key, bool isDown)
        {
            if(isDown)
                Hotkey |= key;
            else
                Hotkey &= ~key;
        }

        public bool KeyProc(Key key, bool isDown)
        {
            CLogger.DEBUG_KBD(ModuleName, "key:{0:X8},down:{1}", new object[] { (uint)key, (isDown?1:0) });
            bool ret = false;
            // A letter is matched on both key down and key up; a bound action runs only on key down.
            if(key >= Key.A && key <= Key.Z)
            {
                // Same packing as AddHotkey, using the modifiers held now.
                uint hotkey = (((uint)Hotkey) << 8) | ((uint)key ) &0xFF;
                if(_hotkeyMapping.TryGetValue(hotkey,out var action))
                {
                    ret = true;
                    if(isDown)
                        action?.Invoke();
                }
            }
            else
            {
                // Modifier keys always return true, whether down or up.
                switch(key)
                {
                    case Key.LWin:
                    case Key.RWin:
                        UpdateKeyBinding(HotkeyType.Win, isDown);
                        ret =true;
                        break;
                    case Key.LeftCtrl:
                    case Key.RightCtrl:
                        UpdateKeyBinding(HotkeyType.Ctrl, isDown);
                        ret =true;
                        break;
                    case Key.LeftShift:
                    case Key.RightShift:
                        UpdateKeyBinding(HotkeyType.Shift, isDown);
                        ret =true;
                        break;
                    case Key.LeftAlt:
                    case Key.RightAlt:
                        UpdateKeyBinding(HotkeyType.Alter, isDown);
                        ret =true;
                        break;
                    default:
                        break;
                }
            }
            return ret;
        }
    }
}
