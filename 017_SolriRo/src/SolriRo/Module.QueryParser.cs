/*
 * Turns a textual spatial query into byte code in two passes that share a COMPILER_INFO. compile
 * splits the string into byte tokens in cinfo.tokbase, folding keyword and operator spellings into
 * shared token codes, checking that the parentheses balance, and storing the count in
 * cinfo.tokens. yyparse must run afterwards: it walks those tokens one subquery at a time from
 * cinfo.ictok. Each subquery goes to a set_* helper, which checks its token layout, appends
 * instruction bytes at cinfo.codebase[cinfo.iccp] and advances both indexes. yyparse then fills in
 * the jump bytes left after AND and OR, and ends the code with 28; every step returns -2000 on
 * failure and 0 on success.
 */
using System;
using System.Reflection;

namespace SolriRo
{
    internal partial class Module
    {
        /// <summary>
        /// Scans left to right and skips white space; a run that starts with an uppercase letter is
        /// a keyword, and anything else must be one of the punctuation forms below. cinfo.tokens is
        /// reset to 0 first and set to the token count only when the counts of ( and ) match, so a
        /// failed call leaves it 0. tokbase is written without a length check and must be large
        /// enough for every token. Example: "G1 =@ G2" yields three tokens: G1's keyword index, 16
        /// (in) and G2's keyword index.
        /// </summary>
        internal static int compile(string expression, ref COMPILER_INFO cinfo)
        {
            int status;
            int pe = 0; //expression index;
            byte[] tb; //tokenbuffer
            int e;
            int token, pv;
            int kwdnum;
            kwdid kwd;
            int lparen, rparen;

            // These only count parentheses; the order in which they nest is checked by yyparse.
            lparen = 0;
            rparen = 0;

            pe = 0;
            int expLength = expression.Length;

            tb = cinfo.tokbase;
            cinfo.tokens = 0;

            int pt = 0; //token index
            for (pe = 0; pe < expLength; )
            {
                while (pe < expLength && char.IsWhiteSpace(expression[pe]))
                    pe++;
                if (pe == expLength)
                    break;
                // A keyword is an uppercase letter followed by uppercase letters or the digits 1
                // and 2, so "G1" is one run, while in "G3" the run stops before the 3, which then
                // fails as punctuation.
                if (expression[pe] >= 'A' && expression[pe] <= 'Z') //keyword
                {
                    for (e = pe + 1; e < expLength; e++)
                    {
                        if (!(expression[e] >= 'A' && expression[e] <= 'Z' || expression[e] == '1' || expression[e] == '2'))
                            break;
                    }
                    int klen = e - pe;
                    // keyword() binary-searches ShpComp.keywords, and the index it returns serves
                    // as both the kwdid value and, unless folded below, the token code; an unknown
                    // word ends compilation with -2000.
                    kwdnum = keyword(ShpComp.keywords, expression.Substring(pe, klen));
                    if (kwdnum == -2000)
                    {
                        return kwdnum;
                    }
                    pe += klen;
                    kwd = (kwdid)kwdnum;
                    switch (kwd)
                    {
                        // BOUNDARY, INTERIOR and EXTERIOR only qualify a G1 or G2 written just
                        // before them with a dot. pt steps back onto the dot token and is not
                        // advanced again, so the dot is dropped, and the geometry token is
                        // replaced by one of 47 to 52, chosen from the geometry and the keyword.
                        // Example: "G1.INTERIOR" first leaves 13, 44 with pt = 2; here pt becomes
                        // 1, tb[0] becomes 48, and the next token overwrites slot 1.
                        case kwdid.BOUNDARYkwd:
                        case kwdid.INTERIORkwd:
                        case kwdid.EXTERIORkwd:
                            //verify the geometry in front of the dot (G1 or G2)
                            if (pt < 2)
                            {
                                return -2000;
                            }
                            pt--;
                            if (tb[pt] != 44)  //.
                            {
                                return -2000;
                            }
                            pv = tb[pt - 1];
                            switch (pv)
                            {
                                case 13: //G1
                                    switch (kwd)
                                    {
                                        case kwdid.BOUNDARYkwd:
                                            tb[pt - 1] = 47;
                                            break;
                                        case kwdid.INTERIORkwd:
                                            tb[pt - 1] = 48;
                                            break;
                                        case kwdid.EXTERIORkwd:
                                            tb[pt - 1] = 49;
                                            break;
                                        default:
                                            return -2000;
                                    }
                                    break;
                                case 14: //G2
                                    switch (kwd)
                                    {
                                        case kwdid.BOUNDARYkwd:
                                            tb[pt - 1] = 50;
                                            break;
                                        case kwdid.INTERIORkwd:
                                            tb[pt - 1] = 51;
                                            break;
                                        case kwdid.EXTERIORkwd:
                                            tb[pt - 1] = 52;
                                            break;
                                        default:
                                            return -2000;
                                    }
                                    break;
                                default:
                                    return -2000;
                            }
                            continue;
                    }
                    // Keyword indexes that match these offsets from the kwdid values are folded
                    // into the operator tokens named in each case, the same codes the punctuation
                    // forms produce; any other keyword keeps its table index as its token.
                    switch (kwd)
                    {
                        case kwdid.BOUNDARYkwd + 3:
                        case kwdid.CONTAINkwd + 3:
                            tb[pt] = 5; //cross
                            break;
                        case kwdid.NOTkwd + 3:
                        case kwdid.NULLkwd + 3:
                            tb[pt] = 27; //overlap
                            break;
                        case kwdid.ANDkwd + 3:
                        case kwdid.AREAkwd + 3:
                            tb[pt] = 3; //contain
                            break;
                        case kwdid.G1kwd + 3:
                        case kwdid.G2kwd + 3:
                            tb[pt] = 16; //in
                            break;
                        case kwdid.INkwd + 3:
                        case kwdid.INSIDEkwd + 3:
                        case kwdid.INTERIORkwd + 3:
                            tb[pt] = 19; //intersect
                            break;
                        case kwdid.CROSSESkwd + 3:
                        case kwdid.DIMkwd + 3:
                            // When the previous token is 24 (NOT), the two words collapse into one
                            // not-equal token in the previous slot, and continue skips pt++, so no
                            // new token is added.
                            if (pt > 0 && tb[pt - 1] == 24) //NOT in front
                            {
                                tb[pt - 1] = 38; //not equal
                                continue;
                            }
                            tb[pt] = 9; //equal
                            break;
                        case kwdid.INTERSECTIONkwd + 3:
                        case kwdid.LINEARkwd + 3:
                            tb[pt] = 25;
                            break;
                        case kwdid.POINTkwd + 3:
                        case kwdid.RELATEkwd + 3:
                            tb[pt] = 32; //touch
                            break;
                        case kwdid.OVERLAPkwd + 3:
                            tb[pt] = 30;
                            break;
                        default:
                            tb[pt] = (byte)kwdnum;
                            break;
                    }
                    pt++;
                }
                else //punctuation
                {
                    token = expression[pe];
                    switch (token)
                    {
                        case '=':
                            // The single-character "=" case reads one character ahead, so an
                            // expression ending in "=" is taken as a plain equal.
                            switch (pe + 1 < expLength ? expression[pe + 1] : '\0')
                            {
                                // Each two-character form that starts with = consumes both
                                // characters and yields the relation token named in its case; for
                                // example "=&" gives 27.
                                case '*':
                                    tb[pt] = 32; //touch
                                    pt++;
                                    pe += 2;
                                    break;
                                case '@':
                                    tb[pt] = 16; //in
                                    pt++;
                                    pe += 2;
                                    break;
                                case '&':
                                    tb[pt] = 27; //overlap
                                    pt++;
                                    pe += 2;
                                    break;
                                case '/':
                                    tb[pt] = 5; //cross
                                    pt++;
                                    pe += 2;
                                    break;
                                case '!':
                                    tb[pt] = 8; //disjoint
                                    pt++;
                                    pe += 2;
                                    break;
                                case '?':
                                    tb[pt] = 19; //intersect
                                    pt++;
                                    pe += 2;
                                    break;
                                // "==" is taken as plain equal, and both characters are consumed
                                // in two single steps.
                                case '=':
                                    pe++;
                                    tb[pt] = 9; //equal
                                    pt++;
                                    pe++;
                                    break;
                                default:
                                    tb[pt] = 9; //equal
                                    pt++;
                                    pe++;
                                    break;
                            }
                            break;
                        // ! is valid only as the first half of !=; a lone ! or one at the end of
                        // the string fails.
                        case '!':
                            if (pe + 1 >= expLength || expression[pe + 1] != '=')
                            {
                                return -2000;
                            }
                            tb[pt] = 38; //not equal
                            pt++;
                            pe += 2;
                            break;
                        case '(':
                            tb[pt] = 36;
                            pt++;
                            pe++;
                            lparen++;
                            break;
                        case ')':
                            tb[pt] = 37;
                            pt++;
                            pe++;
                            rparen++;
                            break;
                        case '.':
                            tb[pt] = 44;
                            pt++;
                            pe++;
                            break;
                        case ',':
                            tb[pt] = 43;
                            pt++;
                            pe++;
                            break;
                        // <= and >= take two characters; when < or > is the last character, the
                        // length check keeps the lookahead inside the string.
                        case '<':
                            if ((pe + 1 < expression.Length) && (expression[pe + 1] == '='))
                            {
                                tb[pt] = 42;
                                pe += 2;
                            }
                            else
                            {
                                tb[pt] = 40;
                                pe++;
                            }
                            pt++;
                            break;
                        case '>':
                            if ((pe + 1 < expression.Length) && (expression[pe + 1] == '='))
                            {
                                tb[pt] = 41;
                                pe += 2;
                            }
                            else
                            {
                                tb[pt] = 39;
                                pe++;
                            }
                            pt++;
                            break;
                        // A quoted pattern must hold exactly nine characters, with the closing
                        // quote at pe + 10. Either ' or " may open or close it, and the two need
                        // not match. Each character becomes one token from 53 to 58, as listed
                        // below, so a valid pattern always adds nine tokens; a shorter or longer
                        // pattern, or any other character inside it, fails.
                        case '\"':
                        case '\'':
                            if (pe + 10 >= expLength || ((expression[pe + 10] != '"') && (expression[pe + 10] != '\'')))
                            {
                                return -2000;
                            }
                            pe++;
                            // After pe steps past the opening quote, e is the index of the closing
                            // quote.
                            for (e = pe + 9; pe < e; pe++) //nine character pattern string
                            {
                                switch (expression[pe])
                                {
                                    case '*':
                                        tb[pt] = 53;
                                        pt++;
                                        break;
                                    case 'T':
                                        tb[pt] = 54;
                                        pt++;
                                        break;
                                    case 'F':
                                        tb[pt] = 55;
                                        pt++;
                                        break;
                                    case '0':
                                        tb[pt] = 56;
                                        pt++;
                                        break;
                                    case '1':
                                        tb[pt] = 57;
                                        pt++;
                                        break;
                                    case '2':
                                        tb[pt] = 58;
                                        pt++;
                                        break;
                                    default:
                                        return -2000;
                                }
                            }
                            // pe lands after the closing quote.
                            pe = e + 1; //skip the closing quote
                            break;
                        // Any other character, including lowercase letters and digits outside a
                        // quoted pattern, fails.
                        default:
                            return -2000;
                    }
                }
            } // for
            // Only the totals are compared here, so a count mismatch is the only parenthesis error
            // caught in this pass.
            if (lparen != rparen)
            {
                status = -2000;
            }
            else
            {
                cinfo.tokens = pt;
                status = 0;
            }
            return status;
        }
        /// <summary>
        /// Array.BinarySearch needs table sorted under the default string comparison. A miss gives
        /// a negative result, which becomes -2000, the shared failure code that compile checks for;
        /// if the table held equal entries, any one of their indexes could be returned.
        /// </summary>
        internal static int keyword(string[] table, string s)
        {
            int index;
            int kwinx = Array.BinarySearch(table, s);
            if (kwinx >= 0)
                index = kwinx;
            else
                index = -2000;
            return index;
        }
        /// <summary>
        /// Reads tokens from cinfo.ictok up to cinfo.tokens and writes code from cinfo.iccp; the
        /// caller must have set both, along with icodebuffer, because jump targets are stored as
        /// offsets from icodebuffer. Each pass of the outer loop handles one subquery, then any )
        /// tokens, then one joiner: 26 (OR) and 0 (AND) emit an opcode and a placeholder byte, and
        /// 35 emits 5 and, later, a matching 12 after its operand. Any other joiner ends the loop
        /// with tokens left over, which fails.
        /// </summary>
        internal static int yyparse(ref COMPILER_INFO cinfo)
        {
            int status;

            // Each joiner gets one record. icode is the cb index of its placeholder (0 for 35
            // markers), sof is the code offset that a jump aimed at this record lands on, level is
            // the paren depth, and prec is 1 for OR, 3 for AND and 2 for 35 markers and their
            // closing 12. The array has 100 slots, one of which holds the end offset.
            LOGIC_RECORD[] logrec; //logical operators for fixing short-circuit
            int nlog; //number of logical operators
            byte[] tb; //tokenbuffer
            byte[] cb;  //codebuffer
            int ntoken; //number of tokens
            sbyte parenlevel; //number of parenthesis pairs
            // listflag[level] is set after a 35 at that paren depth, so the closing 12 is emitted
            // once the next operand at that depth is complete, including any parenthesized group.
            sbyte[] listflag;
            int i, pp;
            int done;

            done = 1;
            listflag = new sbyte[100];
            logrec = new LOGIC_RECORD[100];
            tb = cinfo.tokbase;
            cb = cinfo.codebase;
            cinfo.ictok = 0;
            ntoken = cinfo.tokens;
            Array.Clear(listflag, 0, 100);

            // Depth starts at 1, and the query is valid only if it ends back at 1; the 100-slot
            // listflag bounds how deep the nesting can go.
            parenlevel = 1;
            nlog = 0;
            int x, y;
            while (true)
            {
                y = 0;
                x = y;
                pp = cinfo.ictok;
                //a single = between geometries means identical
                if (tb[pp] == 9)
                    tb[pp] = 15;
                else if (ShpComp.tokenclass[tb[pp]] == 6)
                {
                    // When a geometry comes first, the = may follow it directly or after NOT, as
                    // in "G1 NOT = G2"; either form becomes 15, which set_id_query maps to
                    // shape_identical_.
                    if (tb[pp + 1] == 9)
                        tb[pp + 1] = 15;
                    else if (tb[pp + 1] == 24 && tb[pp + 2] == 9)
                        tb[pp + 2] = 15;
                }
                //evaluate each sub-query
                if (tb[pp] != 30)
                {
                    // Scans ahead until a class 1 token or a geometry-then-operator form, counting
                    // ( in x and ) in y. This only finds the unclosed ( tokens that open the
                    // subquery; a ) with no earlier unmatched ( in the scan fails. A leading token
                    // 30 skips the scan, leaving x = y = 0.
                    for (; pp < ntoken && ShpComp.tokenclass[tb[pp]] != 1; pp++)
                    {
                        if (ShpComp.tokenclass[tb[pp]] == 6 && ntoken - pp > 2 && ShpComp.tokenclass[tb[pp + 1]] == 0
                            || ntoken - pp > 3 && ShpComp.tokenclass[tb[pp + 2]] == 0 && tb[pp + 1] == 24)
                        {
                            break;
                        }
                        if (tb[pp] == 36)
                        {
                            x++;
                        }
                        else if (tb[pp] == 37)
                        {
                            if (y >= x)
                            {
                                return -2000;
                            }
                            y++;
                        }
                    }
                }
                if (pp == ntoken) //invalid token sequence
                {
                    return -2000;
                }
                // Surplus ( tokens raise parenlevel and must all sit at the start of the subquery,
                // and ictok moves past them. Example: for "((" before a subquery, x = 2 and y = 0,
                // so parenlevel grows by 2 and ictok advances two tokens; if the surplus ( tokens
                // are not all leading, d stays nonzero and the parse fails.
                if (x > y) //check number of ( and ) in the subquery
                {
                    int d;
                    d = x - y;
                    parenlevel += (sbyte)d;
                    pp = cinfo.ictok;
                    //skip over (
                    for (; d != 0 && tb[pp] == 36; pp++, d--)
                    { }
                    if (d != 0) //invalid
                    {
                        return -2000;
                    }
                    cinfo.ictok = pp;
                }
                // The class of the subquery's first token picks the helper; each helper checks its
                // own token layout, writes its code and moves cinfo.ictok past the tokens it used.
                switch (ShpComp.tokenclass[tb[cinfo.ictok]])
                {
                    case 0:
                    case 11:
                        status = set_spatialrelation_query(ref cinfo);
                        break;
                    case 6:
                        status = set_id_query(ref cinfo);
                        break;
                    case 3:
                    case 4:
                        status = set_comparison_query(ref cinfo);
                        break;
                    case 13:
                        status = set_geometry_query(ref cinfo);
                        break;
                    default:
                        status = -2000;
                        break;
                }
                if (status != 0)
                    return status;
                pp = cinfo.ictok;
                // After a subquery, this emits the pending closing 12 for a 35 at the current
                // depth, then consumes each ) in turn. The flag is checked again at each outer
                // depth, so a 35 placed before a group closes only after the whole group; a depth
                // below 0 fails.
                while (true)
                {
                    if (listflag[parenlevel] != 0)
                    {
                        // The 12's own code offset becomes this record's sof, so jumps from
                        // earlier AND and OR records can land on it.
                        logrec[nlog].sof = (byte)(cinfo.iccp - cinfo.icodebuffer);
                        logrec[nlog].icode = 0;
                        logrec[nlog].level = parenlevel;
                        logrec[nlog].prec = 2;
                        nlog++;
                        listflag[parenlevel] = 0;
                        cb[cinfo.iccp] = 12;
                        cinfo.iccp = cinfo.iccp + 1;
                    }
                    if (pp >= ntoken || tb[pp] != 37)
                        break;
                    parenlevel--;
                    if (parenlevel < 0)
                    {
                        return -2000;
                    }
                    pp++;
                }
                cinfo.ictok = pp;
                if (pp >= ntoken) //done with query
                    break;
                // OR and AND each write their opcode followed by a placeholder byte, whose cb
                // index is saved in icode; the placeholder is filled in after parsing with the
                // offset to jump to. ictok is advanced past the joiner before the next subquery.
                switch (tb[pp])
                {
                    case 26: //OR
                        cb[cinfo.iccp] = 13;
                        cinfo.iccp = cinfo.iccp + 1;
                        //save the position to fix in case of short circuit.
                        logrec[nlog].icode = cinfo.iccp;
                        cinfo.iccp = cinfo.iccp + 1;
                        logrec[nlog].sof = 0;
                        logrec[nlog].level = parenlevel;
                        logrec[nlog].prec = 1;
                        nlog++;
                        break;
                    case 0: //AND
                        cb[cinfo.iccp] = 14;
                        cinfo.iccp = cinfo.iccp + 1;
                        logrec[nlog].icode = cinfo.iccp;
                        cinfo.iccp = cinfo.iccp + 1;
                        logrec[nlog].sof = 0;
                        logrec[nlog].level = parenlevel;
                        logrec[nlog].prec = 3;
                        nlog++;
                        break;
                    // 35 has no placeholder: it records its own offset as a jump target, emits 5
                    // and sets listflag so that the matching 12 follows its operand.
                    case 35:
                        logrec[nlog].sof = (byte)(cinfo.iccp - cinfo.icodebuffer);
                        logrec[nlog].icode = 0;
                        logrec[nlog].level = parenlevel;
                        logrec[nlog].prec = 2;
                        nlog++;
                        cb[cinfo.iccp] = 5;
                        cinfo.iccp = cinfo.iccp + 1;
                        listflag[parenlevel] = 1;
                        break;
                    default:
                        done = 0;
                        break;
                }
                if (done == 0)
                    break;
                cinfo.ictok = cinfo.ictok + 1;
            }
            // Leftover tokens, for example after an unknown joiner, or a depth other than 1
            // rejects the query.
            if ((parenlevel != 1) || (cinfo.ictok < ntoken))
            {
                status = -2000;
            }
            else
            {
                // The extra record logrec[nlog] holds the end offset, where 28 is written below.
                // For each OR or AND, the jump target is the first later record at the same depth
                // with a higher prec, or at a shallower depth; with none, it jumps to the end.
                // Example with icodebuffer 0 and two-byte operands, "A OR B AND C": the
                // placeholders are at 3 and 7 and the end is 10, so OR's placeholder gets 8 (C's
                // code) and AND's gets 10. sof is a byte, so only the low eight bits of an offset
                // are kept.
                if (nlog != 0) //has logical operators
                {
                    logrec[nlog].sof = (byte)(cinfo.iccp - cinfo.icodebuffer);
                    for (i = 0; i < nlog; i++)
                    {
                        if (logrec[i].prec == 2)
                            continue;
                        sbyte lev = logrec[i].level;
                        for (pp = i + 1; pp < nlog; pp++)
                        {
                            if (lev == logrec[pp].level && logrec[i].prec < logrec[pp].prec || lev > logrec[pp].level)
                            {
                                if (logrec[pp].sof == 0)
                                {
                                    // An OR or AND target lands one byte past that record's
                                    // placeholder, measured from icodebuffer, and the value is
                                    // cached in sof.
                                    logrec[pp].sof = (byte)(logrec[pp].icode - cinfo.icodebuffer + 1);
                                }
                                cb[logrec[i].icode] = logrec[pp].sof;
                                break;
                            }
                            lev = (lev < logrec[pp].level) ? lev : logrec[pp].level;
                        }
                        if (pp == nlog)  //fix up to the end
                            cb[logrec[i].icode] = logrec[nlog].sof;
                    }
                }
                // 28 ends the code and sits at the end offset recorded above.
                cb[cinfo.iccp] = 28;
                cinfo.iccp = cinfo.iccp + 1;
                status = 0;
            }
            return status;
        }
        /// <summary>
        /// Accepts two layouts. The first is token 31, then = or !=, then a class 11 value: three
        /// tokens, emitting 24. The second is an operator, then ( geometry , geometry ), then = or
        /// !=, then a class 11 value: eight tokens, emitting the relation instruction and a packed
        /// operand byte. In both, = FALSE or != TRUE appends 27 to negate the result, and
        /// cinfo.ictok moves past the tokens used.
        /// </summary>
        internal static int set_spatialrelation_query(ref COMPILER_INFO cinfo)
        {
            int status;

            int ictok;
            byte[] opcode2 = new byte[2];
            byte[] cb;  //codebuffer
            byte[] tb = cinfo.tokbase;
            int ntoken = cinfo.tokens;
            instruction opcode;
            cb = cinfo.codebase;
            ictok = cinfo.ictok;
            if (tb[ictok] == 31)
            {
                if (ntoken - ictok < 3)
                    status = -2000;
                else if ((tb[ictok + 1] != 9 && tb[ictok + 1] != 38) || ShpComp.tokenclass[tb[ictok + 2]] != 11)
                    status = -2000;
                else
                {
                    cb[cinfo.iccp] = 24;
                    cinfo.iccp = cinfo.iccp + 1;
                    if (tb[ictok + 1] == 9 && tb[ictok + 2] == 12 || tb[ictok + 1] == 38 && tb[ictok + 2] == 34) //= FALSE or != TRUE
                    {
                        cb[cinfo.iccp] = 27; //negate
                        cinfo.iccp = cinfo.iccp + 1;
                    }
                    cinfo.ictok = cinfo.ictok + 3;
                    status = 0;
                }
                return status;
            }
            if (ntoken - ictok < 8)
            {
                return -2000;
            }
            if (tb[ictok + 1] != 36 || ShpComp.tokenclass[tb[ictok + 2]] != 6 || tb[ictok + 3] != 43 || ShpComp.tokenclass[tb[ictok + 4]] != 6 || tb[ictok + 5] != 37
                || ((tb[ictok + 6] != 9 && tb[ictok + 6] != 38) || ShpComp.tokenclass[tb[ictok + 7]] != 11))
            {
                return -2000;
            }
            // The token codes here are the ones compile folds keywords and = forms into, plus 15
            // from yyparse's rewrite of an = used as the operator.
            switch (tb[ictok])
            {
                case 32:
                    opcode = instruction.shape_touch_;
                    break;
                case 5:
                    opcode = instruction.shape_cross_;
                    break;
                case 27:
                    opcode = instruction.shape_overlap_;
                    break;
                case 3:
                    opcode = instruction.shape_contain_;
                    break;
                case 16:
                    opcode = instruction.shape_in_;
                    break;
                case 15:
                    opcode = instruction.shape_identical_;
                    break;
                case 8:
                    opcode = instruction.shape_disjoint_;
                    break;
                case 19:
                    opcode = instruction.shape_intersect_;
                    break;
                default:
                    return -2000;
            }
            int i;
            int spp; // position of the geometry
            spp = 2;

            // spp is 2 for the first operand and 4 for the second, set by the loop's increment.
            for (i = 0; i < 2; i++, spp = 4)
            {
                opcode2[i] = TokenToExposure(tb[ictok + spp]);
                if (opcode2[i] == 0)
                {
                    return -2000;
                }
            } // for 0,1
            // TokenToExposure results carry the geometry in bits 4 and 8 (value 12 when both present); both G1
            // and G2 must appear between the two arguments.
            if (((opcode2[0] | opcode2[1]) & 12) != 12)
            {
                status = -2000;
            }
            else if (opcode != instruction.shape_intersect_ && (opcode2[0] | opcode2[1]) != 12)
            {
                // This branch is reached when an operand sets bits outside 12; only
                // shape_intersect_ accepts that, and every other relation fails here.
                status = -2000;
            }
            else
            {
                // The first operand goes in the high nibble and the second in the low one;
                // exposures 4 and 8, for example, pack to 4 << 4 | 8 = 72. Because order matters,
                // (G1, G2) and (G2, G1) give different bytes.
                opcode2[0] = (byte)(opcode2[0] << 4 | opcode2[1]);
                cb[cinfo.iccp] = (byte)opcode; cinfo.iccp = cinfo.iccp + 1;
                cb[cinfo.iccp] = opcode2[0]; cinfo.iccp = cinfo.iccp + 1;
                if (tb[ictok + 6] == 9 && tb[ictok + 7] == 12 || tb[ictok + 6] == 38 && tb[ictok + 7] == 34) //= FALSE or != TRUE
                {
                    cb[cinfo.iccp] = 27; //negate
                    cinfo.iccp = cinfo.iccp + 1;
                }
                cinfo.ictok = cinfo.ictok + 8;
                status = 0;
            }
            return status;
        }
        /// <summary>
        /// Handles the infix form: geometry, optional NOT, relation operator, geometry. For
        /// example, "G1 NOT =&amp; G2" gives ofs = 2 and uses four tokens. yyparse calls this only
        /// when the first token is class 6, so only the second operand's class is checked here. NOT
        /// appends 27, and the operand checks and packing match set_spatialrelation_query.
        /// </summary>
        internal static int set_id_query(ref COMPILER_INFO cinfo)
        {
            int status;

            int ictok = cinfo.ictok;
            byte[] opcode2;
            int orv, ofs;
            byte[] tb = cinfo.tokbase; // token base
            byte[] cb = cinfo.codebase; // code base
            opcode2 = new byte[2];
            instruction opcode;

            // A NOT at position 1 shifts the operator and the second operand one slot to the
            // right.
            ofs = (tb[ictok + 1] != 24) ? 1 : 2; //NOT
            int ntoken = cinfo.tokens;
            if (ntoken - ictok < ofs + 2)
            {
                return -2000;
            }
            if (ShpComp.tokenclass[tb[ictok + ofs]] != 0 || ShpComp.tokenclass[tb[ictok + ofs + 1]] != 6)
            {
                return -2000;
            }
            orv = tb[ictok + ofs];
            switch (orv)
            {
                case 32:
                    opcode = instruction.shape_touch_;
                    break;
                case 5:
                    opcode = instruction.shape_cross_;
                    break;
                case 27:
                    opcode = instruction.shape_overlap_;
                    break;
                case 3:
                    opcode = instruction.shape_contain_;
                    break;
                case 16:
                    opcode = instruction.shape_in_;
                    break;
                case 15:
                    opcode = instruction.shape_identical_;
                    break;
                case 8:
                    opcode = instruction.shape_disjoint_;
                    break;
                case 19:
                    opcode = instruction.shape_intersect_;
                    break;
                default:
                    return -2000;
            }
            int spp; // position of the geometry
            int i;
            spp = 0;
            // spp is 0 for the first operand, then ofs + 1 for the second.
            for (i = 0; i < 2; spp = ofs + 1, i++)
            {
                opcode2[i] = TokenToExposure(tb[ictok + spp]);
                if (opcode2[i] == 0)
                    return -2000;
            }
            if (((opcode2[0] | opcode2[1]) & 12) != 12)
                status = -2000;
            else if (opcode != instruction.shape_intersect_ && (opcode2[0] | opcode2[1]) != 12)
                status = -2000;
            else
            {
                opcode2[0] = (byte)(opcode2[0] << 4 | opcode2[1]);
                cb[cinfo.iccp] = (byte)opcode; cinfo.iccp = cinfo.iccp + 1;
                cb[cinfo.iccp] = opcode2[0]; cinfo.iccp = cinfo.iccp + 1;
                if (tb[ictok + 1] == 24) //NOT
                {
                    cb[cinfo.iccp] = 27; //negate
                    cinfo.iccp = cinfo.iccp + 1;
                }
                cinfo.ictok = cinfo.ictok + (ofs + 2);
                status = 0;
            }
            return status;
        }
        /// <summary>
        /// Compiles operand, comparison, operand in postfix order: both operands' push code is
        /// written before the compare opcode. For example, AREA &gt;= followed by another dimension
        /// term emits push_area_dim_, the second push, then compare_GE_.
        /// </summary>
        internal static int set_comparison_query(ref COMPILER_INFO cinfo)
        {
            instruction opcode;
            int status;
            int orv, ntoken;
            byte[] tb = cinfo.tokbase;
            byte[] cb = cinfo.codebase;
            if (set_dimension_query(ref cinfo) != 0)
                return -2000;
            ntoken = cinfo.tokens;
            // The first operand may use up the last token, leaving no operator to read.
            if (cinfo.ictok >= ntoken)
                return -2000;
            orv = tb[cinfo.ictok];
            switch (orv)
            {
                case 9:
                    opcode = instruction.compare_EQ_;
                    break;
                case 38:
                    opcode = instruction.compare_NE_;
                    break;
                case 39:
                    opcode = instruction.compare_GT_;
                    break;
                case 40:
                    opcode = instruction.compare_LT_;
                    break;
                case 41:
                    opcode = instruction.compare_GE_;
                    break;
                case 42:
                    opcode = instruction.compare_LE_;
                    break;
                default:
                    return -2000;
            }
            cinfo.ictok = cinfo.ictok + 1;
            if (set_dimension_query(ref cinfo) != 0)
                status = -2000;
            else
            {
                cb[cinfo.iccp] = (byte)opcode;
                cinfo.iccp = cinfo.iccp + 1;
                status = 0;
            }
            return status;
        }
        /// <summary>
        /// A single token pushes one value and advances one token; tokens 23 and 25 both push nil.
        /// Token 7 starts a parenthesized argument list that set_dimension_dim handles, including
        /// its own advancing and emitting.
        /// </summary>
        internal static int set_dimension_query(ref COMPILER_INFO cinfo)
        {
            instruction opcode;
            int status;
            byte[] tb = cinfo.tokbase;
            byte[] cb = cinfo.codebase;
            int ntoken = cinfo.tokens;
            if (cinfo.ictok >= ntoken)
            {
                return -2000;
            }
            int orv = tb[cinfo.ictok];
            switch (orv)
            {
                case 1:
                    opcode = instruction.push_area_dim_; //AREA
                    break;
                case 22:
                    opcode = instruction.push_linear_dim_;
                    break;
                case 23:
                    opcode = instruction.push_nil_;
                    break;
                case 25:
                    opcode = instruction.push_nil_;
                    break;
                case 29:
                    opcode = instruction.push_point_dim_;
                    break;
                case 7:
                    status = set_dimension_dim(ref cinfo);
                    return status;
                default:
                    return -2000;
            }
            cinfo.ictok = cinfo.ictok + 1;
            cb[cinfo.iccp] = (byte)opcode;
            cinfo.iccp = cinfo.iccp + 1;
            status = 0;
            return status;
        }
        /// <summary>
        /// Compiles a 16-token form: operator, (, geometry, comma, geometry, comma, the nine
        /// pattern tokens from compile's quoted string, then ). The two geometries must be G1 and
        /// G2 in either order. It emits 23 and then packs the pattern: as dimension values in five
        /// bytes when any digit appears, otherwise as T, F and * codes in three bytes. ictok
        /// advances by 16.
        /// </summary>
        internal static int set_geometry_query(ref COMPILER_INFO cinfo)
        {
            int status;
            int ictok = cinfo.ictok;
            int lbound;
            int i;
            byte sb;
            byte[] tb = cinfo.tokbase; //token buffer
            byte[] cb = cinfo.codebase; //code buffer
            byte[] sa = new byte[9];
            int[] map = new int[9];
            // map sends the pattern character at position k to sa[map[k]]; for example, the first
            // character lands in sa[4] and the fifth in sa[0]. The transpose below treats sa as a
            // 3x3 matrix in this layout.
            map[0] = 4;
            map[1] = 3;
            map[2] = 5;
            map[3] = 1;
            map[4] = 0;
            map[5] = 2;
            map[6] = 7;
            map[7] = 6;
            map[8] = 8;
            int boundval = 0;
            int ntoken = cinfo.tokens;
            if ((ntoken - ictok) < 16)
            {
                return -2000;
            }
            if (tb[ictok + 1] != 36 || ShpComp.tokenclass[tb[ictok + 2]] != 6
                || tb[ictok + 3] != 43 || ShpComp.tokenclass[tb[ictok + 4]] != 6
                || tb[ictok + 5] != 43 || tb[ictok + 15] != 37)
            {
                return -2000;
            }
            for (lbound = 6; lbound < 15; lbound++)
            {
                if (ShpComp.tokenclass[tb[ictok + lbound]] != 12)
                {
                    return -2000;
                }
            } // for
            // Only G1 with G2 or G2 with G1 passes; the empty block is the accepted branch.
            if (tb[ictok + 2] == 13 && tb[ictok + 4] == 14 || tb[ictok + 2] == 14 && tb[ictok + 4] == 13)
            { }
            else
            {
                return -2000;
            }
            cb[cinfo.iccp] = 23; cinfo.iccp = cinfo.iccp + 1;
            ictok = ictok + 6;
            // Dimension coding: F is 0, the digits 0, 1 and 2 become the bits 1, 2 and 4, T is 7
            // (all three bits) and * is 6. boundval records whether any digit appeared.
            for (lbound = 0; lbound < 9; lbound++)
            {
                switch (tb[ictok + lbound])
                {
                    case 53: //*
                        sa[map[lbound]] = 6;
                        break;
                    case 54: //T
                        sa[map[lbound]] = 7;
                        break;
                    case 55: //F
                        sa[map[lbound]] = 0;
                        break;
                    case 56: //0
                        sa[map[lbound]] = 1;
                        boundval = 1;
                        break;
                    case 57: //1
                        sa[map[lbound]] = 2;
                        boundval = 1;
                        break;
                    case 58: //2
                        sa[map[lbound]] = 4;
                        boundval = 1;
                        break;
                }
            }
            // Without digits, the pattern is recoded with * as 0, T as 1 and F as 2, overwriting
            // the first pass.
            if (boundval == 0)
            {
                for (lbound = 0; lbound < 9; lbound++)
                {
                    switch (tb[ictok + lbound])
                    {
                        case 53: //*
                            sa[map[lbound]] = 0;
                            break;
                        case 54: //T
                            sa[map[lbound]] = 1;
                            break;
                        case 55: //F
                            sa[map[lbound]] = 2;
                            break;
                    }
                }
            }
            // With G2 first, the pattern is transposed by treating sa as a 3x3 matrix in row
            // order: cells 1 and 3, 2 and 6, and 5 and 7 swap.
            if (tb[cinfo.ictok + 2] == 14) //G2 comes first
            {
                sb = sa[1]; sa[1] = sa[3]; sa[3] = sb;
                sb = sa[2]; sa[2] = sa[6]; sa[6] = sb;
                sb = sa[5]; sa[5] = sa[7]; sa[7] = sb;
            }
            int value;
            // Dimension patterns pack two three-bit cells per byte, giving five bytes for nine
            // cells; the last byte holds only cell 8. The first byte gets bit 64, which marks the
            // five-byte format for the reader (shape_relate_).
            if (boundval != 0)
            {
                //two values of 3 bits per byte
                value = 0;
                // Example: sa[0] = 7 and sa[1] = 2 give (7 << 3) | 2 = 58, and bit 64 makes the
                // first byte 122. A pair that packs to 0 is written as 128 instead, so none of
                // these bytes is 0.
                for (i = 0; i < 9; i++)
                {
                    lbound = i % 2;
                    if (lbound != 0)
                        value = value << 3;
                    value = value | sa[i];
                    if (lbound == 1 || i == 8)
                    {
                        if (value == 0)
                            value = 128;
                        // Here lbound equals i only when i is 1, so this sets 64 only on the first
                        // packed byte.
                        if (lbound == i)
                            value = value | 64;
                        cb[cinfo.iccp] = (byte)value;
                        cinfo.iccp = cinfo.iccp + 1;
                        value = 0;
                    }
                }
            }
            else
            {
                //code the value for T F *
                value = 0;
                // Packs three cells per byte at two bits each, first cell highest: sa[0..2] = 1,
                // 2, 0 gives (1 << 4) | (2 << 2) | 0 = 24. Three bytes result, with 0 again
                // written as 128. No byte here can exceed 42 or equal 128 | 64, so bit 64 stays
                // clear and the first byte tells the two formats apart.
                for (i = 0; i < 9; i++)
                {
                    lbound = i % 3;
                    if (lbound != 0)
                        value = value << 2;
                    value = value | sa[i];
                    if (lbound == 2)
                    {
                        if (value == 0)
                            value = 128;
                        cb[cinfo.iccp] = (byte)value;
                        cinfo.iccp = cinfo.iccp + 1;
                        value = 0;
                    }
                }
            }
            cinfo.ictok = cinfo.ictok + 16;
            status = 0;
            return status;
        }
        /// <summary>
        /// Compiles token 7 followed by ( geometry ) or ( geometry , geometry ). One operand emits
        /// dim_ and its exposure byte; two emit dim2_ and both exposures packed into the high and
        /// low nibbles. The two operands must differ in their bits under 12, so the same geometry
        /// twice fails. Example: 7, (, X, ) is the minimum of four tokens and moves ictok forward
        /// by 4.
        /// </summary>
        internal static int set_dimension_dim(ref COMPILER_INFO cinfo)
        {
            int status;
            int ictok = cinfo.ictok;
            byte[] orv = new byte[2];
            byte[] tb = cinfo.tokbase;
            instruction opcode;
            byte[] cb = cinfo.codebase;
            int ntoken = cinfo.tokens;
            if ((ntoken - ictok) < 4)
            {
                return -2000;
            }
            if (tb[ictok + 1] != 36) //(
            {
                return -2000;
            }
            ictok = ictok + 2;
            int i;
            for (i = 0; ; i++)
            {
                orv[i] = TokenToExposure(tb[ictok]);
                if (orv[i] == 0)
                {
                    return -2000;
                }
                // A comma after the first argument needs room for argument, comma, argument and ),
                // four tokens from here, before moving to the second. After the second argument
                // the loop always stops, so a third argument fails the ) check.
                if (tb[ictok + 1] == 43 && i == 0) //second argument
                {
                    if ((ntoken - ictok) < 4)
                    {
                        return -2000;
                    }
                    ictok = ictok + 2;
                    continue;
                }
                break;
            } // for
            if (tb[ictok + 1] != 37) //)
            {
                return -2000;
            }
            if (i == 0)
                opcode = instruction.dim_;
            else
            {
                if ((orv[0] & 12) == (orv[1] & 12))
                {
                    return -2000;
                }
                orv[0] = (byte)(orv[0] << 4 | orv[1]);
                opcode = instruction.dim2_;
            }
            cb[cinfo.iccp] = (byte)opcode; cinfo.iccp = cinfo.iccp + 1;
            cb[cinfo.iccp] = orv[0]; cinfo.iccp = cinfo.iccp + 1;
            // ictok points at the last argument, so adding 2 steps past the ).
            cinfo.ictok = ictok + 2;
            status = 0;
            return status;
        }
    }
}
