/*
 * Contract for running an Action through Invoke or BeginInvoke, with an IsSynchronized flag.
 */
using System;

namespace SELVEREN.Aspect.Desktop
{
	public interface IDispatcherContext
	{
		bool IsSynchronized { get; }


		void Invoke(Action action);


		void BeginInvoke(Action action);
	}
}
