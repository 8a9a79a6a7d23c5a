using System.Collections.Generic;
using SELVEREN.Common.Data.SqlCe;

namespace SELVEREN.Aspect {
	/// <summary>
	/// Represents an interface for enumerating synchronizable items together with their version information.
	/// </summary>
	/// <typeparam name="T">the type of item info</typeparam>
	public interface ISynchableItemEnumerator<T> where T : SynchableItemInfo {

		/// <summary>
		/// Enumerates the items and their version information.
		/// </summary>
		/// <returns>the items mapped to their version information</returns>
		Dictionary<T, ProjectVersionInfo> EnumerateItems();
	}
}
