/*
 * Event data that holds the caller's string-keyed dictionary by reference, without copying it.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
namespace SELVEREN.Aspect.Desktop.ViewModels
{
	public class LightboxHideEventArgs : EventArgs
	{
		#region Private Fields

		readonly Dictionary<string, object> _bundle;

		#endregion

		#region Constructors

		public LightboxHideEventArgs(Dictionary<string, object> bundle)
		{
			_bundle = bundle;
		}

		#endregion

		public Dictionary<string, object> Bundle
		{
			get
			{
				return _bundle;
			}
		}

		/// <summary>
		/// Unlike EventArgs.Empty, this builds a new instance on each read, with a null Bundle.
		/// </summary>
		public static new LightboxHideEventArgs Empty
		{
			get { return new LightboxHideEventArgs(null); }
		}
	}
}
