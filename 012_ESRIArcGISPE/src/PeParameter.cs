/*
 * Represents one named numeric parameter that can be built from a name and value, or parsed from a
 * bracketed token list, and can be printed back as PARAMETER["name",value,AUTHORITY...]. Both
 * paths map the name through the parameter synonym list and then call PeParmList.setCode. The
 * authority is parsed, set directly, or built lazily from the header code. The static factories
 * catch PeProjectionException and return null instead of throwing.
 */
using System;
namespace ESRI.ArcGIS.PE {
public class PeParameter : PeObject {
private PeAuthority mAuthority;
private double mValue;

void init() {
	mHdr = new PeHeader(32768);
	mAuthority = null;
	mValue = 0.0;
	}
/// <summary>
/// Leaves the header name unset and the value at 0.0 until parse fills them; fromString depends on
/// this.
/// </summary>
internal PeParameter() {
	init();
	}

public PeParameter(string name,double value) {
	// Names of 80 characters or more are rejected with error 354; a null name passes this check.
	if ((name != null) && (name.Length >= 80))
	{
		throw new PeProjectionException("PeParameter()", 354, name);
	}

	init();
	mHdr.setName(PeSynonym.lookup(name, PeParameterSyns.getList()));
	// Status 1 marks a parameter built from arguments, while parse sets 2.
	mHdr.setStatus(1);
	mAuthority = null;
	mValue = value;
	PeParmList.setCode(this);
	}

public static PeParameter fromArgs(string name,double value) {
	PeParameter param=null;
	try {
		param = new PeParameter(name, value);
	}
	catch (PeProjectionException) {
		param = null;
		}

	return param;
	}
public static PeParameter fromString(string str) {
	PeParameter param=null;

	try {
		// A null string is turned into error 456 so it reaches the same catch block and produces
		// null.
		if (str == null) {
			throw new PeProjectionException("PeParameter.fromString()", 456);
		}

		var tokenlist=new PeTokenList();
		// A nonzero parse result skips building the object, so param stays null.
		if (tokenlist.parse(str, "parameter") == 0) {
			param=new PeParameter();
			param.parse(tokenlist, 0);
			tokenlist.Delete();
			}
		}
		catch (PeProjectionException) {
			param = null;
			}

		return param;
	}

//*************Object methods*************/
public override PeObject clone() {
	// The header and any authority are copied through their own clone methods; a null authority
	// stays null.
	return new PeParameter
	{
		mValue = this.mValue,
		mHdr = this.mHdr.clone(),
		mAuthority = this.mAuthority == null ? null : (PeAuthority)mAuthority.clone()
	};
	}

/// <summary>
/// After this call mHdr is null, so any later call that reads the header throws; the object must
/// not be used again.
/// </summary>
public override void Delete() {
	mHdr.Delete();
	mHdr = null;
	if (mAuthority != null)
		mAuthority.Delete();
	mAuthority = null;
	}

public override bool isEqual(PeObject peobj) {
	if ((peobj != null) && peobj is PeParameter) {
		return(isEqual((PeParameter)peobj));
		}
	return false;
	}

/// <summary>
/// Compares only the name and the value, the value through PE_EQ; authorities are ignored, so two
/// parameters that differ only in authority count as equal.
/// </summary>
public bool isEqual(PeParameter param) {
	if ((param != null) &&
		PeString.equals(getName(), param.getName()) &&
		PeMacros.PE_EQ(mValue, param.mValue)) {
		return true;
		}
	return false;
	}

public override string toString() {
	return toString(0);
	}

public override string toString(int mode) {
	PeAuthority authority=null;
	int mode2=mode;
	// Bit 2 prints the authority and passes the mode through unchanged; bit 1 alone prints it but
	// clears bit 1 first. For example, mode 1 gives authority.toString(0), mode 3 gives
	// toString(3), and mode 0 prints no authority.
	if ((mode2 & 2)!=0) {
		authority=getAuth();
		} else
	if ((mode2 & 1)!=0) {
		authority=getAuth();
		mode2&=~1;
		}
	string str="parameter".ToUpper() + "[\"" + getName()
		+ "\"," + PeConvert.dtoa(mValue);
	if (authority!=null)
		str+=","+authority.toString(mode2);
	str+="]";

	return str;
	}


public override PeAuthority getAuth() {
	if (mAuthority!=null)
		return mAuthority;
	// With no stored authority, one is built from the header only when the code is positive. A
	// failed build is not cached, so the next call tries again.
	if (mHdr.getCode()>0) {
		try {
			mAuthority = new PeAuthority(mHdr);
			}
		catch (PeProjectionException) {
			mAuthority = null;
			}
		return mAuthority;
		}
	return null;
	}

/// <summary>
/// Takes ownership of the new authority and deletes any previous one first.
/// </summary>
public override void setAuth(PeAuthority authority) {
	if (mAuthority != null)
		mAuthority.Delete();
	mAuthority = authority;
	}

//*************Parameter methods*************/
public double getValue() {
	return mValue;
	}
public void setValue(double value) {
	mValue = value;
	}
public void setName(string name) {
	mHdr.setName(name);
	}

public int getIndex() {
	return PeParmList.getIndex(getCode());
	}

/*-----------------------parse-----------------------------------
Parse a Parameter
*/
internal int parse(PeTokenList tl, int start)
{
	// Parses the token at start as PARAMETER[name, value, ...] and returns the index just past its
	// last nested token, so the caller can continue from there.
	var authority=null as PeAuthority;
	var name=null as string;
	var val=0.0;
	int where = 0;

	if (start >= tl.getSize()) {
		throw new PeProjectionException("PeParameter.parse()", 462, PeConvert.itoa(start));
		}

	// The parameter ends at the first later token whose nesting level is not deeper than the
	// keyword's; every token in between belongs to it.
	int level = tl.getLevel(start);
	int here;
	for (here = start+1; here < tl.getSize(); here++)
		if (tl.getLevel(here) <= level) {
			break;
		}

	int stopper = here;
	int size = stopper - start;
	// Fewer than three tokens means the keyword, name and value cannot all be present; a span of
	// exactly three tokens passes.
	if (size < 3) {
		throw new PeProjectionException("PeParameter.parse()", 459);
	}

	if (!PeString.equals(tl.getString(start), "parameter")) {
		throw new PeProjectionException("PeParameter.parse()", 466, "parameter");
		}

	start++;
	// The name must sit directly inside the brackets, one level below the keyword.
	if (tl.getLevel(start) > level+1) {
		throw new PeProjectionException("PeParameter.parse()", 465);
		}
	name=tl.getString(start);

	start++;
	val=PeConvert.atod(tl.getString(start));

	start++;
	// Each trailing token must still lie inside the parameter. AUTHORITY is parsed at most once,
	// and a second one raises error 403. Any other item is skipped together with its nested
	// tokens.
	for (here = start; here < stopper; here = where) {
		if (tl.getLevel(here) < level + 1) {
			throw new PeProjectionException("PeParameter.parse()", 460);
			}
		if (PeString.equals("authority", tl.getString(here))) {
			if (authority != null) {
				throw new PeProjectionException("PeParameter.parse()", 403);
			}
			authority=new PeAuthority();
			where = authority.parse(tl, here);
		} else {
			where = here + 1;
			for (; where < stopper; ++where)
				if (tl.getLevel(where) <= tl.getLevel(here))
					break;
		}
	}

	// Fields are assigned only after the whole span has parsed, so an exception leaves this object
	// unchanged.
	mHdr.setName(PeSynonym.lookup(name, PeParameterSyns.getList()));
	mHdr.setStatus(2);
	mAuthority = authority;
	mValue=val;
	PeParmList.setCode(this);

	return stopper;
}
}
}
