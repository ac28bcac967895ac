/*
 * Tracks the UI language as an index into a fixed table of rows, each holding four codes in
 * LangType order. LoadPreferredUILanguage sets that index from a per-user registry value when one
 * is present and also switches the current thread's UI culture. Otherwise it matches the thread's
 * three-letter Windows language name and leaves the culture alone. The two properties read columns
 * of the selected row, so they reflect the last load and show the first row until then.
 */
using common;
using Microsoft.Win32;
using System.Threading;
using solmetix.definitions;
using System;
using Microsoft.Extensions.DependencyInjection;

namespace solmetix.Utilities
{
    public class Lang
    {
        /// <summary>
        /// Column order must match LangType, because the properties and lookups index each row by
        /// casting the enum to int.
        /// </summary>
        private static string[][] _qualifiedLanguages = new string[][] {
            new string[]{ "en", "en-us", "en-us", "ENU"},  // English
            new string[]{ "de", "de-de", "de", "DEU"},  // German
            new string[]{ "es", "es-es", "es", "ESN"},  // Spanish
            new string[]{ "fr", "fr-fr", "fr", "FRA"},  // French
            new string[]{ "it", "it-it", "it", "ITA"},  // Italian
            new string[]{ "jp", "ja-jp", "ja", "JPN"},  // Japanese
            new string[]{ "kr", "ko-kr", "ko", "KOR"},  // Korean
            new string[]{ "po", "pt-br", "pt-br", "PTB"},  // Portuguese BR 
            new string[]{ "zh-tw", "zh-tw", "zh-tw", "CHT"},  // Traditional Chinese
            new string[]{ "zh-cn", "zh-cn", "zh-cn", "CHS"},  // Simplified Chinese
            new string[]{ "ru", "ru-ru", "en", "RUS"}, // Russian
            new string[]{ "nl", "nl-nl", "nl", "NLD"},  // Dutch
        };
        /// <summary>
        /// Row chosen by the last successful match; it stays 0, the "en" row, until
        /// LoadPreferredUILanguage finds one.
        /// </summary>
        private static int _currentLanguageIdx = 0;

        public enum LangType
        {
            StCode,
            CultureCode,
            ZendeskCode,
            Win3LetterCode
        }

        public static string PreferredUILanguage => _qualifiedLanguages[_currentLanguageIdx][(int)LangType.StCode];

        public static string SupportLanguageCode => _qualifiedLanguages[_currentLanguageIdx][(int)LangType.ZendeskCode];

        public static string LoadPreferredUILanguage()
        {
            // The method returns the raw registry string, or this empty string when the value is
            // absent and the culture fallback runs.
            string language = "";
            using (CRegistry strReg = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
            {
                if (strReg.ExistValue("PrefUILanguage"))
                {
                    language = strReg.GetStringValue("PrefUILanguage");
                    string cultureCode = string.Empty;
                    // When nothing matches, langIdx ends equal to the table length, so the check
                    // below keeps the current index. An unknown value such as "xx" keeps the
                    // previous language and also leaves the culture unchanged.
                    int langIdx = 0;
                    foreach (var langs in _qualifiedLanguages)
                    {
                        if (language.Equals(langs[(int)LangType.StCode], StringComparison.InvariantCultureIgnoreCase))
                        {
                            cultureCode = langs[(int)LangType.CultureCode];
                            break;
                        }
                        langIdx++;
                    }
                    if (langIdx < _qualifiedLanguages.Length)
                    {
                        _currentLanguageIdx = langIdx;
                    }
                    if (cultureCode.Length > 0)
                    {
                        // Only the current thread's UI culture changes; other threads keep theirs.
                        Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo(cultureCode);
                    }
                }
                else
                {
                    // The fallback compares against the Win3LetterCode column, so a German UI
                    // culture reports "DEU" and selects row 1.
                    var threeLetterCode = Thread.CurrentThread.CurrentUICulture.ThreeLetterWindowsLanguageName;
                    var idx = 0;
                    foreach (var langs in _qualifiedLanguages)
                    {
                        if (threeLetterCode.Equals(langs[(int)LangType.Win3LetterCode], StringComparison.InvariantCultureIgnoreCase))
                        {
                            break;
                        }
                        ++idx;
                    }
                    if (idx < _qualifiedLanguages.Length)
                    {
                        _currentLanguageIdx = idx;
                    }
                }
            }
            return language;
        }
    }
}
