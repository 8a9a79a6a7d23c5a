/*
 * Binds a MethodInfo to an instance as a typed delegate. The cast goes through object because
 * TDelegate has no Delegate constraint.
 */
using System;
using System.Reflection;

namespace SELVEREN.MvvmLight.CF.Extra.Binding {
    internal static class ReflectionHelper {
        public static TDelegate CreateDelegate<TDelegate>(object o, MethodInfo method) {
            return (TDelegate) (object) Delegate.CreateDelegate(typeof (TDelegate), o, method);
        }
    }
}
