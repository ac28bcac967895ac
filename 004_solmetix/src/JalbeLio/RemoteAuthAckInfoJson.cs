/*
 * Wraps a JSON reply that carries feature flags, display counts, tokens and session identifiers,
 * and maps each key to a property that reads or writes the base class's node. Many flags are read
 * through the boolean helper with false as the fallback and then reported as 1 or 0. As a result,
 * those int? getters never yield null even though their setters store the raw int. Other keys read
 * as null when absent, and a few use helper fallbacks such as -1 or "". usbOp takes either decimal
 * or "0x"-prefixed hex text.
 */
using solmetix.Utilities;
using System;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace solmetix.JalbeLio
{
    public class RemoteAuthAckInfoJson : JsonInfoExt
    {
        public RemoteAuthAckInfoJson(string jstr) : base(jstr) { }
        /// <summary>
        /// Yields 1 when the helper reads true, otherwise 0, so a missing file64 gives 0 and never
        /// null.
        /// </summary>
        public int? File64 { get { return (GetBooleanValue(_jsonNode?["file64"], false) ? 1 : 0); } set { _jsonNode["file64"] = value; } }
        public int? AckWithJson { get { return _jsonNode?["ackWithJson"]?.GetValue<int>(); } set { _jsonNode["ackWithJson"] = value; } }
        public int? MultiSession { get { return _jsonNode?["multiSession"]?.GetValue<int>(); } set { _jsonNode["multiSession"] = value; } }
        public int? MultiVideoStream { get { int temp = (GetBooleanValue(_jsonNode?["multiVideoStream"], false) ? 1 : 0); return temp; } set { _jsonNode["multiVideoStream"] = value; } }
        public uint? DisplayCount { get { return _jsonNode?["displayCount"]?.GetValue<uint>(); } set { _jsonNode["displayCount"] = value; } }
        public uint? ActiveDisplayID { get { return _jsonNode?["activeDisplayID"]?.GetValue<uint>(); } set { _jsonNode["activeDisplayID"] = value; } }
        public int? MultiVideoType { get { int temp = (GetBooleanValue(_jsonNode?["multiVideoType"], false) ? 1 : 0); return temp; } set { _jsonNode["multiVideoType"] = value; } }
        public int? HideBubble { get { int temp = (GetBooleanValue(_jsonNode?["hideBubble"], false) ? 1 : 0); return temp; } set { _jsonNode["hideBubble"] = value; } }
        public string PermissionToken { get { return _jsonNode?["permissionToken"]?.GetValue<string>(); } set { _jsonNode["permissionToken"] = value; } }
        public int? KbdInput2 { get { int temp = (GetBooleanValue(_jsonNode?["kbdInput2"], false) ? 1 : 0); return temp; } set { _jsonNode["kbdInput2"] = value; } }
        /// <summary>
        /// -1 is the fallback passed in, which keeps an absent penMode apart from a stored 0.
        /// </summary>
        public int PenMode { get { return (int)GetInt64Value(_jsonNode?["penMode"], -1); } set { _jsonNode["penMode"] = value; } }
        public int SosPrivilegeState { get { return (int)GetInt64Value(_jsonNode?["sosPrivilegeState"], -1); } set { _jsonNode["sosPrivilegeState"] = value; } }
        public int? FileCP { get { int temp = (GetBooleanValue(_jsonNode?["fileCP"], false) ? 1 : 0); return temp; } set { _jsonNode["fileCP"] = value; } }
        public int? FileDrag { get { int temp = (GetBooleanValue(_jsonNode?["fileDrag"], false) ? 1 : 0); return temp; } set { _jsonNode["fileDrag"] = value; } }
        /// <summary>
        /// Unlike the neighbouring flags, remoteUSB is exposed directly as a bool.
        /// </summary>
        public bool RemoteUSB { get { return GetBooleanValue(_jsonNode?["remoteUSB"], false); } set { _jsonNode["remoteUSB"] = value; } }
        public int USBOp
        {
            get
            {
                // Stays 0 when the key is missing or its text cannot be parsed.
                int value = 0;
                int frBase = 10;
                if (_jsonNode?["usbOp"] != null)
                {
                    // ToString gives the bare text of a string value or the digits of a number, so
                    // both "0x1F" and 31 reach the parser.
                    string inTemp = _jsonNode?["usbOp"].ToString();
                    // Only a lowercase "0x" prefix switches to hex. For example, "0x1F" becomes
                    // "1F" in base 16 and reads as 31, while "0X1F" fails in base 10 and reads as
                    // 0.
                    if (inTemp.StartsWith("0x"))
                    {
                        inTemp = inTemp.Substring(2);
                        frBase = 16;
                    }
                    try
                    {
                        // In base 16 up to eight hex digits are accepted as a 32-bit pattern, so
                        // "0xFFFFFFFF" reads as -1. Format and overflow errors land in the catch
                        // and leave value at 0.
                        value = Convert.ToInt32(inTemp, frBase);
                    }
                    catch (Exception) { }
                }
                return value;
            }
            // Written back as a number, not a string, so a later read parses the node's text form.
            set { _jsonNode["usbOp"] = value; }
        }
        public int? PpConfig { get { return _jsonNode?["ppConfig"]?.GetValue<int>(); } set { _jsonNode["ppConfig"] = value; } }
        /// <summary>
        /// Read as an integer with 0 as the fallback and returned as its decimal text, so a missing
        /// key reads as "0".
        /// </summary>
        public string EncoderProfile { get { return (GetInt64Value(_jsonNode?["encoderProfile"], 0)).ToString(); } set { _jsonNode["encoderProfile"] = value; } }
        public string SessionKey { get { return _jsonNode?["sessionKey"]?.GetValue<string>(); } set { _jsonNode["sessionKey"] = value; } }
        public string SessionPermission { get { return _jsonNode?["sessionPermission"]?.GetValue<string>(); } set { _jsonNode["sessionPermission"] = value; } }
        public string FileSessionID { get { return _jsonNode?["fileSessionID"]?.GetValue<string>(); } set { _jsonNode["fileSessionID"] = value; } }
        public string FeatureOp { get { return _jsonNode?["featureOp"]?.GetValue<string>(); } set { _jsonNode["featureOp"] = value; } }
        public string SessionNotification { get { return _jsonNode?["session_notification"]?.GetValue<string>(); } set { _jsonNode["session_notification"] = value; } }
        public string FeatureVersion { get { return _jsonNode?["featureVersion"]?.GetValue<string>(); } set { _jsonNode["featureVersion"] = value; } }
        public int? Error { get { return _jsonNode?["error"]?.GetValue<int>(); } set { _jsonNode["error"] = value; } }
        public string Message { get { return _jsonNode?["message"]?.GetValue<string>(); } set { _jsonNode["message"] = value; } }
        /// <summary>
        /// Uses the string helper with "" as the fallback, unlike the other string getters here,
        /// which return null.
        /// </summary>
        public string FeatureAR { get { return GetStringValue(_jsonNode?["featureAR"], ""); } set { _jsonNode["featureAR"] = value; } }
    }
}
