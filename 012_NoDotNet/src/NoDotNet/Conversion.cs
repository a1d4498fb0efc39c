/*
 * Turns stored values into display text and back. Oconv splits its code on character 253 and
 * applies each part in order, choosing a helper by the first letter (and, for 'm', the second) for
 * dates, field groups, times, padded masks, decimals or hex text; each helper works on the
 * previous one's output. Iconv walks the same parts from last to first and reverses date, time and
 * decimal codes. Most Oconv helpers hand back input they cannot read unchanged, while the Iconv
 * helpers return "". FIELD and NUM are public and are also used by the helpers for field
 * extraction and numeric checks.
 */
using System;
using System.Globalization;


namespace NoDotNet
{
    public static class Conversion
    {
        /// <summary>
        /// Character 160, a no-break space; Oconv strips it from the output of "md" codes.
        /// </summary>
        public static string BLANK = Convert.ToString((Char)160);

        /*
         *  Oconv performs operation specified in the conversion string on supplied value and returns the result.
         */
        public static string Oconv(string value, string conversioncode)
        {
            // An empty code returns the value untouched, so callers can pass "" to mean no
            // conversion.
            if (conversioncode == "")
            {
                return value;
            }

            String conversion;
            string[] conversionArray;
            conversion = conversioncode.ToString();
            // Several codes are joined with character 253 and run left to right, each working on
            // the previous one's output; a "my", "mp" or "mb" code ends the run early by
            // returning.
            conversionArray = conversion.Split((Char)253);
            foreach (string conv in conversionArray)
            {
                // Empty parts, such as those from a leading or doubled separator, are skipped, so
                // Substring never sees an empty string.
                if (conv == "")
                {
                    continue;
                }
                // Dispatch is on the first letter regardless of case; a first letter not listed
                // below leaves the value as it is.
                switch (conv.Substring(0, 1).ToLower())
                {
                    case "d":
                        value = getOconvDate(value, conv.ToLower());
                        break;

                    case "g":
                        // The group code is passed without its 'g' and without lowering, so the
                        // separator it names keeps its case.
                        value = getOconvGroup(value, conv.Substring(1));
                        break;

                    case "m":

                        // A bare "m" has no second letter to dispatch on and is left as is.
                        if (conv.Length < 2)
                        {
                            break;
                        }
                        // The second letter picks the sub-conversion: 't' time, 'l' or 'r' a
                        // padded mask, 'd' a decimal, 'y' hex text; 'c', 'o' and 'x' do nothing,
                        // and 'p' and 'b' give an empty string.
                        switch (conv.ToLower().Substring(1, 1))
                        {
                            case "c":
                                break;
                            case "t":
                                value = getOconvTime(value, conv.ToLower());
                                break;
                            case "l":
                            case "r":

                                value = getOconvPick(value, conv.ToLower());
                                break;

                            case "d":
                                value = getOconvDecimal(value, conv.ToLower()).Replace(BLANK,"");
                                break;

                            case "y":
                                {
                                    // Dashes are dropped and each pair of hex digits becomes one
                                    // byte, so "41-42" gives bytes 0x41 and 0x42 and the text
                                    // "AB"; an odd last digit is lost to the integer division, and
                                    // a non-hex pair makes Convert.ToByte throw.
                                    value = value.Replace("-", "");
                                    byte[] fhx = new Byte[value.Length / 2];
                                    for (int i = 0; i < fhx.Length; i++)
                                    {
                                        fhx[i] = Convert.ToByte(value.Substring(i * 2, 2), 16);
                                    }
                                    // ISO-8859-1 maps each byte to exactly one character, so every
                                    // byte value survives.
                                    String fmt = System.Text.Encoding.GetEncoding("iso-8859-1").GetString(fhx);
                                    return fmt;
                                }
                            case "p":
                                return("");
                            case "b":
                                return ("");
                            case "o":
                                break;

                            case "x":
                                break;

                        }
                        break;

                    case "t":
                        //Time
                        break;
                }
            }
            return value;
        }


        /// <summary>
        /// Formats a count of seconds since midnight as a clock time; non-numeric or
        /// unrepresentable input comes back unchanged.
        /// </summary>
        private static string getOconvTime(string value, string convCode)
        {
            if (!NUM(value))
            {
                return value;
            }
            DateTime dt;
            try
            {
                Double valueD = Convert.ToDouble(value);
                // Seconds are added to DateTime's minimum value and only the time of day is
                // printed, so 90000 shows as 01:00 with the extra day dropped; a negative count
                // throws inside the try and the input is returned.
                dt = new DateTime();
                dt = dt.AddSeconds(valueD);
            }
            catch
            {
                return value;
            }

            // Plain "mt" gives 24-hour hours and minutes, e.g. 3661 becomes "01:01".
            if (convCode.ToLower() == "mt")
            {
                return dt.ToString("HH:mm");
            }
            else if (convCode.Length > 2)
            {
                bool D0 = false;
                bool AM_PM = false;
                bool SS = false;
                bool h12 = false;
                string Colon = "";
                // Letters after "mt" switch options in any order: 'z' drops the hour's leading
                // zero, 's' adds seconds, 'h' uses a 12-hour clock with AM/PM at the end, and 'p'
                // puts AM/PM first.
                for (int i = 2; i < convCode.Length; i++)
                {
                    if (i < convCode.Length)
                    {
                        switch (convCode[i])
                        {
                            case 'z':
                                D0 = true;
                                break;

                            case 'p':
                                AM_PM = true;
                                break;

                            case 's':
                                SS = true;
                                break;

                            case 'h':
                                h12 = true;
                                break;
                        }
                    }
                }
                // The last character, if it is not one of those letters, replaces every ':' as the
                // separator: "mts." turns "HH:mm:ss" into "HH.mm.ss".
                int Pos = convCode.Length - 1;
                if (convCode[Pos] != 'z' && convCode[Pos] != 'p' && convCode[Pos] != 's' && convCode[Pos] != 'h')
                {
                        Colon = convCode[Pos].ToString();
                }
                String FMT = "HH:mm";
                if (SS)
                {
                    FMT += ":ss";
                }
                // The 12-hour swap runs before the zero-drop, so 'z' can shorten either "HH" or
                // "hh". Example "mths" on 46861: "hh:mm:sstt" prints "01:01:01PM" in an English
                // culture.
                if (h12)
                {
                    FMT = FMT.Replace("HH", "hh");
                }
                if(D0)
                {
                    FMT = FMT.Replace("HH", "H").Replace("hh","h");
                    
                }
                if (h12)
                {
                    FMT += "tt";
                }
                if (AM_PM)
                {
                    // 'p' moves the AM/PM designator to the front whether or not 'h' added it:
                    // "mthp" gives "tthh:mm", and "mtp" alone gives "ttHH:mm".
                    FMT = "tt" + FMT.Replace("tt", "");
                }
                if (Colon != "")
                {
                    FMT = FMT.Replace(":", Colon);
                }
                return dt.ToString(FMT);
            }
        
        // Only a two-letter code other than "mt" falls through to an empty result.
        return "";
        }

        /*
         *  getOconvPick Performs the pick function conversion
         */
        private static string getOconvPick(string value, string convCode)
        {
            // Text that is not a number is formatted as 0 when the code has a digit or ',';
            // otherwise it passes through with only padding applied, since lValueS starts as the
            // original text.
            Decimal lValue = 0;
            if (NUM(value))
            {
                lValue = Convert.ToDecimal(value);
            }
            int iDecPlaces = 0;
            bool DecV = false;
            int outDecPlaces = -1;
            bool Commas = false;
            bool DollarSign = false;
            bool DashCr = false;
            bool AngleBrackets = false;
            bool Db = false;
            bool CreditSymbol = false;
            bool ZeroSuppress = false;

            // pad right or left
            String PadCh = "";
            // width to pad to
            int Pw = 0;
            String Pws = "";
            // left or right pad
            String Lr = convCode[1].ToString().ToLower();

            //1 = before decimal placew
            //2 = before width
            //3 = Other Formatting
            //4 = Pad byte
            //5 = Pw
            int CodeSec = 1;

            // Each character is read by the current section; a section that does not find what it
            // wants advances and steps i back, so the next section re-reads the same character.
            // Sections only move forward.
            for (int i = 2; i < convCode.Length; i++)
            {
                switch (CodeSec)
                {

                    case 1:
                        if (convCode[i] >= '0' && convCode[i] <= '9')
                        {
                            // First digit: the number of decimal places to show, e.g. 2 in "mr2".
                            iDecPlaces = Convert.ToInt32(convCode.Substring(i, 1));
                            DecV = true;
                            CodeSec ++;
                        }
                        else
                        {
                            CodeSec ++;
                            i--;
                        }
                        break;
                    case 2:
                        if (convCode[i] >= '0' && convCode[i] <= '9')
                        {
                            // Second digit: how many places to shift the stored integer right.
                            // "mr20" keeps 12345 unshifted and shows "12345.00".
                            outDecPlaces = Convert.ToInt32(convCode.Substring(i, 1));
                            CodeSec ++;
                        }
                        else
                        {
                            outDecPlaces = iDecPlaces;
                            CodeSec ++;
                            i--;
                        }
                        break;
                    case 3:
                        // Option letters; anything not listed, including further digits, is
                        // skipped. A pad character '#', '%' or '*' ends the options and is re-read
                        // by section 4.
                        switch (convCode[i])
                        {
                            case '(':
                            case ')':
                                //do nothing
                                break;
                            case 'z':
                                ZeroSuppress = true;
                                break;
                            case '$':
                                DollarSign = true;
                                break;
                            case ',':
                                Commas = true;
                                break;
                            case 'd':
                                Db = true;
                                break;
                            case 'c':
                                CreditSymbol = true;
                                break;
                            case 'm':
                                DashCr = true;
                                break;
                            case 'e':
                                AngleBrackets = true;
                                break;
                            case '#':
                            case '%':
                            case '*':
                                {
                                    CodeSec ++;
                                    //move the cursor back to here:
                                    i--;
                                    break;
                                }
                        }
                        break;
                    case 4:
                        switch (convCode[i])
                        {
                            case '#':
                            case '%':
                            case '*':
                                //pad byte:
                                PadCh = convCode[i].ToString();
                                break;
                        }
                        // Exactly one character is taken as the pad; the rest of the code is read
                        // as the width.
                        CodeSec ++;
                        break;
                    case 5:
                        // Only digits count toward the width and other characters are skipped, so
                        // "#1x0" gives width 10.
                        if (convCode[i] > '/' && convCode[i] < ':')
                        {
                            Pws += convCode[i].ToString();
                        }
                        break;
                }
            }
            if (Pws != "")
            {
                Pw = Convert.ToInt32(Pws);
            }
            string lValueS = value;
            // Formatting runs only when the code gave a digit or ','; otherwise lValueS stays the
            // original text.
            if ((iDecPlaces > 0 || outDecPlaces > 0) | DecV | Commas)
            {
                // A code that ends right after its first digit, like "mr2", never reaches section
                // 2, so the shift is set here to the same count: 12345 shows as 123.45.
                if (outDecPlaces == -1)
                {
                    outDecPlaces = iDecPlaces;
                }
                if (outDecPlaces > 0)
                {
                    // Scaling divides by a power of ten computed in double and converted to
                    // decimal.
                    lValue = lValue / Convert.ToDecimal(Math.Pow((double)10, (double)outDecPlaces));
                }
                if (!Commas)
                {
                    String Nw = "N" + iDecPlaces.ToString();
                    // "N" formatting with a point for the decimal mark; commas are taken out below.
                    lValueS = lValue.ToString(Nw, new CultureInfo("en-US"));
                }
                else
                {
                    // Both branches give the en-US "N" format with group separators; the Commas
                    // flag only decides whether they are removed next.
                    lValueS = string.Format(new CultureInfo("en-US"), "{0:n" + iDecPlaces.ToString() + "}", lValue);
                }
                if (!Commas)
                {
                    lValueS = lValueS.Replace(",", "");
                }
                if (DashCr)
                {
                    if (lValue < 0)
                    {
                        // 'm' moves the sign to the end, so "-12.50" becomes "12.50-"; positives
                        // get a trailing space so both have the same width.
                        lValueS = lValueS.Substring(1) + "-";
                    }
                    else
                    {
                        lValueS += " ";
                    }
                }
                if (DollarSign)
                {
                    // The dollar sign goes on after any sign move, so a negative without 'm' reads
                    // "$-12.50".
                    lValueS = "$" + lValueS;
                }
                if (AngleBrackets)
                {
                    if (lValue < 0)
                    {
                        // 'e' wraps negatives as "<12.50>" with the minus removed, and pads
                        // positives with a space on each side.
                        lValueS = "<" + lValueS.Replace("-", "") + ">";
                    }
                    else
                    {
                        lValueS = " " + lValueS + " ";
                    }

                }
                // 'd' and 'c' each add a "db" or "cr" suffix to negatives and two spaces to
                // positives; given together they cancel and neither is added.
                if (Db && !CreditSymbol)
                {
                    if (lValue < 0)
                    {
                        lValueS = lValueS.Replace("-", "") + "db";
                    }
                    else
                    {
                        lValueS += "  ";
                    }
                }
                if (!Db & CreditSymbol)
                {
                    if (lValue < 0)
                    {
                        lValueS = lValueS.Replace("-", "") + "cr";
                    }
                    else
                    {
                        lValueS += "  ";
                    }
                }

            }
            if (Pw > 0)
            {
                // '#' pads with spaces, '%' with zeros and '*' with itself. Pw is only set once
                // section 5 is reached, which needs a pad character first, so PadCh is not empty
                // here.
                switch (PadCh)
                {
                    case "#":
                        PadCh = " ";
                        break;
                    case "%":
                        PadCh = "0";
                        break;
                    default:
                        break;
                }
                // Text already longer than the width keeps its full length. Example "mr2,$#10" on
                // 123456: "1,234.56", then "$1,234.56", then padded on the left to " $1,234.56".
                switch (Lr)
                {
                    case "l":
                        lValueS = lValueS.PadRight(Pw, PadCh[0]);
                        break;
                    case "r":
                        lValueS = lValueS.PadLeft(Pw, PadCh[0]);
                        break;
                }

            }
            return lValueS;
        }

        /// <summary>
        /// Returns occurances consecutive fields, counted from 1 at fieldPos and joined by the
        /// separator: FIELD("a,b,c,d", ",", 2, 2) gives "b,c". The separator may be several
        /// characters; it is first replaced by character 5 so Split can use a single char.
        /// </summary>
        public static string FIELD(string value, string seperator, int fieldPos, int occurances)
        {
            try
            {
                value = value.ToString().Replace(seperator, Char.ConvertFromUtf32(5));
                String[] ary = value.ToString().Split(System.Convert.ToChar(Char.ConvertFromUtf32(5)));

                int startAt = fieldPos;
                if (!(ary.Length < fieldPos))
                {
                    int occAdd = 0;
                    string ret = "";
                    // The loop stops at the last field, so asking for more fields than remain
                    // returns only those that exist.
                    while (fieldPos <= ary.Length && occurances > 0)
                    {
                        ret = ret + seperator + ary[fieldPos - 1 + occAdd];
                        fieldPos++;
                        occurances--;
                    }
                    // Drops the leading separator, whatever its length.
                    return ret.Substring(seperator.Length);
                }
            }
            catch (Exception) {}
            // A start past the last field gives "", and so does any exception in the try: fieldPos
            // 0 (index -1), an empty separator (Replace throws), a null value, or occurances 0
            // (Substring on an empty result).
            return "";
        }

        /// <summary>
        /// True when Decimal.TryParse accepts the text under the current culture, which allows
        /// surrounding spaces, a sign and group separators; empty or null text gives false.
        /// </summary>
        public static bool NUM(string value)
        {
            Decimal returnedValue;
            return Decimal.TryParse(value, out returnedValue);
        }

        /// <summary>
        /// Uses the same digit sections as getOconvPick but has no pad or width; its option letters
        /// are '$', ',', 'd', 'c', '-' for a trailing minus, '&lt;' for angle brackets and 'z' to
        /// blank a zero. Non-numeric input is returned unchanged.
        /// </summary>
        private static string getOconvDecimal(string value, string convCode)
        {
            if (!NUM(value) || value == "")
            {
                return value;
            }
            Decimal lValue = Convert.ToDecimal(value);
            int iDecPlaces = 0;
            bool DecV = false;
            int outDecPlaces = -1;
            bool Commas = false;
            bool DollarSign = false;
            bool DashCr = false;
            bool AngleBrackets = false;
            bool Db = false;
            bool CreditSymbol = false;
            bool ZeroSuppress = false;

            int CodeSec = 1;

            for (int i = 2; i < convCode.Length; i++)
            {
                switch (CodeSec)
                {
                    case 1:
                        if (convCode[i] >= '0' && convCode[i] <= '9')
                        {
                            iDecPlaces = Convert.ToInt32(convCode.Substring(i, 1));
                            CodeSec ++;
                        }
                        else
                        {
                            CodeSec ++;
                            i--;
                        }
                        break;
                    case 2:
                        if (convCode[i] >= '0' && convCode[i] <= '9')
                        {
                            outDecPlaces = Convert.ToInt32(convCode.Substring(i, 1));
                            CodeSec ++;
                        }
                        else
                        {
                            outDecPlaces = iDecPlaces;
                            CodeSec ++;
                            i--;
                        }
                        break;
                    case 3:
                        switch (convCode[i])
                        {
                            case '$':
                                DollarSign = true;
                                break;
                            case ',':
                                Commas = true;
                                break;
                            case 'd':
                                Db = true;
                                break;
                            case 'c':
                                CreditSymbol = true;
                                break;
                            case '-':
                                DashCr = true;
                                break;
                            case '<':
                                AngleBrackets = true;
                                break;
                            case 'z':
                                ZeroSuppress = true;
                                break;
                        }
                        break;
                }
            }
            if (outDecPlaces == -1)
            {
                outDecPlaces = iDecPlaces;
            }
            if (outDecPlaces > 0)
            {
                lValue = lValue / Convert.ToDecimal(Math.Pow((double)10, (double)outDecPlaces));
            }

            string outstr = "";

            // Example "md2,$" on -123456: the first digit sets 2 places, ',' is re-read as an
            // option, the value scales to -1234.56, formats as "-1,234.56" and becomes
            // "$-1,234.56".
            if (!Commas)
            {
                String Nw = "N" + iDecPlaces.ToString();
                outstr = lValue.ToString(Nw, new CultureInfo("en-US"));
            }
            else
            {
                outstr = string.Format(new CultureInfo("en-US"), "{0:n" + iDecPlaces.ToString() + "}", lValue);
            }

            if (!Commas)
            {
                outstr = outstr.Replace(",", "");
            }
            if (DashCr)
            {
                if (lValue < 0)
                {
                    outstr = outstr.Substring(1) + "-";
                }
                else
                {
                    outstr += " ";
                }
            }
            if (DollarSign)
            {
                outstr = "$" + outstr;
            }
            if (AngleBrackets)
            {
                if (lValue < 0)
                {
                    outstr = "<" + outstr.Replace("-", "") + ">";
                }
                else
                {
                    outstr = " " + outstr + " ";
                }
            }
            if (Db && !CreditSymbol)
            {
                if (lValue < 0)
                {
                    outstr = outstr.Replace("-", "") + "db";
                }
                else
                {
                    outstr += "  ";
                }
            }
            if (!Db & CreditSymbol)
            {
                if (lValue < 0)
                {
                    outstr = outstr.Replace("-", "") + "cr";
                }
                else
                {
                    outstr += "  ";
                }
            }

            // The zero test is on the scaled value, which is zero only when the input was 0.
            if (lValue == 0 & ZeroSuppress)
            {
                outstr = "";
            }

            return outstr;
        }

        /// <summary>
        /// Reads a group code as skip, separator, count: in "1,2" the leading digits 1 are fields
        /// to skip, ',' is the single-character separator, and the rest, 2, is how many fields to
        /// take, so FIELD gets start 2. With no leading digits the start is field 1.
        /// </summary>
        private static string getOconvGroup(string value, string convCode)
        {
            int step = 0;
            string sep = "";
            int lStart = 0;
            int lOccurs = 0;
            string iStart = "";
            string iOccurs = "";
            string convStr = convCode;
            foreach (Char item in convStr)
            {
                if ((step == 0) && (item > '/' && item < ':'))
                {
                    iStart += item;
                }
                else
                {
                    step++;
                    if (step == 1)
                    {
                        sep += item;
                        step++;
                    }
                    else
                        iOccurs += item;
                }
            }

            if (iStart != "")
            {
                lStart = Convert.ToInt32(iStart);
            }
            // The count is required; an empty or non-numeric rest makes Convert.ToInt32 throw, and
            // nothing here catches it.
            lOccurs = Convert.ToInt32(iOccurs);
            return FIELD(value, sep, lStart + 1, lOccurs);
        }

        private static string getOconvDate(string value, string convCode)
        {
            // Input is a whole day number; empty or non-numeric text comes back unchanged.
            if (value == "" || !NUM(value))
            {
                return value;
            }
            // Ticks per day: 10,000,000 ticks a second times 86,400 seconds.
            long ticksPerDay = 10L * 1000 * 1000 * 60 * 60 * 24;
            long TickToTS = 620723520000000000;
            DateTime dt;
            String fmttyp = "ymdwqjnz[]";

            try
            {
                Int64 valueI = Convert.ToInt64(value);
                // Each day number adds that many days' ticks to the fixed base TickToTS. A
                // fractional count fails Convert.ToInt64 and, like a result outside DateTime's
                // range, returns the input.
                dt = new DateTime(TickToTS + (((valueI) ) * ticksPerDay));
            }
            catch
            {
                return value;
            }

            // Fixed codes, matched with spaces ignored: "d"/"di" give "dd MMM yyyy", "dwa" the
            // upper-case weekday name, "dw" and "dow" the weekday as 0 (Sunday) to 6, "dma" the
            // upper-case full month name, and "dj" the OLE Automation date number. Names follow
            // the current culture.
            switch (convCode.ToLower().Replace(" ", ""))
            {
                case "d":
                case "di":
                    return dt.ToString("dd MMM yyyy");
                case "dwa":
                    return dt.ToString("dddd").ToUpper();
                case "dw":
                    return ((int)dt.DayOfWeek).ToString();
                case "dma":
                    return dt.ToString("MMMMM").ToUpper();
                case "dwadma":
                    return dt.ToString("dddd") + " " + dt.ToString("dd") + " " + dt.ToString("MMMMM");
                case "dj":
                    return dt.ToOADate().ToString();
                case "dow":
                    return Convert.ToInt32(dt.DayOfWeek).ToString();
            }
            int fLen = convCode.Length;
            int yearPart = 4;
            String padChar = "";
            int CurPos = 1;
            string[] fmt = new String[5];
            int[] fnum = new int[5];
            bool NeverPad = false;
            bool NewFormat = false;
            int Pos = 0;
            // Any other code is scanned from after the 'd': a digit sets the number of year
            // digits, a character that is neither a digit nor a format letter (or a '-') sets the
            // separator, a format letter is recorded in order, and '[' starts a list of widths.
            while (CurPos < fLen)
            {
                if (NUM(convCode.Substring(CurPos, 1)) && convCode.Substring(CurPos, 1) != "-")
                {
                    yearPart = Convert.ToInt32(convCode.Substring(CurPos, 1));
                    CurPos++;
                }
                else if (!NUM(convCode.Substring(CurPos, 1)) && fmttyp.IndexOf(convCode.Substring(CurPos, 1)) == -1 || convCode.Substring(CurPos, 1) == "-")
                {
                    padChar = convCode.Substring(CurPos, 1);
                    // A backslash is doubled so DateTime.ToString prints it literally instead of
                    // treating it as an escape.
                    if (padChar == "\\")
                    {
                        padChar = "\\\\";
                    }
                    CurPos++;
                }
                else
                {
                    //got a format so parse the format into the Fmt array;
                    if (fmttyp.IndexOf(convCode.Substring(CurPos, 1)) > -1)
                    {
                        if (convCode.Substring(CurPos, 1) == "[")
                        {
                            // Inside brackets, digits become widths for the recorded letters by
                            // position and each comma moves to the next position: "dmdy[2,2,4]"
                            // records m, d and y with widths 2, 2 and 4 and gives "MM dd yyyy".
                            Pos = 0;
                            while (true)
                            {
                                CurPos++;
                                NewFormat = true;
                                if (convCode.Substring(CurPos, 1) == ",")
                                {
                                    Pos++;
                                }
                                else
                                {
                                    if (convCode.Substring(CurPos, 1) == "]")
                                    {
                                        break;
                                    }
                                    if (!NUM(convCode.Substring(CurPos, 1)))
                                    {
                                        CurPos++;
                                        if (convCode.Substring(CurPos, 1) == ",")
                                        {
                                            Pos++;
                                            continue;
                                        }
                                    }
                                    if (CurPos >= convCode.Length - 1)
                                    {
                                        break;
                                    }
                                    fnum[Pos] = Convert.ToInt32(convCode.Substring(CurPos, 1));
                                    if (CurPos >= convCode.Length - 1)
                                    {
                                        break;
                                    }
                                }
                            }
                        }
                        else
                        {
                            // A letter outside brackets takes the next of the five slots. Only y,
                            // m and d produce output later; the other letters in fmttyp are
                            // recorded but print nothing.
                            NeverPad = true;
                            fmt[Pos] = convCode.Substring(CurPos, 1);
                            Pos++;
                        }
                    }
                    CurPos++;
                }
            }
            // The year digit cuts "yyyy", so "d2" gives "yy".
            String NFMT = "yyyy".Substring(0, yearPart);
            String FormatString = "dd MMM " + NFMT;
            // A separator with no letters keeps the day, month, year order: "d2-" gives
            // "dd-MM-yy". DateTime.ToString reads a '/' separator as the culture's date separator.
            if (padChar != "")
            {
                FormatString = "dd" + padChar + "MM" + padChar + NFMT;
            }
            // A bracketed position with no digit uses width 4 for y, 1 for M and 2 for d; the
            // separator defaults to a space.
            if (NewFormat)
            {
                FormatString = "";
                if (padChar == "")
                {
                    padChar = " ";
                }
                for (int i = 0; i < 5; i++)
                {
                    switch (fmt[i])
                    {
                        case "Y":
                        case "y":
                            {
                                if (fnum[i] == 0)
                                {
                                    fnum[i] = 4;
                                }
                                FormatString = FormatString + new String('y', fnum[i]) + padChar;
                                break;
                            }
                        case "M":
                        case "m":
                            {
                                if (fnum[i] == 0)
                                {
                                    fnum[i] = 1;
                                }
                                FormatString = FormatString + new String('M', fnum[i]) + padChar;
                                break;
                            }
                        case "d":
                        case "D":
                            {
                                if (fnum[i] == 0)
                                {
                                    fnum[i] = 2;
                                }
                                FormatString = FormatString + new String('d', fnum[i]) + padChar;
                                break;
                            }
                    }

                }
                // Drops the separator added after the last element.
                FormatString = FormatString.Substring(0, FormatString.Length - 1);
            }
            else
            {
                // Letters without brackets use a two-digit day and month and the yearPart width
                // for the year: "dymd-" gives "yyyy-MM-dd".
                if (NeverPad)
                {
                    FormatString = "";
                    if (padChar == "")
                    {
                        padChar = " ";
                    }
                    for (int i = 0; i < 5; i++)
                    {
                        switch (fmt[i])
                        {
                            case "Y":
                            case "y":
                                FormatString += NFMT + padChar;
                                break;
                            case "M":
                            case "m":
                                FormatString += "MM" + padChar;
                                break;
                            case "d":
                            case "D":
                                FormatString += "dd" + padChar;
                                break;
                            default:
                                break;
                        }
                    }
                    FormatString = FormatString.Substring(0, FormatString.Length - 1);

                }
            }

            return dt.ToString(FormatString);
        }

        /*
         *  Iconv undoes Oconv: dates back to day numbers, times back to seconds since midnight and
         *  decimals back to scaled integers. Several codes are undone last to first; text that
         *  does not fit the code gives "".
         */
        public static string Iconv(string value, string conversioncode)
        {
            if (conversioncode == "")
            {
                return value;
            }
            string[] conversionArray = conversioncode.Split((Char)253);
            for (int c = conversionArray.Length - 1; c >= 0; c--)
            {
                string conv = conversionArray[c].ToLower();
                // An empty value passes through every code unchanged.
                if (conv == "" || value == "")
                {
                    continue;
                }
                // Only 'd', "mt" and "md"/"ml"/"mr" codes are reversed; any other code leaves the
                // value as it is.
                if (conv[0] == 'd')
                {
                    value = getIconvDate(value, conv);
                }
                else if (conv.StartsWith("mt"))
                {
                    value = getIconvTime(value);
                }
                else if (conv.StartsWith("md") || conv.StartsWith("ml") || conv.StartsWith("mr"))
                {
                    value = getIconvDecimal(value, conv);
                }
            }
            return value;
        }

        private static string getIconvDate(string value, string convCode)
        {
            // Day, month and year stand in the order the code's letters give, else as Oconv writes
            // them by default: day, month, year.
            string order = "";
            foreach (char ch in convCode.Substring(1))
            {
                // Each letter counts once, at its first appearance: "dymd-" gives "ymd", matching
                // the order Oconv prints.
                if ((ch == 'y' || ch == 'm' || ch == 'd') && order.IndexOf(ch) == -1)
                {
                    order += ch;
                }
            }
            // Fewer than three distinct letters, as in "d" or "d2-", fall back to day, month,
            // year.
            if (order.Length != 3)
            {
                order = "dmy";
            }
            // Any run of characters other than letters and digits separates parts, so '-', '/',
            // '.' and spaces all work; any count of parts other than three gives "".
            string[] parts = System.Text.RegularExpressions.Regex.Split(value.Trim(), "[^0-9A-Za-z]+");
            if (parts.Length != 3)
            {
                return "";
            }
            int day = 0, month = 0, year = 0;
            for (int i = 0; i < 3; i++)
            {
                string part = parts[i];
                int number;
                bool isNumber = int.TryParse(part, out number);
                switch (order[i])
                {
                    case 'd':
                        day = number;
                        break;
                    case 'm':
                        // A month may be a number or text that starts with one of the current
                        // culture's abbreviated month names, as "dd MMM yyyy" prints it. The empty
                        // thirteenth entry is skipped, and no match gives FindIndex -1 + 1 = 0, an
                        // invalid month.
                        month = isNumber ? number : Array.FindIndex(DateTimeFormatInfo.CurrentInfo.AbbreviatedMonthNames,
                            n => n != "" && part.StartsWith(n, StringComparison.OrdinalIgnoreCase)) + 1;
                        break;
                    case 'y':
                        // Two-digit years run from 1930 to 2029.
                        year = part.Length > 2 ? number : (number < 30 ? 2000 + number : 1900 + number);
                        break;
                }
            }
            try
            {
                // Returns the count of days from the base date, negative before it. An impossible
                // day, month or year makes the DateTime constructor throw and gives ""; a
                // non-numeric day parses as 0 and fails the same way.
                return (new DateTime(year, month, day) - new DateTime(1967, 12, 31)).Days.ToString();
            }
            catch
            {
                return "";
            }
        }

        private static string getIconvTime(string value)
        {
            // The first two digit runs are hours and minutes and a third, if present, is seconds;
            // any separators work. "PM" adds 12 to hours below 12 and "12 AM" becomes hour 0, so
            // "01:01:01PM" gives 46861, the value "mths" prints that way.
            var numbers = System.Text.RegularExpressions.Regex.Matches(value, "[0-9]+");
            // Fewer than two numbers, as in "9PM", give "".
            if (numbers.Count < 2)
            {
                return "";
            }
            int hours = Convert.ToInt32(numbers[0].Value);
            string upper = value.ToUpper();
            if (upper.Contains("PM") && hours < 12)
            {
                hours += 12;
            }
            else if (upper.Contains("AM") && hours == 12)
            {
                hours = 0;
            }
            int seconds = hours * 3600 + Convert.ToInt32(numbers[1].Value) * 60;
            if (numbers.Count > 2)
            {
                seconds += Convert.ToInt32(numbers[2].Value);
            }
            return seconds.ToString();
        }

        private static string getIconvDecimal(string value, string convCode)
        {
            // The scale is the code's second digit, else its first, as in Oconv.
            int scale = 0;
            // "md2" scales by 2 places, "md23" by 3 and "md" by 0.
            if (convCode.Length > 2 && Char.IsDigit(convCode[2]))
            {
                scale = convCode[2] - '0';
                if (convCode.Length > 3 && Char.IsDigit(convCode[3]))
                {
                    scale = convCode[3] - '0';
                }
            }
            string lower = value.ToLower();
            // A '-' anywhere, angle brackets, or a "cr" or "db" suffix mark a negative, matching
            // the forms Oconv writes.
            bool negative = lower.Contains("-") || lower.Contains("<") || lower.Contains("cr") || lower.Contains("db");
            // Everything but digits and points is dropped, so "$1,234.56-" becomes "1234.56" and,
            // with "md2", returns "-123456".
            string digits = System.Text.RegularExpressions.Regex.Replace(lower, "[^0-9.]", "");
            Decimal lValue;
            // No digits or more than one point fails the parse and gives "".
            if (!Decimal.TryParse(digits, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, out lValue))
            {
                return "";
            }
            // Halves round away from zero: "1.235" with "md2" scales to 123.5 and gives 124.
            lValue = Math.Round(lValue * Convert.ToDecimal(Math.Pow(10, scale)), MidpointRounding.AwayFromZero);
            return (negative ? -lValue : lValue).ToString("0", CultureInfo.InvariantCulture);
        }

    }
}
