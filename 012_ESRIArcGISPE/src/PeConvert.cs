/* Contains PeConvert class. */

using System;
using System.Globalization;

namespace ESRI.ArcGIS.PE
{
	/*========================================================================*/
	/*                                                                        */
	/*                               METHODS:                                 */
	/*                                                                        */
	/*========================================================================*/

    public class PeConvert
    {
        /// <summary>
        /// left selects the integer-side pattern in numfmt and right the fraction-side pattern;
        /// right is defined as the negation of left.
        /// </summary>
        private const bool left = true;
        private const bool right = !left;

        /// <summary>
        /// Returns ndig '0' characters, for example "000" for 3; a negative ndig makes PadRight
        /// throw ArgumentOutOfRangeException.
        /// </summary>
        private static String zeroes(int ndig)
        {
            String bufff = "";
            return bufff.PadRight(ndig, '0');
        }

        /// <summary>
        /// Builds a .NET custom-format fragment of ndig digit placeholders. On the integer side the
        /// '0' comes last, so numfmt(3, left) is "##0" and at least one integer digit always shows.
        /// On the fraction side the '0' comes first, so numfmt(3, right) is "0##" and at least one
        /// decimal always shows.
        /// </summary>
        private static String numfmt(int ndig, bool isLeft)
        {
            String bufff = "";
            if (isLeft)
                return (bufff.PadRight(ndig - 1, '#')) + ('0');
            else
                return ('0') + (bufff.PadRight(ndig - 1, '#'));
        }

        /// <summary>
        /// Returns the first character of the decimal separator of the given number format.
        /// </summary>
        /// <param name="ni"></param>
        /// <returns></returns>
        private static Char getDecimalSeparator(NumberFormatInfo ni)
        {
            return ni.NumberDecimalSeparator[0];
        }

        /// <summary>
        /// Formats dnum to at most nsigdigits significant digits in ni. It first formats in
        /// scientific notation to read the exponent (order), then reformats in fixed point with
        /// enough decimals for the requested digits. Trailing zeros are then trimmed, keeping one
        /// digit after the separator, and a "g" format takes over when fixed point would be too
        /// long.
        /// </summary>
        private static String dtoa(double dnum, int nsigdigits, NumberFormatInfo ni)
        {
            char ch_local_decimal = getDecimalSeparator(ni);
            // Special values come back as fixed ASCII text, whatever ni is.
            if (PeDouble.isNaN(dnum))
                return (String) "NaN";
            if (PeDouble.isPosInfinity(dnum))
                return (String) "+Inf";
            if (PeDouble.isNegInfinity(dnum))
                return (String) "-Inf";

            // Clamps the digit count to 1..16, so 0 becomes 1 and 20 becomes 16.
            if (nsigdigits <= 0) nsigdigits = 1;
            else if (nsigdigits > 16) nsigdigits = 16;

            String buff;
            String fmt;
            String s;
            int i, e;
			// A 16-digit request is first formatted with only 15 significant digits (ns_dig); the
			// check below decides whether the 16th digit is kept.
			bool hack16 = nsigdigits == 16 ? true : false;
            int order, nd_dig, ns_dig;
            ns_dig = nsigdigits - ((hack16) ? 1 : 0);
            nd_dig = ns_dig + 8;
            // With ns_dig at 15, this yields "#######0.0##############e+000": eight integer
            // placeholders, a culture separator, fifteen fraction placeholders and an exponent of
            // at least three signed digits.
            fmt = "{0:" + numfmt(nd_dig - ns_dig, left) + "." + numfmt(ns_dig, right) + "e+000}";
            buff = string.Format(ni, fmt, dnum);
            // Scans back from the third-last character to the exponent's sign; because the
            // exponent pattern writes at least three digits, the sign lies before them.
            for (e = buff.Length - 3; buff[e] != '+'
            && buff[e] != '-'; --e)
	    	{;}
            // Parses the exponent from its sign onward, so "+005" gives 5 and "-012" gives -12.
            order = atoi(buff.Substring(e));
            if (hack16)
            {
                // Moves e four characters left of the exponent sign. When order is below 12 and
                // those two characters are "00" or "99", the request drops to 15 digits, and the
                // later formats use that count.
                e = e - 4;	/* e index point to '.' */
                if (order < 12)
                {
                    if (buff.Substring(e, 2).Equals("00"))	/* ies.343211000e-xxx */
                        nsigdigits--;
                    else if (buff.Substring(e, 2).Equals("99"))	/* ies.99999999999e-xxx */
                        nsigdigits--;
                }
            }

            if (order < 0)
            { // fractional number
                // A negative exponent takes the fixed-point path with (nsigdigits - 1) - order
                // decimals; for example, 15 digits and order -3 give 17 decimals and a width of
                // 20.
                ns_dig = (nsigdigits - 1) + order * -1; /* order is negative */ 
                nd_dig = ns_dig + 3; /* room for leading integer 0 . */ 
                // Past 63 characters the fixed pattern is dropped for "g" formatting with
                // nsigdigits significant digits, for example "{0:g15}".
                if (nd_dig > 63)
                {
                    ns_dig = nsigdigits;
                    nd_dig = ns_dig + 8;
                    fmt = "{0:g" + ns_dig + "}";
                    buff = string.Format(ni, fmt, dnum);
                }
                else
                {
                    fmt = "{0:" + numfmt(nd_dig - ns_dig, left) + "." + numfmt(ns_dig, right) + "}";
                    buff = string.Format(ni, fmt, dnum);
                    // Trims trailing '0' characters one at a time; when the loop stops, i indexes
                    // the last character left.
                    for (i = buff.Length - 1;  i >= 0; --i)
                    {
                        if (buff[i] != '0')
                            break;
                        buff = buff.Substring(0, i);
                    }
                    // A separator left in last place gets one '0' back, so "0.000" trims to "0.0"
                    // and never to "0.".
                    if (buff[i] == ch_local_decimal)
                        buff += "0";
                    // Text longer than 24 characters, or any exponent below -9, is reformatted
                    // with exactly nsigdigits decimals, and that result is not trimmed.
                    if (buff.Length > 24 || order < -9) /* this is just too long */
                    {
                        ns_dig = nsigdigits;
                        nd_dig = ns_dig + 8;
                        fmt = "{0:" + numfmt(nd_dig - ns_dig, left) + "." + numfmt(ns_dig, right) + "}";
                        buff = string.Format(ni, fmt, dnum);
                    }
                }
                s = buff;
            }
            else /* number is >= 0.0 */
            {
                // For a non-negative exponent the decimals are nsigdigits - 1 - order; for
                // example, 16 digits and order 2 give 13 decimals and five integer placeholders.
                ns_dig = nsigdigits - 1 - order;
                if (ns_dig > -1)
                {
                    nd_dig = nsigdigits + 2;
                    fmt = "{0:" + numfmt(nd_dig - ns_dig, left) + "." + numfmt(ns_dig, right) + "}";
                    buff = string.Format(ni, fmt, dnum);
                    if (buff.IndexOf(ch_local_decimal) < 0)
                        buff += ch_local_decimal + "0";
                    for (i = buff.Length - 1; i >= 0; --i)
                    {
                        if (buff[i] != '0')
                            break;
                        buff = buff.Substring(0, i);
                    }
                    if (buff[i] == ch_local_decimal)
                        buff += "0";
                }
                else
                {
                    // Once order reaches nsigdigits, fixed point would need negative decimals, so
                    // "g" formatting is used; 16 digits and order 20 give "{0:g16}".
                    ns_dig = nsigdigits;
                    nd_dig = ns_dig + 8;
                    fmt = "{0:g" + ns_dig + "}";
                    buff = string.Format(ni, fmt, dnum);
                }

                s = buff;
            }

            return ((String)s.Trim());
        }

        /// <summary>
        /// Uses 16 digits and en-US separators, so the text does not depend on the current culture.
        /// </summary>
        public static String dtoa(double d)
        {
            CultureInfo ci_storage = new CultureInfo("en-US");
            return dtoa(d, 16, ci_storage.NumberFormat);
        }

        /// <summary>
        /// Uses the current culture, so the separator may be ',' rather than '.'.
        /// </summary>
        public static String dtoa_ld(double d)
        {
            return (dtoa(d, 16, CultureInfo.CurrentCulture.NumberFormat));
        }

        private static double atod(String s, NumberFormatInfo ni)
        {
            try
            {
                return Convert.ToDouble(s, ni);
            }
            catch (FormatException)
            {
                return double.NaN;
            }
        }

        /// <summary>
        /// Parses with en-US rules, the counterpart of dtoa(double).
        /// </summary>
        public static double atod(String s)
        {
            CultureInfo ci_storage = new CultureInfo("en-US");
            return atod(s, ci_storage.NumberFormat);
        }

        /// <summary>
        /// Parses with the current culture, the counterpart of dtoa_ld.
        /// </summary>
        public static double atod_ld(String s)
        {
            return (atod(s, CultureInfo.CurrentCulture.NumberFormat));
        }

        /// <summary>
        /// Parses like C's atoi: null, empty or all-blank input gives 0, leading white space is
        /// skipped, one optional sign is read, and digits are read up to the first non-digit. So "
        /// -42abc" gives -42, "+005" gives 5 and "abc" gives 0.
        /// </summary>
        public static int atoi(String s)
        {
            int i;
            char ch;
            bool isneg = false;
            int r = 0;

            if (s == null || s.Length == 0)
                return 0;

            for (i = 0; i < s.Length; i++)
            {
                if (!Char.IsWhiteSpace(s[i]))
                    break;
            }
            if (i == s.Length)
                return 0;

            switch (s[i])
            {
                case '+':
                    ++i;
                    break;
                case '-':
                    ++i;
                    isneg = true;
                    break;
            }

            // r is not range-checked, so more than ten digits overflow int; in the default
            // unchecked context the value wraps.
            while (i < s.Length)
            {
                ch = s[i];
                if (!Char.IsDigit(ch))
                    break;
                r = r * 10 + (int)(ch - '0');
                ++i;
            }

            if (isneg)
                r = -r;

            return r;
        }

        /// <summary>
        /// Returns the int's ToString text, so 42 gives "42".
        /// </summary>
        public static String itoa(int n)
        {
            return String.Concat(n);
        }
    } /* End of class */
} /* End of ESRI.ArcGIS.PE namespace */
