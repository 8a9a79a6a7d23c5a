/*
 * Parses free-form latitude/longitude text into two signed decimal-degree values, and also defines
 * a record for a parameter catalog entry. str_to_lat_lon runs pass1, which normalizes the text
 * into a buffer where '|' splits latitude from longitude, single spaces split degree, minute and
 * second parts, '^' marks a degree sign, and hemisphere letters or signs stay attached to their
 * numbers. pass2 splits that buffer into an LL_DATA, and the number of parts per axis picks
 * deg_to_dbl, ddm_to_dbl or dms_to_dbl, which use fix_beg and fix_end to turn prefixes and
 * suffixes into a sign. Each step reports failure as null or -1.
 */
namespace ESRI.ArcGIS.PE
{
  /// <summary>
  /// Only the code, name and authority fields have public getters; value, index and type are
  /// reachable only through the internal fields.
  /// </summary>
  public class PeParmListEntry
  {
    #region Constructor

    internal PeParmListEntry(int code, string authName, string authVersion,
                             string name, double value, int index, int type)
    {
      mCode = code;
      mAuthName = authName;
      mAuthVersion = authVersion;
      mName = name;
      mValue = value;
      mIndex = index;
      mType = type;
    }

    #endregion

    #region Methods implementation

    public int getCode()
    {
      return mCode;
    }

    public string getName()
    {
      return mName;
    }

    public string getAuthName()
    {
      return mAuthName;
    }

    public string getAuthVersion()
    {
      return mAuthVersion;
    }

    #endregion

    #region Variables

    internal int mCode;
    internal string mAuthName;
    internal string mAuthVersion;
    internal string mName;
    internal double mValue;
    internal int mIndex;
    internal int mType;

    #endregion
  };

  internal class PeNotationDmsConvert
  {
    #region Constants

    /// <summary>
    /// The state records the kind of the last character pass1 wrote; the three separator states let
    /// runs of whitespace collapse into a single space.
    /// </summary>
    const int STATE_UNKNOWN = 0;
    const int STATE_DIGIT = 1;
    const int STATE_SIGN = 2;
    const int STATE_TYPE = 3;
    const int STATE_PAIR_SEP = 4;
    const int STATE_PART_SEP = 5;
    const int STATE_SPACE = 6;

    #endregion

    #region Methods implementation

    static bool STATE_IS_SEP(int state)
    {
      return state == STATE_PAIR_SEP || state == STATE_PART_SEP || state == STATE_SPACE;
    }

    /// <summary>
    /// Includes space, so pass1 treats a minus followed by a space or a pair separator as a gap
    /// between parts rather than a sign.
    /// </summary>
    static bool IS_PAIR_SEP(int c)
    {
      return ((c == ' ') || (c == '|') ||
              (c == '\\') || (c == '/') || (c == ','));
    }

    /// <summary>
    /// '.' counts as a digit so a decimal such as 40.5 stays one digit run in pass1.
    /// </summary>
    static bool IS_DIGIT(int c)
    {
      return char.IsDigit((char) c) || c == '.';
    }

    /// <summary>
    /// Accepts '+' and '-' in any position, and returns true for an empty string; callers apply
    /// PE_ABS to the parsed number afterwards.
    /// </summary>
    static bool IS_ALL_NUMERIC(string s)
    {
      for (int i = 0; i < s.Length; i++)
      {
        int c = s[i];
        if (!char.IsDigit((char) c) && c != '+' && c != '-')
          return (false);
      }

      return (true);
    }

    /// <summary>
    /// Reads len characters as decimal digits without checking them; deg_to_dbl calls it only
    /// inside the leading all-digit run, e.g. STOI("403015", 2, 2) gives 30.
    /// </summary>
    static double STOI(string s, int beg, int len)
    {
      double x = 0;

      for (int n = 0; n < len; n++)
      {
        int c = s[beg + n];
        x = x*10 + (c - '0');
      }
      return (x);
    }

    /// <summary>
    /// A leading hemisphere letter must match the axis (N/S for latitude, E/W for longitude) or the
    /// part is rejected; a matching letter or a sign sets is_neg and is removed. Null is returned
    /// when nothing remains.
    /// </summary>
    static string fix_beg(string s, PeBoolean is_neg, bool is_lat)
    {
      switch (s[0])
      {
        case 'E':
          if (!is_lat)
            is_neg.val = false;
          else
            return (null);
          s = s.Substring(1);
          break;
        case 'N':
          if (is_lat)
            is_neg.val = false;
          else
            return (null);
          s = s.Substring(1);
          break;
        case 'S':
          if (is_lat)
            is_neg.val = true;
          else
            return (null);
          s = s.Substring(1);
          break;
        case 'W':
          if (!is_lat)
            is_neg.val = true;
          else
            return (null);
          s = s.Substring(1);
          break;
        case '+':
          is_neg.val = false;
          s = s.Substring(1);
          break;
        case '-':
          is_neg.val = true;
          s = s.Substring(1);
          break;
      }

      if (s.Length == 0)
        return (null);

      return (s);
    }

    /// <summary>
    /// Same sign handling for the last character, then one trailing degree, minute or second mark
    /// is dropped, so "30N" becomes "30" with is_neg false and "40^" becomes "40".
    /// </summary>
    static string fix_end(string s, PeBoolean is_neg, bool is_lat)
    {
      int last = s.Length - 1;
      switch (s[last])
      {
        case 'E':
          if (!is_lat)
            is_neg.val = false;
          else
            return (null);
          s = s.Substring(0, last);
          break;
        case 'N':
          if (is_lat)
            is_neg.val = false;
          else
            return (null);
          s = s.Substring(0, last);
          break;
        case 'S':
          if (is_lat)
            is_neg.val = true;
          else
            return (null);
          s = s.Substring(0, last);
          break;
        case 'W':
          if (!is_lat)
            is_neg.val = true;
          else
            return (null);
          s = s.Substring(0, last);
          break;
        case '+':
          is_neg.val = false;
          s = s.Substring(0, last);
          break;
        case '-':
          is_neg.val = true;
          s = s.Substring(0, last);
          break;
      }

      if (s.Length == 0)
        return (null);

      last = s.Length - 1;
      switch (s[last])
      {
        case '"':
        case '\'':
        case '^':
          s = s.Substring(0, last);
          break;
      }

      if (s.Length == 0)
        return (null);

      return (s);
    }

    /// <summary>
    /// Handles one packed part per axis. The count of leading digits picks the layout: for latitude
    /// 1–2 digits are plain degrees, 4 are DDMM and 6 are DDMMSS, any decimal staying on the last
    /// field; longitude uses 1–3, 5 and 7 because degrees take three digits. E.g. "403015" as
    /// latitude gives 40 + 30/60 + 15/3600 = 40.50417.
    /// </summary>
    static int deg_to_dbl(string deg, bool is_lat, PeDouble dbl)
    {
      PeBoolean is_neg = new PeBoolean();
      is_neg.val = false;

      double x;
      double d = 0, m = 0, s = 0;
      int len;
      int i;

      deg = fix_beg(deg, is_neg, is_lat);
      if (deg == null)
        return (-1);

      deg = fix_end(deg, is_neg, is_lat);
      if (deg == null)
        return (-1);

      len = 0;
      for (i = 0; i < deg.Length; i++)
      {
        if (!char.IsDigit(deg[i]))
          break;
        len++;
      }

      if (is_lat)
      {
        switch (len)
        {
          case 1:
          case 2:
            d = PeConvert.atod(deg);
            break;
          case 4:
            d = STOI(deg, 0, 2);
            m = PeConvert.atod(deg.Substring(2));
            break;
          case 6:
            d = STOI(deg, 0, 2);
            m = STOI(deg, 2, 2);
            s = PeConvert.atod(deg.Substring(4));
            break;
          default:
            return (-1);
        }

        // A NaN from PeConvert.atod rejects the part, as do degrees above 90 (180 for longitude)
        // or minutes or seconds above 59.
        if (double.IsNaN(d))
          return (-1);
        if (double.IsNaN(m))
          return (-1);
        if (double.IsNaN(s))
          return (-1);

        if (d > 90.0 ||
            m > 59.0 ||
            s > 59.0)
          return (-1);

        x = d + m/60.0 + s/3600.0;
      }
      else
      {
        switch (len)
        {
          case 1:
          case 2:
          case 3:
            d = PeConvert.atod(deg);
            break;
          case 5:
            d = STOI(deg, 0, 3);
            m = PeConvert.atod(deg.Substring(3));
            break;
          case 7:
            d = STOI(deg, 0, 3);
            m = STOI(deg, 3, 2);
            s = PeConvert.atod(deg.Substring(5));
            break;
          default:
            return (-1);
        }

        if (double.IsNaN(d))
          return (-1);
        if (double.IsNaN(m))
          return (-1);
        if (double.IsNaN(s))
          return (-1);

        if (d > 180.0 ||
            m > 59.0 ||
            s > 59.0)
          return (-1);

        x = d + m/60.0 + s/3600.0;
      }

      // The magnitude is taken first so the sign comes only from is_neg.
      dbl.val = PeMacros.PE_ABS(x);
      if (is_neg.val)
        dbl.val = -dbl.val;

      return (0);
    }

    /// <summary>
    /// The sign may come from the degree part's prefix or suffix or from the minute suffix, a later
    /// match overwriting an earlier one; e.g. "40" and "30N" give 40.5.
    /// </summary>
    static int ddm_to_dbl(string deg, string min, bool is_lat, PeDouble dbl)
    {
      PeBoolean is_neg = new PeBoolean();
      is_neg.val = false;

      deg = fix_beg(deg, is_neg, is_lat);
      if (deg == null)
        return (-1);

      deg = fix_end(deg, is_neg, is_lat);
      if (deg == null)
        return (-1);

      min = fix_end(min, is_neg, is_lat);
      if (min == null)
        return (-1);

      if (!IS_ALL_NUMERIC(deg))
        return (-1);

      double dd = PeConvert.atod(deg);
      double mm = PeConvert.atod(min);

      if (double.IsNaN(dd))
        return (-1);
      if (double.IsNaN(mm))
        return (-1);

      dbl.val = PeMacros.PE_ABS(dd) + PeMacros.PE_ABS(mm)/60.0;
      if (is_neg.val)
        dbl.val = -dbl.val;

      return (0);
    }

    /// <summary>
    /// Like ddm_to_dbl with a seconds part; here the minutes get no suffix handling and must
    /// consist only of digits or signs.
    /// </summary>
    static int dms_to_dbl(string deg, string min, string sec, bool is_lat,
                          PeDouble dbl)
    {
      PeBoolean is_neg = new PeBoolean();
      is_neg.val = false;

      deg = fix_beg(deg, is_neg, is_lat);
      if (deg == null)
        return (-1);

      deg = fix_end(deg, is_neg, is_lat);
      if (deg == null)
        return (-1);

      sec = fix_end(sec, is_neg, is_lat);
      if (sec == null)
        return (-1);

      if (!IS_ALL_NUMERIC(deg))
        return (-1);

      if (!IS_ALL_NUMERIC(min))
        return (-1);

      double dd = PeConvert.atod(deg);
      double mm = PeConvert.atod(min);
      double ss = PeConvert.atod(sec);

      if (double.IsNaN(dd))
        return (-1);
      if (double.IsNaN(mm))
        return (-1);
      if (double.IsNaN(ss))
        return (-1);

      dbl.val = PeMacros.PE_ABS(dd) + PeMacros.PE_ABS(mm)/60.0 + PeMacros.PE_ABS(ss)/3600.0;
      if (is_neg.val)
        dbl.val = -dbl.val;

      return (0);
    }

    /// <summary>
    /// Scans the trimmed, upper-cased text one character at a time and writes a normalized copy
    /// into a 256-char buffer, dst being the next write position and last_char the last character
    /// written. digits counts runs of digits, types counts degree signs, and npos remembers the
    /// buffer position just after the second one. Any character not handled below fails the whole
    /// parse.
    /// </summary>
    static string pass1(string str)
    {
      string s;
      char[] dbuf;
      int s_len;
      int dst;
      int c;
      int last_char = 0;
      bool pair_sep_flag = false;
      int state = STATE_UNKNOWN;
      int types = 0;
      int digits = 0;
      int npos = 0;
      int NORTH = 'N';
      int SOUTH = 'S';
      int EAST = 'E';
      int WEST = 'W';

      s = str.Trim().ToUpper();

      s_len = s.Length;

      dbuf = new char[256];

      dst = 0;

      for (int i = 0; i < s_len; i++)
      {
        c = s[i];
        if (char.IsWhiteSpace((char) c))
        {
          // Whitespace after a separator is dropped, so gaps collapse to one space.
          if (!STATE_IS_SEP(state))
          {
            last_char = dbuf[dst++] = ' ';
            state = STATE_SPACE;
          }
        }
        else if (IS_DIGIT(c))
        {
          // A digit right after a degree, minute or second mark starts a new part, so a space is
          // inserted first: "40°30" becomes "40^ 30".
          if (state == STATE_TYPE)
            dbuf[dst++] = ' ';
          if (state != STATE_DIGIT)
            digits++;
          last_char = dbuf[dst++] = (char) c;
          state = STATE_DIGIT;
        }
        else if (c == NORTH || c == SOUTH || c == EAST || c == WEST)
        {
          if (c == 78)
            c = NORTH;
          else if (c == SOUTH)
            c = SOUTH;
          else if (c == EAST)
            c = EAST;
          else if (c == WEST)
            c = WEST;

          // A hemisphere letter straight after a sign or another letter is ignored.
          if (state == STATE_SIGN)
          {
            ;
          }
          else if (state == STATE_UNKNOWN || state == STATE_PAIR_SEP)
          {
            // At the start or after the pair separator the letter is a prefix of the next value;
            // following spaces are skipped so it stays attached.
            last_char = dbuf[dst++] = (char) c;
            state = STATE_SIGN;

            while (i < s_len - 1 && char.IsWhiteSpace(s[i + 1]))
              i++;
          }
          else
          {
            // A letter at the very end is a suffix: a trailing space is removed so it joins the
            // last number.
            if (i == s_len - 1)
            {
              if (last_char == ' ')
                dst--;
              last_char = dbuf[dst++] = (char) c;
              state = STATE_SIGN;
            }
            else if (state == STATE_DIGIT || state == STATE_TYPE)
            {
              // After a number or mark the letter is a suffix, and a space after it ends the
              // value.
              dbuf[dst++] = (char) c;
              last_char = dbuf[dst++] = ' ';
              state = STATE_SPACE;
            }
            else if (i < s_len - 1 && char.IsDigit(s[i + 1]))
            {
              last_char = dbuf[dst++] = (char) c;
              state = STATE_SIGN;
            }
            else if (c == NORTH || c == SOUTH)
            {
              // An N or S after a space replaces that space and joins the preceding number, as in
              // "40 30 N, ..." becoming "40 30N"; an E or W in the same spot stays as a prefix of
              // what follows.
              dst--;
              last_char = dbuf[dst++] = (char) c;
              state = STATE_SIGN;
            }
            else
            {
              last_char = dbuf[dst++] = (char) c;
              state = STATE_SIGN;

              while (i < s_len - 1 && char.IsWhiteSpace(s[i + 1]))
                i++;
            }
          }
        }
        else
        {
          switch (c)
          {
            case '+':
              break;

            case '-':
            case '\u2212':
            {
              // A minus after a number, letter or mark becomes a part separator when a space or
              // pair separator follows, and a sign otherwise.
              switch (state)
              {
                case STATE_DIGIT:
                case STATE_SIGN:
                case STATE_TYPE:
                  if (i < s_len - 1 && IS_PAIR_SEP(s[i + 1]))
                  {
                    last_char = dbuf[dst++] = ' ';
                    state = STATE_SPACE;
                  }
                  else
                  {
                    last_char = dbuf[dst++] = '-';
                    state = STATE_SIGN;
                  }
                  break;
                default:
                  last_char = dbuf[dst++] = '-';
                  state = STATE_SIGN;
                  break;
              }
            }
              break;

            case '*':
            case '^':
            case '~':
            case '\u00B0':
            case '\u00BA':
            case '\u02DA':
            {
              // A degree sign is only valid right after digits; it is stored as '^'.
              if (state != STATE_DIGIT)
                return (null);

              last_char = dbuf[dst++] = '^';

              state = STATE_TYPE;
              types++;
              if (types == 2)
                npos = dst;
            }
              break;

            case '\'':
            case '\u02B9':
            case '\u2018':
            case '\u2019':
            case '\u201B':
            case '\u2032':
            case '\u2035':
            {
              // Minute marks are not copied; they only end the current number so the next digit
              // gets a space before it.
              switch (state)
              {
                case STATE_DIGIT:
                case STATE_TYPE:
                  state = STATE_TYPE;
                  break;
                default:
                  return (null);
              }
            }
              break;

            case '"':
            case '\u00A8':
            case '\u02BA':
            case '\u02BB':
            case '\u02BC':
            case '\u02BD':
            case '\u02DD':
            case '\u201C':
            case '\u201D':
            case '\u201F':
            case '\u2033':
            case '\u2036':
            {
              switch (state)
              {
                case STATE_DIGIT:
                case STATE_TYPE:
                  state = STATE_TYPE;
                  break;
                default:
                  return (null);
              }
            }
              break;

            case ',':
            case '/':
            case '\\':
            case '|':
            {
              // Only the first pair separator is written, as '|', replacing a separator just
              // before it; a later one is accepted only straight after that '|' (whitespace
              // skipped between), otherwise the text is rejected.
              if (pair_sep_flag)
              {
                if (last_char != '|')
                  return (null);
              }
              else
              {
                if (STATE_IS_SEP(state))
                  dst--;
                last_char = dbuf[dst++] = '|';
                state = STATE_PAIR_SEP;
                pair_sep_flag = true;
              }
              while (i < s_len - 1 && char.IsWhiteSpace(s[i + 1]))
                i++;
            }
              break;

            case '_':
            case '\u2010':
            {
              // '_' and U+2010 split parts just like a space.
              if (STATE_IS_SEP(state))
              {
                ;
              }
              else
              {
                last_char = dbuf[dst++] = ' ';
                state = STATE_PART_SEP;
              }
            }
              break;

            default:
              return (null);
          }
        }
      }

      // Exactly zero or two degree signs are accepted; any other count falls through to null.
      switch (types)
      {
        case 0:
        case 2:
          // With two degree signs and no pair separator, the nearest space before the second '^'
          // becomes '|': "40°30' 75°15'" normalizes to "40^ 30 75^ 15" and then "40^ 30|75^ 15".
          if (npos > 0 && !pair_sep_flag)
          {
            npos--;
            while (npos > 0)
            {
              if (dbuf[npos] == ' ')
              {
                dbuf[npos] = '|';
                pair_sep_flag = true;
                break;
              }
              npos--;
            }
          }

          // digits counts runs, so "40 30 N, 75 15 W" has 4; fewer than 2 or more than 6 runs are
          // rejected.
          if (digits < 2 || digits > 6)
            return (null);

          // Still no separator: a space just before the first E or W becomes '|'; otherwise the
          // (digits/2)-th space does, splitting the runs evenly, e.g. "40 30 75 15" becomes "40
          // 30|75 15". A buffer starting with E or W is rejected.
          if (!pair_sep_flag)
          {
            int ee;
            int n;

            for (n = 0; n < dst; n++)
            {
              if (dbuf[n] == 'E' || dbuf[n] == 'W')
                break;
            }
            if (n == 0)
              return (null);
            if (n < dst && dbuf[n - 1] == ' ')
            {
              dbuf[n - 1] = '|';
              pair_sep_flag = true;
            }
            else
            {
              for (ee = 0, n = 1; n < dst; n++)
              {
                if (dbuf[n] == ' ')
                {
                  ee++;
                  if (ee == digits/2)
                  {
                    dbuf[n] = '|';
                    pair_sep_flag = true;
                    break;
                  }
                }
              }
            }
          }

          // For "40 30 N, 75 15 W" this returns "40 30N|75 15W".
          return (new string(dbuf, 0, dst));
      }

      return (null);
    }

    /// <summary>
    /// Splits on '|' into exactly two halves, then each half into one to three parts filled as
    /// degrees, minutes, seconds in that order; any other count gives null.
    /// </summary>
    static LL_DATA pass2(string buf)
    {
      LL_DATA ll = new LL_DATA();
      string[] pairs;
      string[] ss;
      int len;

      pairs = PeString.parseLine(buf, "|");

      if (pairs.Length != 2)
        /* need lat + lon */
        return (null);

      ss = PeString.parseLine(pairs[0], null);

      len = ss.Length;
      switch (len)
      {
        case 3:
          ll.lat_sec = ss[2];
          ll.lat_min = ss[1];
          ll.lat_deg = ss[0];

          break;

        case 2:
          ll.lat_min = ss[1];
          ll.lat_deg = ss[0];

          break;

        case 1:
          ll.lat_deg = ss[0];

          break;

        default:
          return (null);
      }

      ss = PeString.parseLine(pairs[1], null);

      switch (ss.Length)
      {
        case 3:
          ll.lon_sec = ss[2];
          ll.lon_min = ss[1];
          ll.lon_deg = ss[0];

          break;

        case 2:
          ll.lon_min = ss[1];
          ll.lon_deg = ss[0];

          break;

        case 1:
          ll.lon_deg = ss[0];

          break;

        default:
          return (null);
      }

      return (ll);
    }

    /// <summary>
    /// Returns 0 with lat and lon filled, or -1. The converter for each axis follows from which
    /// LL_DATA fields are set; "40 30N|75 15W" uses ddm_to_dbl twice and gives 40.5 and -75.25. On
    /// -1 one of the out values may already have been written.
    /// </summary>
    internal static int str_to_lat_lon(string str, PeDouble lat, PeDouble lon)
    {
      string buf;
      LL_DATA ll;
      int nlat = -1, nlon = -1;

      buf = pass1(str);
      if (buf == null)
        return (-1);

      ll = pass2(buf);
      if (ll == null)
        return (-1);

      if (ll.lat_min == null)
      {
        nlat = deg_to_dbl(ll.lat_deg, true, lat);
      }
      else if (ll.lat_sec == null)
      {
        nlat = ddm_to_dbl(ll.lat_deg, ll.lat_min, true, lat);
      }
      else
      {
        nlat = dms_to_dbl(ll.lat_deg, ll.lat_min, ll.lat_sec, true, lat);
      }

      if (ll.lon_min == null)
      {
        nlon = deg_to_dbl(ll.lon_deg, false, lon);
      }
      else if (ll.lon_sec == null)
      {
        nlon = ddm_to_dbl(ll.lon_deg, ll.lon_min, false, lon);
      }
      else
      {
        nlon = dms_to_dbl(ll.lon_deg, ll.lon_min, ll.lon_sec, false, lon);
      }

      if (nlat != 0 || nlon != 0)
        return (-1);

      // After conversion longitude must lie within ±360 and latitude within ±90.
      if (lon.val < -360.0 || lon.val > 360.0)
        return (-1);

      if (lat.val < -90.0 || lat.val > 90.0)
        return (-1);

      return (0);
    }

    #endregion

    /// <summary>
    /// String parts for each axis; a null minute or second field marks that part absent, which
    /// str_to_lat_lon uses to choose the converter.
    /// </summary>
    class LL_DATA
    {
      #region Constructors

      internal LL_DATA()
      {
        lon_deg = lon_min = lon_sec = null;
        lat_deg = lat_min = lat_sec = null;
      }

      #endregion


      #region Variables

      internal string lat_deg;
      internal string lat_min;
      internal string lat_sec;
      internal string lon_deg;
      internal string lon_min;
      internal string lon_sec;

      #endregion
    };
  }
}
