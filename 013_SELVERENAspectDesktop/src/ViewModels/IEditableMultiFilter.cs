using System.Collections.Generic;
using System.Collections.ObjectModel;
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
	/// <summary>
	/// A filter node holding child filter nodes joined by a combination type, along with the
	/// attributes they may filter on and a way to remove a child.
	/// </summary>
	public interface IEditableMultiFilter : IFilterNode
	{
		FilterCombinationType CombinationType { get; set; }
		ObservableCollection<IFilterNode> Filters { get; }
		IList<FeatureAttribute> FilterableAttributes { get; }
		bool CanRemoveFilter(IFilterNode filter);
		void RemoveFilter(IFilterNode filter);
	}
}
