/*
 * Contract for running a caller's action on a resource of type T.
 */
using System;

namespace SELVEREN.Aspect.GdbExporterApp.GdbStrategy
{
    internal interface IFileGeodatabaseStrategy<T>
    {
        void Apply(Action<T> strategy);
    }
}
