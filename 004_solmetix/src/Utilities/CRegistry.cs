/*
 * Wraps one registry hive and a current key path so callers can read, write and delete values and
 * subkeys under that path, getting bool results instead of exceptions. The constructor picks the
 * hive root and calls SetRootPath, which creates the path if it is missing. Every later operation
 * reopens the key at the stored path, writable for changes and read-only for queries, and disposes
 * it before returning. SetSubKey lengthens the stored path, so calls after it act on the new child
 * key. Failures are caught, written to the console and returned as false, and the typed getters
 * fall back to defaults.
 */
using System;
using System.Collections.Generic;
using Microsoft.Win32;
using System.Security;

namespace solmetix.Utilities
{
    public class CRegistry : IDisposable
    {
        /// <summary>
        /// Only these four hives are accepted; any other RegistryHive value, such as
        /// PerformanceData, throws before a path is stored.
        /// </summary>
        public CRegistry(RegistryHive hive, string rootPath)
        {
            switch (hive)
            {
                case RegistryHive.LocalMachine:
                    reg = Microsoft.Win32.Registry.LocalMachine;
                    break;
                case RegistryHive.CurrentUser:
                    reg = Microsoft.Win32.Registry.CurrentUser;
                    break;
                case RegistryHive.Users:
                    reg = Microsoft.Win32.Registry.Users;
                    break;
                case RegistryHive.ClassesRoot:
                    reg = Microsoft.Win32.Registry.ClassesRoot;
                    break;
                default:
                    {
                        throw new Exception(string.Format("unsupport type {0}", hive));
                    }
            }
            path = rootPath;
            // Passing create as true makes construction create the root path when it is absent.
            // The bool result is ignored, so a key that could not be created shows up only as
            // later failed operations.
            SetRootPath(path, true);
        }

        /// <summary>
        /// Console reporter used by GetSubKeys. IO errors print only the HResult, permission errors
        /// print a fixed line, and anything else prints the exception message, each prefixed with
        /// the module name in brackets.
        /// </summary>
        void ShowRelatedMessages(Exception ex, string modulaName)
        {
            string preFix = "[" + modulaName + "] ";
            if (ex is System.IO.IOException)
            {
                Console.WriteLine(preFix + string.Format("io error:{0}", ex.HResult));
            }
            else if (ex is System.UnauthorizedAccessException || ex is SecurityException)
            {
                Console.WriteLine(preFix + "don't have permission");
            }
            else
            {
                Console.WriteLine(preFix + ex.Message);
            }
        }

        /// <summary>
        /// The path is recorded first, so later calls target it even when this returns false. A
        /// read-only open tests whether the key exists, and CreateSubKey runs only if it is absent
        /// and create is true. Returns true when the key existed or was created; permission
        /// failures are printed, while other creation failures are swallowed and give false.
        /// </summary>
        public bool SetRootPath(string path, bool create)
        {
            this.path = path;
            bool exist;
            using (RegistryKey existing = reg.OpenSubKey(path, false))
            {
                exist = (existing != null);
            }

            if (!exist && create)
            {
                try
                {
                    // The handle from CreateSubKey is disposed at once, since only the key's
                    // existence matters here.
                    reg.CreateSubKey(path)?.Dispose();
                    exist = true;
                }
                catch (Exception ex)
                {
                    if (ex is System.UnauthorizedAccessException || ex is SecurityException)
                    {
                        Console.WriteLine("don't have permission");
                    }
                }
            }

            return exist;
        }

        /// <summary>
        /// Same as the two-argument form with create set to true.
        /// </summary>
        public bool SetRootPath(string path)
        {
            return SetRootPath(path, true);
        }

        /// <summary>
        /// create sub key
        /// </summary>
        /// <param name="key"></param>
        public bool SetSubKey(string key)
        {
            // Opens the current path writable and creates the child, or opens it if it already
            // exists. It then appends "\\" + key to path, so with path "A" and key "B" the path
            // becomes "A\B" and a second SetSubKey nests deeper. The path changes only on success.
            bool ret = false;
            try
            {
                using (RegistryKey regRoot = reg.OpenSubKey(path, true))
                {
                    if (regRoot == null)
                    {
                        throw new Exception("can't open sub key");
                    }

                    regRoot.CreateSubKey(key, true)?.Dispose();
                    path += "\\" + key;
                    ret = true;
                }
            }
            catch (Exception ex)
            {
                if (ex is System.IO.IOException)
                {
                    Console.WriteLine("key already delete");
                }
                else if (ex is System.UnauthorizedAccessException || ex is SecurityException)
                {
                    Console.WriteLine("don't have permission");
                }
                else
                {
                    Console.WriteLine(ex.Message);
                }
            }

            return ret;
        }

        public bool GetSubKeys(out List<string> keys)
        {
            // keys is always a fresh list, left empty on failure. It receives only the immediate
            // child key names, and the result is true only when the current path could be opened.
            bool ret = false;
            keys = new List<string>();
            try
            {
                using (RegistryKey regRoot = reg.OpenSubKey(path, false))
                {
                    if (regRoot == null)
                    {
                        throw new Exception("can't open sub key");
                    }

                    foreach (string s in regRoot.GetSubKeyNames())
                    {
                        keys.Add(s);
                    }
                }
                ret = true;
            }
            catch (Exception ex)
            {
                ShowRelatedMessages(ex, "GetSubKeys");
            }

            return ret;
        }

        public bool GetValue(string key, out object value)
        {
            // A missing value still returns true with value null, because RegistryKey.GetValue
            // returns null rather than throwing. False means the key itself could not be opened or
            // read. ExistValue and the typed getters rely on this difference.
            value = null;
            bool ret = false;
            try
            {
                using (RegistryKey regRoot = reg.OpenSubKey(path, false))
                {
                    if (regRoot == null)
                    {
                        throw new Exception("can't open sub key");
                    }
                    value = regRoot.GetValue(key);
                    ret = true;
                }
            }
            catch (Exception ex)
            {
                if (ex is System.IO.IOException)
                {
                    Console.WriteLine("key already delete");
                }
                else if (ex is System.UnauthorizedAccessException || ex is SecurityException)
                {
                    Console.WriteLine("don't have permission");
                }
                else
                {
                    Console.WriteLine(ex.Message);
                }
            }

            return ret;
        }

        /// <summary>
        /// The registry kind comes from the runtime type: a string is stored as String, a byte[] as
        /// Binary, and anything else as DWord. A value that cannot be stored as DWord throws inside
        /// the try and is returned as false.
        /// </summary>
        public bool SetVaue(string name, object value)
        {
            bool ret = false;
            try
            {
                using (RegistryKey regRoot = reg.OpenSubKey(path, true))
                {
                    if (regRoot == null)
                        throw new Exception("can't open root path");
                    RegistryValueKind kind = RegistryValueKind.DWord;
                    if (value is String)
                        kind = RegistryValueKind.String;
                    if (value is byte[])
                        kind = RegistryValueKind.Binary;
                    regRoot.SetValue(name, value, kind);
                    ret = true;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }

            return ret;
        }

        /// <summary>
        /// A missing name makes RegistryKey.DeleteValue throw, which is caught and returned as
        /// false.
        /// </summary>
        public bool DeleteValue(string name)
        {
            bool ret = false;
            try
            {
                using (RegistryKey regRoot = reg.OpenSubKey(path, true))
                {
                    if (regRoot == null)
                        throw new Exception("can't open root path");
                    regRoot.DeleteValue(name);
                    ret = true;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }

            return ret;
        }

        /// <summary>
        /// delSubTree is passed as RegistryKey.DeleteSubKey's throwOnMissingSubKey argument. With
        /// the default true, a missing key gives false; with false, a missing key counts as
        /// success. The key being deleted must have no subkeys of its own.
        /// </summary>
        public bool DeleteSubKey(string name, bool delSubTree = true)
        {
            bool ret = false;
            try
            {
                using (RegistryKey regRoot = reg.OpenSubKey(path, true))
                {
                    if (regRoot == null)
                        throw new Exception("can't open root path");
                    regRoot.DeleteSubKey(name, delSubTree);
                    ret = true;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }

            return ret;
        }

        /// <summary>
        /// Removes the child key together with all its descendants. With throwOnMissingSubKey
        /// false, a missing key counts as success.
        /// </summary>
        public bool DeleteSubKeyTree(string name, bool throwOnMissingSubKey = true)
        {
            bool ret = false;
            try
            {
                using (RegistryKey regRoot = reg.OpenSubKey(path, true))
                {
                    if (regRoot == null)
                        throw new Exception("can't open root path");
                    regRoot.DeleteSubKeyTree(name, throwOnMissingSubKey);
                    ret = true;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }

            return ret;
        }

        /// <summary>
        /// True only for a non-empty name whose value exists under the current path; a read failure
        /// and an absent value both give false.
        /// </summary>
        public bool ExistValue(string name)
        {
            try
            {
                if (string.IsNullOrEmpty(name))
                    return false;
                if (GetValue(name, out object v) == false || v == null)
                    return false;
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Disposes the hive root taken in the constructor; each operation has already disposed the
        /// subkey it opened.
        /// </summary>
        public void Dispose()
        {
            reg.Dispose();
        }

        /// <summary>
        /// An int greater than zero is true, and zero or a negative int is false. A missing value
        /// or any non-int type returns defValue, so a stored 2 gives true while a string "1" gives
        /// defValue.
        /// </summary>
        public bool GetBoolValue(string keyName, bool defValue = false)
        {
            var v = (object)null;
            if (GetValue(keyName, out v) && v != null)
            {
                if (v.GetType() != typeof(int)) return defValue;
                return ((int)v > 0);
            }

            return defValue;
        }

        /// <summary>
        /// Stores true as 1 and false as 0; SetVaue writes the boxed int as a DWord.
        /// </summary>
        public bool SetBoolValue(string keyName, bool value)
        {
            var v = (Object)0;
            if (value) v = (Object)1;
            return SetVaue(keyName, v);
        }

        /// <summary>
        /// Returns defValue when the value is missing or the key can't be read. The unboxing cast
        /// fails for non-int types such as a string or a long, and the catch returns defValue for
        /// those as well.
        /// </summary>
        public int GetDWordValue(string keyName, int defValue = 0)
        {
            var v = (object)null;
            if (!GetValue(keyName, out v) || v == null)
            {
                return defValue;
            }

            try
            {
                return (int)v;
            }
            catch
            {
                return defValue;
            }
        }

        /// <summary>
        /// The boxed int takes SetVaue's default DWord kind.
        /// </summary>
        public bool SetDWordValue(string keyName, int value)
        {
            var v = (Object)0;
            v = (Object)value;

            return SetVaue(keyName, v);
        }

        /// <summary>
        /// Returns an empty string for missing, unreadable or non-string values, so callers cannot
        /// tell a stored empty string from an absent one.
        /// </summary>
        public string GetStringValue(string keyName)
        {
            var v = (object)null;
            if (GetValue(keyName, out v) && v != null)
            {
                if (v.GetType() != typeof(string)) return "";
                return (string)v;
            }

            return "";
        }

        /// <summary>
        /// A string goes through SetVaue as the String kind. A null value makes
        /// RegistryKey.SetValue throw, and that comes back as false.
        /// </summary>
        public bool SetStringValue(string keyName, string value)
        {
            var v = (Object)0;
            v = (Object)value;
            return SetVaue(keyName, v);
        }

        /// <summary>
        /// Byte arrays are stored as Binary by SetVaue's type check.
        /// </summary>
        public bool SetBinaryValue(string keyName, byte[] value)
        {
            var v = (Object)0;
            v = (Object)value;
            return SetVaue(keyName, v);
        }

        /// <summary>
        /// Hive root chosen in the constructor; every OpenSubKey call starts from it.
        /// </summary>
        RegistryKey reg = null;
        /// <summary>
        /// Current key path relative to reg. SetRootPath sets it and SetSubKey lengthens it.
        /// </summary>
        string path = null;
    }
}
