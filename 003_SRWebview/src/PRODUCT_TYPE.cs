/*
 * Maps a product code string onto one of a fixed set of upper-case product codes, and onto the WPF
 * pack URI of that product's icon. Both methods upper-case their input before comparing, so
 * matching ignores case. Both fall back to STB when nothing matches.
 */
namespace SRWebview
{
    public class PRODUCT_TYPE
    {

        public static string STB = "STB00";

        public static string SLTRD = "SLTRD00";

        public static string STL = "STL00";

        public static string EJRD = "EJRD00";

        public static string STE = "STE00";

        public static string RMOP = "RMOP00";

        public static string RMRD = "RMRD00";

        public static string CSRD = "CSRD00";

        public static string UNKNONW = "unknown";


        /// <summary>
        /// Returns the matching constant rather than the input, so "ejrd00" yields "EJRD00". A null
        /// argument throws at ToUpper.
        /// </summary>
        public static string Parse(string productCode)
        {
            string productCode2 = productCode.ToUpper();

            if (productCode2 == STB)
            {
                return STB;
            }
            else if (productCode2 == SLTRD)
            {
                return SLTRD;
            }
            else if (productCode2 == STL)
            {
                return STL;
            }
            else if (productCode2 == EJRD)
            {
                return EJRD;
            }
            else if (productCode2 == RMOP)
            {
                return RMOP;
            }
            else if (productCode2 == RMRD)
            {
                return RMRD;
            }
            else if (productCode2 == CSRD)
            {
                return CSRD;
            }
            else if (productCode2 == STE)
            {
                return STE;
            }
            else
            {
                // Any unrecognised code, including an empty string, becomes STB. For example,
                // "XYZ" returns "STB00".
                return STB;
            }
        }

        /// <summary>
        /// Looks up the upper-cased code in the same constant set that Parse uses. For example,
        /// "rmrd00" resolves to the IRISServ_RMM.ico resource.
        /// </summary>
        public static string ToIconPath(string productCode)
        {
            string productCode2 = productCode.ToUpper();

            // The map is rebuilt on every call, and its keys are read from the static fields at
            // that moment.
            var dictionary = new System.Collections.Generic.Dictionary<string, string>
            {
                { PRODUCT_TYPE.STB, "pack://application:,,,/Resources/IRISServ_Biz.ico" },
                { PRODUCT_TYPE.SLTRD, "pack://application:,,,/Resources/IRISServ_SLTRD.ico" },
                { PRODUCT_TYPE.STL, "pack://application:,,,/Resources/IRISServ.ico" },
                { PRODUCT_TYPE.EJRD, "pack://application:,,,/Resources/IRISServ_EJRD.ico" },
                { PRODUCT_TYPE.STE, "pack://application:,,,/Resources/IRISServ_STEOP.ico" },
                { PRODUCT_TYPE.RMOP, "pack://application:,,,/Resources/IRISServ_RMOP.ico" },
                { PRODUCT_TYPE.RMRD, "pack://application:,,,/Resources/IRISServ_RMM.ico" },
                { PRODUCT_TYPE.CSRD, "pack://application:,,,/Resources/IRISServ_CSRD.ico" }
            };

            if (dictionary.ContainsKey(productCode2))
            {
                return dictionary[productCode2];
            }
            else
            {
                // Unknown codes get the STB icon, matching Parse's fallback.
                return dictionary[STB];
            }
        }
    }
}
