/*
 * Represents a named transformation method as a PeObject carrying a header, an optional authority
 * and forward, inverse and constants delegates. An instance is built from a registered name
 * checked against PeMethList, from explicit delegates, or by parsing a method token subtree.
 * fromArgs and fromString wrap those paths and return null instead of throwing
 * PeProjectionException. The delegate accessors prefer what is stored on the instance and
 * otherwise ask PeMethList. The authority is built from the header code on first request.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// PeMethod
	/// </summary>
	public class PeMethod:PeObject
	{
		private PeAuthority mAuthority;
		private PeMethodFunction mForward;
		private PeMethodFunction mInverse;
		private PeGTConstFunction mGTconstfunc;

		private void
		init()
		{
			mHdr=new PeHeader(PeDefs.PE_TYPE_METHOD);
			mAuthority=null;
			mForward=null;
			mInverse=null;
			mGTconstfunc=null;
		}

		internal PeMethod()
		{
			init();
		}

		public
		PeMethod(string name)
		{
			PeMethListEntry r=PeMethList.getEntry(name);
			if(r==null)
				throw new PeProjectionException("PeMethod()",305);
			init();
			// The stored name is whatever PeSynonym.lookup returns against the method synonym
			// list, which need not be the string passed in.
			mHdr.setName(PeSynonym.lookup(name,PeMethodSyns.getList()));
			mHdr.setStatus(1);
			PeMethList.fillMethod(this);
		}

		internal
		PeMethod(string name, PeMethodFunction forward,PeMethodFunction inverse, PeGTConstFunction gtConstfunc)
		{

			// Names of 80 or more characters are rejected. A null name passes this check and goes
			// straight to the synonym lookup.
			if(name!=null && name.Length>=80)
				throw new PeProjectionException("PeMethod()",354);
			if(forward==null || inverse==null)
				throw new PeProjectionException("PeMethod()",340);

			init();
			mHdr.setName(PeSynonym.lookup(name,PeMethodSyns.getList()));
			mHdr.setStatus(1);
			mForward=forward;
			mInverse=inverse;
			mGTconstfunc=gtConstfunc;
		}

		public static PeMethod
		fromArgs(string name)
		{
			PeMethod r=null;
			try
			{
				r=new PeMethod(name);
			}
			catch(PeProjectionException)
			{
				r=null;
			}
			return r;
		}

		public static PeMethod
		fromString(string str)
		{
			PeMethod r=null;
			try
			{
				if(str==null)
					throw new PeProjectionException("PeMethod.fromString()",456);

				PeTokenList tl=new PeTokenList();
				if(tl.parse(str,"method")==0)
				{
					r=new PeMethod();
					r.parse(tl,0);
					tl.Delete();
				}
			}
			catch(PeProjectionException)
			{
				r=null;
			}
			return r;
		}

		public override PeObject
		clone()
		{
			PeMethod temp=new PeMethod();
			temp.mForward=this.mForward;
			temp.mInverse=this.mInverse;
			temp.mGTconstfunc=this.mGTconstfunc;
			temp.mHdr=mHdr.clone();
			// The header and authority are cloned, but the delegates are shared with the source,
			// since delegate references are simply copied.
			temp.mAuthority=(mAuthority==null)?null:(PeAuthority)mAuthority.clone();
			return temp;
		}

		public override void
		Delete()
		{
			// Delete nulls mHdr, so it must be the last call on the instance. getAuth and the name
			// accessors read the header.
			mHdr.Delete();
			mHdr=null;
			if(mAuthority!=null)
				mAuthority.Delete();
			mAuthority=null;
			mForward=null;
			mInverse=null;
			mGTconstfunc=null;
		}

		public override bool
		isEqual(PeObject peobj)
		{
			return(peobj!=null && peobj is PeMethod && isEqual((PeMethod)peobj));
		}

		public bool
		isEqual(PeMethod method)
		{
			// Equality compares names only, through PeString.equals. Authority and delegates are
			// ignored.
			return (method!=null && PeString.equals(getName(),method.getName()));
		}

		public override string
		toString()
		{
			return toString(0);
		}

		public override string
		toString(int mode)
		{
			string str;
			PeAuthority auth=null;
			int smode=mode;
			// Mode bit 2 includes the authority and passes the mode on unchanged. Bit 1 alone
			// includes it but clears both low bits first. For example, mode 1 gives smode 0, while
			// mode 3 keeps 3. The output reads METHOD["name"] with ",AUTHORITY…" inserted before
			// the bracket when present.
			if((smode&2)!=0)
				auth=getAuth();
			else if((smode&1)!=0)
			{
				auth=getAuth();
				smode&=~3;
			}
			str=("method").ToUpper()+"["+"\""+getName()+"\"";
			if(auth!=null)
				str=str+","+auth.toString(smode);
			str=str+"]";
			return str;
		}

		public override PeAuthority
		getAuth()
		{
			if(mAuthority!=null)
				return mAuthority;
			// The authority is created only when the header code is positive. A failed
			// construction leaves mAuthority null, so the next call tries again.
			if(mHdr.getCode()>0)
			{
				try
				{
					mAuthority=new PeAuthority(mHdr);
				}
				catch(PeProjectionException)
				{
					mAuthority=null;
				}
				return mAuthority;
			}
			return null;
		}

		public override void
		setAuth(PeAuthority authority)
		{
			if (mAuthority!=null)
				mAuthority.Delete();
			mAuthority=authority;
		}

		public int
		getDefaults(PeParameter[] parms)
		{
			// The array must have exactly 16 slots, otherwise the result is −1. All slots are
			// cleared first, so any slot the defaults function skips reads null. Without a
			// function the count is 0.
			if(parms==null ||parms.Length!=16)
				return -1;
			for(int i=0;i<16;i++)
			{
				parms[i]=null;
			}
			PeGTDefaultsFunction func=PeMethList.getDefaultsFunc(this);
			if(func==null)
				return 0;
			return (func(parms));
		}

		internal PeMethodFunction 
		getForward()
		{
			if(mForward!=null)
				return mForward;
			return PeMethList.getForward(this);
		}
		internal PeMethodFunction 
		getInverse()
		{
			if(mInverse!=null)
				return mInverse;
			return PeMethList.getInverse(this);
		}
		internal PeGTConstFunction
		getGTConstFunc()
		{
			if(mGTconstfunc!=null)
				return mGTconstfunc;
			return PeMethList.getGTconstfunc(this);
		}

		internal int
		parse(PeTokenList tl,int start)
		{
			PeAuthority auth=null;
			string name=null;
			int level,end,n=0;
			int next;

			if(start>=tl.getSize())
				throw new PeProjectionException("PeMethod.parse()",462,PeConvert.itoa(start));

			level=tl.getLevel(start);
			// Finds the end of this subtree: the first token after start whose level is not deeper
			// than the method keyword.
			for(next=start+1;next<tl.getSize();next++)
			{
				if(tl.getLevel(next)<=level)
					break;
			}
			end=next;
			n=end-start;
			// At least the keyword and the name token are required.
			if(n<2)
				throw new PeProjectionException("PeMethod.parse()",459);
			if(!PeString.equals(tl.getString(start),"method"))
				throw new PeProjectionException("PeMethod.parse()",466,"method");
			start++;
			if(tl.getLevel(start)>level+1)
				throw new PeProjectionException("PeMethod.parse()",465);
			name=tl.getString(start);
			start++;
			// Each child either is parsed as the single allowed authority, whose parse returns the
			// next index, or is skipped together with all its deeper tokens.
			for(next=start;next<end;next=n)
			{
				if(tl.getLevel(next)<level+1)
					throw new PeProjectionException("PeMethod.parse()",460);
				if(PeString.equals(tl.getString(next),"authority"))
				{
					if(auth!=null)
						throw new PeProjectionException("PeMethod.parse()",403);
					auth=new PeAuthority();
					n=auth.parse(tl,next);
				}
				else
				{
					n=next+1;
					for(;n<end;n++)
					{
						if(tl.getLevel(n)<=tl.getLevel(next))
							break;
					}
				}
			}
			mHdr.setName(name);
			mHdr.setStatus(2);
			mAuthority=auth;
			// fillMethod runs after the parsed name is set, so the PeMethList lookup can use it.
			PeMethList.fillMethod(this);
			return end;
		}

	}	// class PeMethod
}	// namespace
