/*
 * Shared delegates that do nothing or return default values. They fill places where a non-null
 * callback is required but no behaviour is wanted; each closed generic type holds its own
 * instances.
 */
using System;

namespace SELVEREN.MvvmLight.CF.Extra.Binding {

    internal static class Stubs {
        public static readonly Action Nop = () => { };
    }

	internal static class Stubs<T> {
		public static readonly Action<T> NoOp = _ => { };
        public static readonly Func<T> DefaultParam = () => default(T);
	}

	internal static class Stubs<T, U> {
	    public static readonly Func<T, U> DefaultParam = _ => default(U);
    }

}
