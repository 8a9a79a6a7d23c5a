using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features.Attributes {
	/// <summary>
	/// The different types of filter combinations
	/// </summary>
	public enum FilterCombinationType { And, Or }

}
