/*
 * Wraps three WPF clipboard calls (setting text, reading Unicode text and placing a DataObjectEx)
 * in the same retry loop. Each attempt makes the call; one specific COM error code leads to an
 * awaited fixed delay and another try. Any other exception is logged through CLogger and ends the
 * loop at once. The methods share no state: only the per-call retry count and delay, which default
 * to the class constants, shape their timing.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Windows;
using solmetix.DragDrop;
using solmetix.Log;

namespace common.ClipboardHelper
{
    public class ClipboardUtil
    {
        /// <summary>
        /// Default number of attempts. With TIME_DELAY_MS it bounds the wait: 10 attempts failing
        /// with the retried code await 10 × 50 ms, about 500 ms, before giving up.
        /// </summary>
        public const int RETRY_COUNT = 10;
        public const int TIME_DELAY_MS = 50;

        /// <summary>
        /// It tries multiple times because clipboard APIs fail occasionally.
        /// </summary>
        public static async Task<bool> TrySetClipboardTextAsync(string text, int retryCount = RETRY_COUNT, int delayMs = TIME_DELAY_MS)
        {
            for (int i = 0; i < retryCount; ++i)
            {
                try
                {
                    System.Windows.Clipboard.SetText(text);
                    return true;
                }
                catch (COMException exception) when (exception.ErrorCode == -2147221040)
                {
                    // Only the filtered COM code reaches this delay, after which the loop tries
                    // again. A retryCount of zero or less skips the loop entirely and returns
                    // false.
                    await Task.Delay(delayMs);
                }
                catch (Exception exception)
                {
                    CLogger.LOG_ERR("CBUtil", "Failed to set text to clipboard. {0:X8},{1}", exception.HResult, exception.Message);
                    break;
                }
            }

            return false;
        }

        public static async Task<string> TryGetClipboardTextAsync(int retryCount = RETRY_COUNT, int delayMs = TIME_DELAY_MS)
        {
            // Stays empty when every attempt fails, so callers cannot tell a failed read from an
            // empty clipboard.
            string text = string.Empty;
            for (int i = 0; i < retryCount; ++i)
            {
                try
                {
                    text = System.Windows.Clipboard.GetText(TextDataFormat.UnicodeText);
                    return text;
                }
                catch (COMException exception) when (exception.ErrorCode == -2147221040)
                {
                    await Task.Delay(delayMs);
                }
                catch (Exception exception)
                {
                    CLogger.LOG_ERR("CBUtil", "Failed to get text from clipboard. {0:X8},{1}",  exception.HResult, exception.Message);
                    break;
                }
            }

            return text;
        }

        public static async Task<bool> TrySetDataObjectAsync(DataObjectEx dataObject, int retryCount = RETRY_COUNT, int delayMs = TIME_DELAY_MS)
        {
            for (int i = 0; i < retryCount; ++i)
            {
                try
                {
                    System.Windows.Clipboard.SetDataObject(dataObject);
                    return true;
                }
                catch (COMException exception) when (exception.ErrorCode == -2147221040)
                {
                    await Task.Delay(delayMs);
                }
                catch (Exception exception)
                {
                    CLogger.LOG_ERR("CBUtil", "Failed to set data object to clipboard. {0:X8},{1}", exception.HResult, exception.Message);
                    break;
                }
            }

            return false;
        }
    }
}
