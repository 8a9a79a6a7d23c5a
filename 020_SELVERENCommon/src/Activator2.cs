using System;
using System.Reflection;

namespace SELVEREN.Common
{
    /// <summary>
    /// Creates class instances. <c>Activator</c> is missing some methods in the Compact Framework, so this
    /// class adds them.
    /// </summary>
    public static class Activator2
    {
        /// <summary>
        /// Creates an instance of the specified type input using the constructor that best matches the specified parameters. 
        /// </summary>
        /// <param name="t">The type of the object to create. </param>
        /// <param name="args">
        /// An array of arguments that match in number, order, and type the parameters of the constructor to invoke. 
        /// If args is an empty array or a null reference, the constructor that takes no parameters is invoked.
        /// </param>
        /// <returns>A reference to the newly created object.</returns>
        public static object CreateInstance(Type t, params object[] args)
        {
            // Constructor lookup uses the runtime type of each argument, so a null argument leaves
            // a null entry in the type array; FindConstructor matches it to a parameter that takes null.
            Type[] types = new Type[args.Length];

            for (int i = 0; i < args.Length; ++i)
            {
                types[i] = args[i] == null ? null : args[i].GetType();
            }

            // GetConstructor searches only public instance constructors.
            ConstructorInfo cc = Array.IndexOf(types, null) < 0 ? t.GetConstructor(types) : FindConstructor(t, types);
            if (cc == null)
            {
                throw new MissingMethodException();
            }

            // An exception thrown by the constructor itself reaches the caller wrapped by Invoke.
            return cc.Invoke(args);
        }

        private static ConstructorInfo FindConstructor(Type t, Type[] types)
        {
            foreach (ConstructorInfo ci in t.GetConstructors())
            {
                ParameterInfo[] ps = ci.GetParameters();
                if (ps.Length != types.Length)
                {
                    continue;
                }

                bool match = true;
                for (int i = 0; i < ps.Length && match; ++i)
                {
                    Type pt = ps[i].ParameterType;
                    match = types[i] == null
                        ? (!pt.IsValueType || Nullable.GetUnderlyingType(pt) != null)
                        : pt.IsAssignableFrom(types[i]);
                }

                if (match)
                {
                    return ci;
                }
            }

            return null;
        }

        /// <summary>
        /// Creates an instance of the specified type using the constructor that best matches the specified parameters. 
        /// </summary>
        /// <typeparam name="T">The type to create.</typeparam>
        /// <param name="args">
        /// An array of arguments that match in number, order, and type the parameters of the constructor to invoke. 
        /// If args is an empty array or a null reference, the constructor that takes no parameters is invoked.
        /// </param>
        /// <returns>A reference to the newly created object.</returns>
        public static T CreateInstance<T>(params object[] args)
        {
            // The created object is always of type T, so this cast cannot fail.
            return (T)CreateInstance(typeof(T), args);
        }
    }
}
