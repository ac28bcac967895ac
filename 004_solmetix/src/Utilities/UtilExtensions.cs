using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Windows;

namespace solmetix.Utilities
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
		/// Connects to the specified endpoint. Unlike the standard connect() method,
		/// doesn't block for a long time.
		/// </summary>
		/// <param name="endpoint">Endpoint to connect to.</param>
		/// <param name="timeout">The connect timeout in milliseconds.</param>
		public static int Connect(this Socket socket, EndPoint endpoint, int timeout)
		{
			int ret = 0;
			IAsyncResult result = socket.BeginConnect(endpoint, null, null);
			// Waits at most timeout ms; on timeout the socket is closed, so it cannot be reused,
			// and TimedOut is returned. Success returns 0; EndConnect rethrows connect errors.
			bool success = result.AsyncWaitHandle.WaitOne(timeout, true);
			if (success)
			{
				socket.EndConnect(result);
			}
			else
			{
				socket.Close();
				ret = (int)SocketError.TimedOut;
			}
			return ret;
		}

		/// <summary>
		/// A wrapped extension method to catch any exception while trying finding an collection.
		/// </summary>
		public static T TryFinding<T>(this List<T> list, Predicate<T> func, T defaultValue)
		{
			try
			{
				// Find returns default(T) when nothing matches; defaultValue is returned only if
				// the search throws.
				return list.Find(func);
			}
			catch (Exception)
			{
				// ignored
			}
			return defaultValue;
		}

		/// <summary>
		/// A wrapped extension method to catch any exception while trying finding an collection.
		/// </summary>
		public static T TryFinding<T>(this ObservableCollection<T> collection, Func<T, bool> func, T defaultValue)
		{
			try
			{
				// First throws when nothing matches, so defaultValue covers both no match and
				// errors.
				return collection.First(func);
			}
			catch (Exception)
			{
				// ignored
			}
			return defaultValue;
		}
	}
}
