// Stand-in for the control vendor's licence helper (C1.Util.Licensing). No licence can be had
// here, so every control is reported unlicensed; the controls' calls stay in place.
using System;
using System.Collections.Generic;
using System.Diagnostics;

namespace C1.Util.Licensing
{
    public static class LicenseHelper
    {
        private static readonly HashSet<Type> _reported = new HashSet<Type>();

        /// <summary>
        /// Checks the licence of a control type when an instance is made. There is no licence, so
        /// the type is reported unlicensed, once per type.
        /// </summary>
        public static void Validate(Type type, object instance)
        {
            lock (_reported)
            {
                if (_reported.Add(type))
                {
                    Trace.TraceWarning("{0}: no licence found, the control runs unlicensed.", type.FullName);
                }
            }
        }
    }
}
