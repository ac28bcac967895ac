using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Text.Json;
using solmetix.Utilities;

namespace common.Utilities
{
	public static class UtilExtensions
	{
		/// <summary>
		/// Convert registry data from int type to bool type.
		/// </summary>
		/// <param name="reg">The target registry value object.</param>
		/// <param name="keyName">The key of the target registry value.</param>
		/// <param name="defValue">Default value to be used if it is not existing.</param>
		/// <returns>The bool type of the target registry data.</returns>
		public static bool GetBoolValue(this CRegistry reg, string keyName, bool defValue = false)
		{
			object obj = null;

			if (reg.GetValue(keyName, out obj) && obj != null)
			{
				// Only an int value counts; any positive int is true, and other types return the
				// default.
				if (obj.GetType() == typeof(int))
					return (int)obj > 0;
			}

			return defValue;
		}

		/// <summary>
		/// Convert a bool type data to suitable data definition in the registry.
		/// </summary>
		/// <param name="reg">The target registry value object.</param>
		/// <param name="keyName">The key of the target registry value.</param>
		/// <param name="value">The bool type value to be converted.</param>
		/// <returns>True for successful updated the data, false for failed.</returns>
		public static bool SetBoolValue(this CRegistry reg, string keyName, bool value)
		{
			object result = 0;
			if (value)
				result = 1;

			return reg.SetVaue(keyName, result);
		}

		/// <summary>
		/// Read registry data as int type.
		/// </summary>
		/// <param name="reg">The target registry value object.</param>
		/// <param name="keyName">The key of the target registry value.</param>
		/// <param name="defValue">Default value to be used if it is not existing.</param>
		/// <returns>The int type of the target registry data.</returns>
		public static int GetDWordValue(this CRegistry reg, string keyName, int defValue = 0)
		{
			object obj = null;

			if (reg.GetValue(keyName, out obj) && obj != null)
				try
				{
					// The unboxing cast throws for any non-int type, and that case falls back to
					// the default.
					return (int)obj;
				}
				catch
				{
					// ignored
				}

			return defValue;
		}

		/// <summary>
		/// Store an int type data in the registry.
		/// </summary>
		/// <param name="reg">The target registry value object.</param>
		/// <param name="keyName">The key of the target registry value.</param>
		/// <param name="value">The int type value to be stored.</param>
		/// <returns>True for successful updated the data, false for failed.</returns>
		public static bool SetDWordValue(this CRegistry reg, string keyName, int value)
		{
			object result = 0;
			result = value;

			return reg.SetVaue(keyName, result);
		}

		/// <summary>
		/// Read registry data as string type.
		/// </summary>
		/// <param name="reg">The target registry value object.</param>
		/// <param name="keyName">The key of the target registry value.</param>
		/// <returns>The string type of the target registry data, or an empty string.</returns>
		public static string GetStringValue(this CRegistry reg, string keyName)
		{
			object obj = null;

			if (reg.GetValue(keyName, out obj) && obj != null)
			{
				// Non-string values give an empty string, the same result as a missing key.
				if (obj.GetType() == typeof(string))
					return (string)obj;
			}

			return "";
		}

		/// <summary>
		/// Store a string type data in the registry.
		/// </summary>
		/// <param name="reg">The target registry value object.</param>
		/// <param name="keyName">The key of the target registry value.</param>
		/// <param name="value">The string type value to be stored.</param>
		/// <returns>True for successful updated the data, false for failed.</returns>
		public static bool SetStringValue(this CRegistry reg, string keyName, string value)
		{
			object result = 0;
			result = value;

			return reg.SetVaue(keyName, result);
		}

		/// <summary>
		/// Determines whether this instance begins with the character.
		/// </summary>
		/// <param name="str"></param>
		/// <param name="ch"></param>
		/// <returns>true if the value parameter occurs within this string, or if value is empty string; otherwise, false.</returns>
		public static bool StartsWith(this string str, char ch)
		{
			// The string overload compares using the current culture.
			var strTemp = char.ToString(ch);

			return str.StartsWith(strTemp);
		}

		/// <summary>
		/// Determines whether a specified character occurs within this string.
		/// </summary>
		/// <param name="str"></param>
		/// <param name="ch"></param>
		/// <returns>true if the value parameter occurs within this string, or if value is empty string; otherwise, false.</returns>
		public static bool Contains(this string str, char ch)
		{
			var strTemp = char.ToString(ch);

			return str.Contains(strTemp);
		}

		/// <summary>
		/// Split a string by delimiters.
		/// </summary>
		/// <param name="delimiters">A string of delimiters.</param>
		/// <returns></returns>
		public static string[] Split(this string str, string delimiters)
		{
			// The whole delimiters string is one separator, not a set of characters. "a;;b" split
			// by ";;" gives "a" and "b", and empty entries are kept.
			return str.Split(new string[] { delimiters }, StringSplitOptions.None);
		}

		/// <summary>
		/// Compares two paths.
		/// </summary>
		/// <param name="str"></param>
		/// <param name="str2"></param>
		/// <returns></returns>
		public static bool CompareAsPath(this string str, string str2)
		{
			// Backslash and slash count as the same separator, and segments are compared ignoring
			// case. "C:\Dir\" equals "c:/dir". Repeated separators produce empty segments that
			// must also line up, and "." or ".." are not resolved.
			bool result = true;

			//Trim trailing separators first.
			str = str.TrimEnd('\\', '/');
			str2 = str2.TrimEnd('\\', '/');

			string[] parts1 = str.Split('\\', '/');
			string[] parts2 = str2.Split('\\', '/');

			if (parts1.Length == parts2.Length)
			{
				for (int i = 0; i < parts1.Length; i++)
				{
					// ToLower uses the current culture.
					if (parts1[i].ToLower() != parts2[i].ToLower())
					{
						result = false;
						break;
					}
				}
			}
			else
			{
				result = false;
			}

			return result;
		}

		/// <summary>
		/// Extensions to Queue.
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="q"></param>
		/// <param name="obj"></param>
		/// <returns>true when there is something in the queue to dequeue; otherwise, return false.</returns>
		/// <remarks>Avoid exceptions when you try to dequeue something from the Queue when it is empty.</remarks>
		public static bool TryDequeue<T>(this Queue<T> q, out T obj)
		{
			obj = default;

			if (q.Count > 0)
			{
				obj = q.Dequeue();

				return true;
			}
			else
			{
				return false;
			}
		}

		/// <summary>
		/// Compare the Windows version.
		/// </summary>
		/// <param name="os"></param>
		/// <param name="major"></param>
		/// <param name="minor"></param>
		/// <param name="build"></param>
		/// <param name="revision"></param>
		/// <returns>true if the version of the operation system is equal or greater than the specified version.</returns>
		public static bool IsWindowsVersionAtLeast(this OperatingSystem os, int major, int minor = 0, int build = 0, int revision = 0)
		{
			// A zero minor, build or revision is the lowest value of that part. (10) holds on
			// 10.0.19045, and (6, 2) holds on 6.3.
			if (major > os.Version.Major) return false;
			if (major < os.Version.Major) return true;

			if (minor >= 0)
			{
				if (minor > os.Version.Minor) return false;
				if (minor < os.Version.Minor) return true;
			}

			if (build >= 0)
			{
				if (build > os.Version.Build) return false;
				if (build < os.Version.Build) return true;
			}

			if (revision > 0)
			{
				if (revision > os.Version.Revision) return false;
				if (revision < os.Version.Revision) return true;
			}

			return true;
		}

		/// <summary>
		/// Extends to Socket to add a timeout parameter to Connect().
		/// </summary>
		/// <param name="socket"></param>
		/// <param name="endpoint"></param>
		/// <param name="timeout"></param>
		/// <returns>10060 if timed out.</returns>
		public static int Connect(this Socket socket, EndPoint endpoint, int timeout)
		{
			// Returns 0 once connected, or 10060 if the wait expires; the socket is then closed
			// and cannot be reused. A refused connection throws from EndConnect instead of
			// returning a code.
			int result = 0;
			var result2 = socket.BeginConnect(endpoint, null, null);

			if (result2.AsyncWaitHandle.WaitOne(timeout, true))
			{
				socket.EndConnect(result2);
			}
			else
			{
				socket.Close();
				result = 10060;
			}

			return result;
		}

		/// <summary>
		/// Extends to List to avoid exception when calling Find().
		/// </summary>
		/// <param name="list"></param>
		/// <param name="func"></param>
		/// <param name="defaultValue"></param>
		/// <returns></returns>
		public static T TryFinding<T>(this List<T> list, Predicate<T> func, T defaultValue = default)
		{
			// Find returns default(T) when nothing matches. defaultValue is returned only when
			// Find throws, for example on a null predicate.
			try
			{
				return list.Find(func);
			}
			catch (Exception)
			{
				return defaultValue;
			}
		}

		/// <summary>
		/// Extends to ObservableCollection to avoid exception when calling Find().
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="collection"></param>
		/// <param name="func"></param>
		/// <param name="defaultValue"></param>
		/// <returns></returns>
		public static T TryFinding<T>(this ObservableCollection<T> collection, Func<T, bool> func, T defaultValue = default)
		{
			try
			{
				// First throws when nothing matches, so here defaultValue covers the no-match
				// case. Exceptions from the predicate are swallowed too.
				return collection.First(func);
			}
			catch (Exception)
			{
				return defaultValue;
			}
		}

		/// <summary>
		/// The comparison is strictly less than: a gap equal to the tolerance is unequal. With the
		/// default tolerance, 1.05 vs 1.0 is equal and 1.2 vs 1.0 is not. A null operand is never
		/// equal.
		/// </summary>
		public static bool BeEqualTo(this double f1, double? f2, double tolerance = 0.1d)
		{
			if (f2 == null) return false;

			return (Math.Abs(f1 - (double)f2) < tolerance);
		}

		public static bool BeEqualTo(this double f1, int? n2, double tolerance = 0.1d)
		{
			if (n2 == null) return false;

			return (Math.Abs(f1 - (double)n2) < tolerance);
		}

		/// <summary>
		/// Move to next enum value.
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="enumValue"></param>
		/// <param name="cycle">'True' to cycle once last value has been hit; otherwise, no cycle.</param>
		/// <returns></returns>
		public static T MoveNext<T>(this T enumValue, bool cycle = false) where T : Enum
		{
			// Values come in GetValues order, sorted by underlying value. IndexOf returns the
			// first member that shares a value. Without cycle, the last value maps to itself.
			T[] values = (T[])Enum.GetValues(typeof(T));
			int index = Array.IndexOf(values, enumValue);
			int nextIndex = index + 1;

			if (nextIndex >= values.Length)
			{
				if (cycle == true)
				{
					index = 0;
				}
			}
			else
			{
				index = nextIndex;
			}

			return values[index];
		}

		/// <summary>
		/// Move to previous enum value.
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="enumValue"></param>
		/// <param name="cycle">'True' to cycle once first value has been hit; otherwise, no cycle.</param>
		/// <returns></returns>
		public static T MovePrevious<T>(this T enumValue, bool cycle = false) where T : Enum
		{
			// Without cycle, the first value maps to itself; with cycle, it maps to the last.
			T[] values = (T[])Enum.GetValues(typeof(T));
			int index = Array.IndexOf(values, enumValue);
			int nextIndex = index - 1;

			if (nextIndex < 0)
			{
				if (cycle == true)
				{
					index = values.Length - 1;
				}
			}
			else
			{
				index = nextIndex;
			}

			return values[index];
		}

		public static JsonElement FirstOrDefault(this JsonElement je, Predicate<JsonElement> predicate)
		{
			// default(JsonElement) has ValueKind Undefined. That is what callers get for a
			// non-array, a null predicate or no match.
			var result = default(JsonElement);

			if (je.ValueKind == JsonValueKind.Array)
			{
				var enumerator = je.EnumerateArray();
				while (enumerator.MoveNext() == true)
				{
					if (predicate?.Invoke(enumerator.Current) == true)
					{
						result = enumerator.Current;
						break;
					}
				}
			}

			return result;
		}

		public static IEnumerable<JsonElement> FindCollection(this JsonElement je, Predicate<JsonElement> predicate)
		{
			// Returns an empty list for a non-array or a null predicate.
			var result = new List<JsonElement>();

			if (je.ValueKind == JsonValueKind.Array)
			{
				var enumerator = je.EnumerateArray();
				while (enumerator.MoveNext() == true)
				{
					if (predicate?.Invoke(enumerator.Current) == true)
					{
						result.Add(enumerator.Current);
					}
				}
			}

			return result;
		}

		/// <summary>
		/// Position rect with center alignment.
		/// </summary>
		/// <param name="rectTarget"></param>
		/// <param name="rectSource"></param>
		/// <returns></returns>
		public static Rectangle RepositionCenter(this Rectangle rectTarget, Rectangle rectSource)
		{
			// A zero-sized target returns the source unchanged. Only X and Y move; the size is
			// kept. A source larger than the target aligns to the target's left or top edge.
			// Target X 0 and width 100 with source width 40 gives X 30; odd gaps round down.
			if (rectTarget.Width == 0 || rectTarget.Height == 0) return rectSource;

			if (rectSource.Width >= rectTarget.Width)
			{
				rectSource.X = rectTarget.X;
			}
			else
			{
				rectSource.X = rectTarget.X + (rectTarget.Width - rectSource.Width) / 2;
			}

			if (rectSource.Height >= rectTarget.Height)
			{
				rectSource.Y = rectTarget.Y;
			}
			else
			{
				rectSource.Y = rectTarget.Y + (rectTarget.Height - rectSource.Height) / 2;
			}

			return rectSource;
		}
	}
}
