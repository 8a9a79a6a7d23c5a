// Part of the desktop GIS stand-in: COM hands out an object's interfaces by their identifiers, so
// a caller may declare an interface of its own for an object. Here `new` on a class marked with
// this attribute gives a proxy that answers the interfaces with the listed identifiers and
// carries their calls to the implementing object's methods of the same name and parameters.
using System;
using System.Collections;
using System.Reflection;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Activation;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;

namespace ESRI.ArcGIS.Carto
{
    [AttributeUsage(AttributeTargets.Class)]
    internal sealed class ComObjectAttribute : ProxyAttribute
    {
        private readonly Type m_implementation;
        private readonly Guid[] m_interfaceIds;

        public ComObjectAttribute(Type implementation, params string[] interfaceIds)
        {
            m_implementation = implementation;
            m_interfaceIds = Array.ConvertAll(interfaceIds, id => new Guid(id));
        }

        public override MarshalByRefObject CreateInstance(Type serverType)
        {
            ComObjectProxy proxy = new ComObjectProxy(serverType, Activator.CreateInstance(m_implementation), m_interfaceIds);
            return (MarshalByRefObject)proxy.GetTransparentProxy();
        }

        private sealed class ComObjectProxy : RealProxy, IRemotingTypeInfo
        {
            private readonly object m_target;
            private readonly Guid[] m_interfaceIds;

            public ComObjectProxy(Type serverType, object target, Guid[] interfaceIds)
                : base(serverType)
            {
                m_target = target;
                m_interfaceIds = interfaceIds;
            }

            public string TypeName { get; set; }

            /// <summary>
            /// Where COM asks the object itself for an interface, here a cast succeeds for any
            /// interface whose GUID is listed, whether or not the target has its methods.
            /// </summary>
            public bool CanCastTo(Type fromType, object o)
            {
                return fromType.IsAssignableFrom(GetProxiedType())
                    || (fromType.IsInterface && Array.IndexOf(m_interfaceIds, fromType.GUID) >= 0);
            }

            public override IMessage Invoke(IMessage msg)
            {
                if (msg is IConstructionCallMessage)
                {
                    return new Constructed(GetTransparentProxy());
                }

                IMethodCallMessage call = (IMethodCallMessage)msg;
                Type[] parameterTypes = Array.ConvertAll(call.MethodBase.GetParameters(), p => p.ParameterType);
                // COM reaches a method by its slot in the interface, not by name; here the
                // target's public method of the same name and parameter types is looked up, so a
                // missing one fails only when called.
                MethodInfo method = m_target.GetType().GetMethod(call.MethodName, parameterTypes);
                if (method == null)
                {
                    return new ReturnMessage(new NotImplementedException(call.MethodName), call);
                }

                object[] args = call.Args;
                try
                {
                    object result = method.Invoke(m_target, args);
                    return new ReturnMessage(result, args, args.Length, call.LogicalCallContext, call);
                }
                catch (TargetInvocationException e)
                {
                    return new ReturnMessage(e.InnerException, call);
                }
            }
        }

        /// <summary>
        /// The answer to the constructor's call: the proxy is the new object.
        /// </summary>
        private sealed class Constructed : IConstructionReturnMessage
        {
            private static readonly object[] s_none = new object[0];
            private readonly object m_proxy;

            public Constructed(object proxy)
            {
                m_proxy = proxy;
            }

            public object ReturnValue { get { return m_proxy; } }
            public Exception Exception { get { return null; } }
            public int OutArgCount { get { return 0; } }
            public object[] OutArgs { get { return s_none; } }
            public int ArgCount { get { return 0; } }
            public object[] Args { get { return s_none; } }
            public bool HasVarArgs { get { return false; } }
            public LogicalCallContext LogicalCallContext { get { return null; } }
            public MethodBase MethodBase { get { return null; } }
            public string MethodName { get { return ".ctor"; } }
            public object MethodSignature { get { return null; } }
            public string TypeName { get { return null; } }
            public string Uri { get { return null; } }
            public IDictionary Properties { get { return new Hashtable(); } }
            public object GetOutArg(int argNum) { throw new ArgumentOutOfRangeException("argNum"); }
            public string GetOutArgName(int index) { throw new ArgumentOutOfRangeException("index"); }
            public object GetArg(int argNum) { throw new ArgumentOutOfRangeException("argNum"); }
            public string GetArgName(int index) { throw new ArgumentOutOfRangeException("index"); }
        }
    }
}
