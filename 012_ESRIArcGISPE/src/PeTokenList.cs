/*
 * Splits a bracketed definition string into up to 256 tokens, each tagged with its bracket nesting
 * depth, which callers read back by index. parse can first skip ahead to a named keyword followed
 * by '[' or '('. A first pass then compacts the text in place, dropping whitespace outside quotes
 * and mapping parentheses to brackets. A second pass cuts the result at '[', ']' and ','. Failures
 * clear the list and return -1 with a code in mErrCode; success returns 0 and records the count.
 */
using System; using System.Diagnostics; using System.IO;
namespace ESRI.ArcGIS.PE {
class PeTokenList {
  internal const int PE_MAX_TOKENS = 256;
  class PeToken  {
	internal String mString;
	internal int mLevel;
    internal PeToken(String s, int l)  {
		mString = s;
		mLevel = l;
    }
    internal void Delete()  {
		mString = null;
    }
    internal String getString()  {
		return (mString);
    }
    internal int getLevel()  {
		 return mLevel;
    }
  }
  PeToken[] mTokens;
  int mCount;
  int mErrCode;
  String mErrMsg;

  internal PeTokenList()  {
    mTokens = new PeToken[PE_MAX_TOKENS];
    for (int i = 0; i < PE_MAX_TOKENS; i++)  {
      mTokens[i] = null;
    }
    mCount = 0;
    mErrCode = 0;
    mErrMsg = null;
  }
  
  internal void clear()  {
    for (int i = 0; i < PE_MAX_TOKENS; i++)  {
      if (mTokens[i] != null)  {
		mTokens[i].Delete();
		mTokens[i] = null;
      }
	}
    mCount = 0;
    mErrCode = 0;
    mErrMsg = null;
  }
  
  internal void Delete()  {
    clear();
	mTokens = null;
  }
  
  internal int getSize()  {
    return (mCount);
  }
  
  PeToken getToken(int n)  {
    return (mTokens[n]);
  }

  internal String getString(int n)  {
    return (getToken(n).getString());
  }

  internal int getLevel(int n)  {
    return (getToken(n).getLevel());
  }

  internal int getErrCode()  {
    return (mErrCode);
  }

  internal String getErrMsg()  {
    return (mErrMsg);
  }

  internal int parse(String str, String name)  {
    if ((str == null) || (str.Length == 0))  {
      clear();
      mErrCode = 456;
      return (-1);
    }

    if ((name != null) && (name.Length > 0))  {
      int at = 0;
      for (;;)  {
	// An occurrence counts only if '[' or '(' follows it after optional whitespace. Otherwise str
	// is trimmed past it and the search repeats, and running out of matches gives code 466.
	at = PeString.IndexOf(str, name);
	if (at >= 0)  {
	  int after = at+name.Length;
	  while ((after < str.Length) && Char.IsWhiteSpace(str[after]))
		  {
		  after++;
		  }
	  if ((after < str.Length) && ((str[after] == '[')||(str[after] == '(')))  {
		str = str.Substring(at);
		break;
	      }
	  else  {
	      str = str.Substring(after);
	      /* not found, keep looking */
	    }
	  }
	else  {
	    clear();
	    mErrCode = 466;

	    /* name was not found */
	    return (-1);
	  }
	}
      }

	// The appended '\0' serves as the end marker for both passes, so the scans test for it rather
	// than for the length.
	String str2 = "\0";
    String s = str + str2;
    char [] ch_buf = s.ToCharArray();
    int pos = 0;
    int h_pos = 0;
    // The compacted text may not grow past this many characters; exceeding it gives code 467.
    int h_cols = 3071;

    /* now eat any leading white-space */
    while (Char.IsWhiteSpace(ch_buf[pos]))
      pos++;

    if (ch_buf[pos] == '\0')  {
      clear();
      mErrCode = 457;
      return (-1);
    }

    if (!(Char.IsLetterOrDigit(ch_buf[pos])))  {
      clear();
      mErrCode = 463;
      return (-1);
    }

    bool q_flag = false;
    int nest_count = 0;

    // Compaction writes into the same buffer. h_pos never passes pos, so characters not yet read
    // are never overwritten.
    ch_buf[h_pos++] = ch_buf[pos++];
	char c = '\0';
    while (ch_buf[pos] != '\0')  {
	/* overflow check */
	if (h_pos > h_cols)  {
	  clear();
	  mErrCode = 467;
	  return (-1);
	}

	c = ch_buf[pos++];

	/* treat parentheses as brackets */
	if (!q_flag)  {
	  if (c == '(')
	    c = '[';
		else if (c == ')')
	    c = ']';
	}

	if (c == '\"')  {
	    q_flag = !(q_flag);
	    if (!q_flag)  {
	      // Whitespace before a closing quote is trimmed. After the quote, only ',', ']' or ')'
	      // may follow, optionally after spaces; anything else gives code 458.
	      while ((h_pos > 0) && (Char.IsWhiteSpace(ch_buf[h_pos-1])))  {
			h_pos--;
		      }

	      ch_buf[h_pos++] = c;

	      while (Char.IsWhiteSpace(c = ch_buf[pos]))  {
		pos++;
	      }

	      if ((ch_buf[pos] != ',') && (ch_buf[pos] != ']') && (ch_buf[pos] != ')'))  {
		clear();
		mErrCode = 458;
		return (-1);
	      }
	      continue;
	    }
	    else  {
	      ch_buf[h_pos++] = c;
	      continue;
	    }
	  }
	else /* Normal character */  {
	  if (q_flag)  {
	    ch_buf[h_pos++] = c;
	    continue;
	  }
		if (!(Char.IsWhiteSpace(c)))  {
		if (c == '[')  {
		nest_count++;
			} else if (c == ']')  {
		// An unmatched ']' ends the scan, and the ']' that closes the outermost bracket is kept
		// and ends it too, so any trailing text is ignored.
		if (nest_count == 0)  {
		        /* Extra rbrack !!! */
		    break;
		  }
		if (--nest_count == 0)  {
		  ch_buf[h_pos++] = c;
		  break;
		}
	      }
	      // Right after a ']', only another ']' or ',' may follow; for example, A[B[1]C] fails
	      // with code 458.
	      if ((h_pos > 0) && (ch_buf[h_pos-1] == ']'))  {
			/* Ok after final ] */
			if ((c != ']') && (c != ',')) {
				   clear();
				   mErrCode = 458;
				   return (-1);
			} 
		      }
	      ch_buf[h_pos++] = c;
	    }
	}
    }				/* while (ch_buf[pos] != 0) */

    ch_buf[h_pos] = '\0';

    if (q_flag)  {
	clear();
	mErrCode = 469;
	return (-1);
    }

    /* an unclosed bracket leaves no end for the second pass */
    if (nest_count != 0)  {
	clear();
	mErrCode = 463;
	return (-1);
    }

    int level = 0;
    int count = 0;
    int i = 0;
    int j;
    int tok_size;
    char delim = '\0';
    char lastc = '\0';
    // For GEOGCS["WGS 84",DATUM["D"]], this loop yields GEOGCS at level 0, WGS 84 and DATUM at
    // level 1, and D at level 2. Each '[' stores its keyword and then raises the level, and the
    // final ']' drops it to 0, which ends the loop.
    for (;;)  {
		/* if delimiter is escaped */
	    if (ch_buf[i] == '"')  {
			j = ++i;
			for (;ch_buf[j] != 0;j++)  {
		    if (ch_buf[j] == '"')
		      break;
		  }
		ch_buf[j++] = '\0';
		// i was already moved past the opening quote and the closing one becomes '\0', so the
		// token excludes both quotes; the character after the quote becomes the delimiter.
		tok_size = j - i - 1;
		}
		else /* not escaped */  {
		j = i;
		for (;ch_buf[j] != 0;j++)  {
		    if ((ch_buf[j] == '[')||(ch_buf[j] == ']')||(ch_buf[j] == ','))
		  break;
		}
		tok_size = j - i;
	    }
	    /* save delimiter */
	delim = ch_buf[j];
	/*null terminate token */
	if (ch_buf[j] != 0)
	    ch_buf[j++] = '\0';

      String stmp = new String(ch_buf, i, tok_size);
      switch(delim)  {
	case '[':
	  // The count is checked before each store, so a 257th token fails with code 468, and mErrMsg
	  // holds the count reached.
	  if (count >= PE_MAX_TOKENS)  {
	    /* Too many tokens */
	    clear();
	    mErrCode = 468;
	    mErrMsg = count.ToString();
	    return (-1);
	  }
	  else  {
	    mTokens[count++] = new PeToken(stmp, level);
	    level++;
	  }
	  break;
	case ']':
	  // A ']' stores the list's last value only when text precedes it, so X[] adds nothing at the
	  // inner level.
	  if (ch_buf[i] != 0)  {
	    if (count >= PE_MAX_TOKENS)  {
	      /* Too many tokens */
	      clear();
	      mErrCode = 468;
	      mErrMsg = count.ToString();
	      return (-1);
	    }
	    else  {
	      mTokens[count++] = new PeToken(stmp, level);
	    }
	  }
	  level--;
	  break;
	case ',':
	  // The empty piece between a ']' and a following ',' is skipped, but an empty value between
	  // two commas is still stored.
	  if (ch_buf[i] != 0 || lastc != ']')  {
	    if (count >= PE_MAX_TOKENS)  {
	      /* Too many tokens */
	      clear();
	      mErrCode = 468;
	      mErrMsg = count.ToString();
	      return (-1);
	    }
	    else  {
	      mTokens[count++] = new PeToken(stmp, level);
	    }
	  }
	  break;
	case '\\':
	  break;
	}
      i = j;
	lastc = delim;
      if (level == 0)
	break;
      stmp = null;
    }
	
    mCount = count;
	ch_buf = null;
    return (0);
  }
}
}
